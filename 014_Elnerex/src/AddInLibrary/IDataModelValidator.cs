/*
 * Exposes one read-only flag telling whether a data model is valid.
 */
namespace Elnerex.AddInLibrary
{
    public interface IDataModelValidator
    {
        bool IsValid { get; }
    }
}
