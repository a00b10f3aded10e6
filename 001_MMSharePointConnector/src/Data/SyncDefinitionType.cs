/*
 * Lists the kinds of sync definition. Values are implicit, so None is 0 and inserting a member
 * renumbers every later one.
 */
using MMSharePointConnector.Utilities;
using O365Comm.Connectors;

namespace MMSharePointConnector.Data
{
    public enum SyncDefinitionType
    {
        None,
        SharePointList,
        MyTasks,
        Issues,
        MyCalendar,
        SharePointSearch,
        SharePointDocuments,
        SiteExplorer,
        Images,
        Dashboard,
        SharePointCustomList,
        ImportResources,
        ImportCategories,
    }
}
