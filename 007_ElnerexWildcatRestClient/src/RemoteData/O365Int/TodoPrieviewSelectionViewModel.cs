/*
 * Builds the preview item for a selected task, carrying only the model's Id and TaskListId.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class TodoPrieviewSelectionViewModel : BasePrieviewItemSelectionViewModel<TodoTask, TodoPreviewTask>
    {
        private protected override TodoPreviewTask BuildPreviewItem() =>
            new TodoPreviewTask() { Id = Model.Id, TaskListId = Model.TaskListId};
    }
}
