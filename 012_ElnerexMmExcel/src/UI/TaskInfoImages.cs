/*
 * Task info image indexes take implicit values, Priority 0 through Dependency 9.
 */
namespace Elnerex.MmExcel.UI
{
    enum TaskInfoImages
    {
        Priority,
        Progress,
        Resources,
        Milestone,
        Cost,
        StartDate,
        DueDate,
        Duration,
        Effort,
        Dependency
    }
}
