// Stand-in for the host's interop interfaces and event delegates: the I-names the parts use, without COM
// attributes. The object-model classes implement them; events are plain C# events (subscribe with +=).
using System.Collections;

namespace Elnerex.MindManager.Interop
{
    public interface ICallbackBase { }

    public interface ICommand : ICallbackBase
    {
        string Caption { get; set; }
        string ImagePath { get; set; }
        bool VisibleInDynamicMenu { get; set; }
        string ToolTip { get; set; }
        void SetDynamicMenu(MmDynamicMenu newMenu, bool isMutable = false);
        string LargeImagePath { get; set; }
        bool VisibleInRibbon { get; set; }
    }

    public interface ICommandEvents
    {
        void Click();
        void UpdateState(ref bool pEnabled, ref bool pChecked);
        void UpdateCommand();
    }

    public delegate void ICommandEvents_ClickEventHandler();
    public delegate void ICommandEvents_UpdateStateEventHandler(ref bool pEnabled, ref bool pChecked);
    public delegate void ICommandEvents_UpdateCommandEventHandler();

    public interface ICommandEvents_Event
    {
        event ICommandEvents_ClickEventHandler Click;
        event ICommandEvents_UpdateStateEventHandler UpdateState;
        event ICommandEvents_UpdateCommandEventHandler UpdateCommand;
    }

    public interface IControls : IEnumerable
    {
        new IEnumerator GetEnumerator();
        Control AddButton(Command pCommand, int index = 0);
        void AddSeparator(int index = 0);
    }

    public delegate void IDataContainerDefinitionEvents_StartEditorEventHandler(Topic pTopic, out bool pCancel);

    public delegate void IBusinessTypeEvents_BusinessTopicAddedEventHandler(Document pDocument, Topic pTopic);
    public delegate void IBusinessTypeEvents_RefreshEventHandler(Document pDocument, Topic pTopic);

    public interface IBusinessTypeEvents_Event
    {
        event IBusinessTypeEvents_BusinessTopicAddedEventHandler BusinessTopicAdded;
        event IBusinessTypeEvents_RefreshEventHandler Refresh;
    }

    public delegate void IEventEvents_FireEventHandler(int eventFlag, MmEventTime time, object pSource, ref object pExtra);

    public interface IEventEvents_Event
    {
        event IEventEvents_FireEventHandler Fire;
    }

    public delegate void ITransactionEvents_ExecuteEventHandler(Document pDocument);

    public delegate void ILinkManagerEvents_BeforeHyperlinkOpenedEventHandler(Document pDocument, Topic pTopic, Hyperlink pHyperlink, ref bool pCancel);
    public delegate void ILinkManagerEvents_BeforeUrlOpenedEventHandler(string url, ref bool pCancel);
    public delegate void ILinkManagerEvents_BeforeAttachmentOpenedEventHandler(Document pDocument, Topic pTopic, Attachment pAttachment, ref bool pCancel);

    public interface IDocumentObject
    {
        Document Document { get; }
    }

    public interface ITopic
    {
        Document Document { get; }
        bool IsValid { get; }
    }

    public interface ITopics : IEnumerable
    {
        Topic Add(string text);
    }

    public interface IDocument
    {
        Topics AllFloatingTopics { get; }
        Topic CentralTopic { get; }
        DocumentObject FindByGuid(string guid);
        string InstanceId { get; }
        bool IsEditable { get; }
        bool IsEditableFor(MmContributorPermissions permissions);
        MapMarkerGroups MapMarkerGroups { get; }
        Range Range(Elnerex.MindManager.Interop.MmRange range, bool unfiltered = false);
    }

    public interface ITextLabels : IEnumerable
    {
        void AddTextLabel(string label, bool addToMap);
    }

    public interface IMapMarker
    {
        string Label { get; }
    }

    public interface IMapMarkerGroup : IEnumerable
    {
        string GroupId { get; }
        MapMarker AddTextLabelMarker(string label);
    }

    public interface IAttachment
    {
        void OpenAttachment(bool external);
    }

    public interface IFeedbackManager
    {
        string this[MmFeedbackActions action] { get; }
        void SendCustomEvent(MmFeedbackCategories category, string action, string label, int value);
        IDocumentFeedbackManager GetDocumentManager(Document document);
    }

    public interface IDocumentFeedbackManager
    {
        void SendCustomEvent(MmFeedbackCategories category, string action, string label, int value);
    }
}
