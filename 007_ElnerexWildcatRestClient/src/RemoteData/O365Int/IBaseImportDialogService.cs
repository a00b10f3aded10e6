/*
 * Import dialog calls typed by query: create a new query, rename a query or the connection, and
 * confirm deletes or saved changes. The rename and confirmation calls return a bool.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseImportDialogService<TQuery> : IBaseDialogService where TQuery : BaseItem, IBaseQuery
    {
        TQuery CreateNewQuery();
        bool RenameQuery(TQuery query);
        bool RenameConnection();
        bool ConfirmationQueryDelete(TQuery query);
        bool ConfirmationSaveQueryChanges(TQuery query);
        bool ConfirmationConnectionDelete();
    }
}
