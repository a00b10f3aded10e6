/*
 * Connects ViewerComponent to the host and to its pane. RegisterEvents creates host document
 * events that fire after the action, subscribes to the link manager, and hooks click and
 * update-state handlers onto the RibbonBarManager commands. It then wraps each attachment command
 * in an AttachmentSelectionHanlder and subscribes to the ViewerForm's events. ReleaseEvents undoes
 * each step and checks for null first, so it also works after a setup that stopped halfway.
 * Successful page loads are passed on to other add-ins through BrowserUrlLoaded.
 */
using System;
using Elnerex.MindManager.Interop;

namespace MindManagerViewer
{
    /// <summary>
    /// The viewer's hook-up to the host: document events, link manager events, its commands and
    /// the pane's own events.
    /// </summary>
    internal partial class ViewerComponent
    {
        /// <summary>
        /// Raised when the pane finished loading a page.
        /// </summary>
        public event BrowserUrlLoadedEventHandler BrowserUrlLoaded;

        private partial class AttachmentSelectionHanlder
        {
            /// <summary>
            /// Opens attachment attachmentIndex (0-based) of the selected topic when the command is
            /// clicked.
            /// </summary>
            public AttachmentSelectionHanlder(ApplicationHelper appHelper, ViewerComponent vc, Command cmd, int attachmentIndex)
                : this(appHelper, vc)
            {
                // The command is kept so that Dispose can detach the same two handlers. All
                // attachment commands share one UpdateState handler on the component.
                _cmd = cmd;
                _attachmentIndex = attachmentIndex;
                ((ICommandEvents_Event)_cmd).Click += cmd_Click;
                ((ICommandEvents_Event)_cmd).UpdateState += _viewerComponent.CommandOpenAttachmentExternally_UpdateState;
            }

            /// <summary>
            /// _cmd is set to null after detaching, so a second call skips the unsubscribe.
            /// </summary>
            public void Dispose()
            {
                if (_cmd != null)
                {
                    ((ICommandEvents_Event)_cmd).Click -= cmd_Click;
                    ((ICommandEvents_Event)_cmd).UpdateState -= _viewerComponent.CommandOpenAttachmentExternally_UpdateState;
                    _cmd = null;
                }
            }
        }

        /// <summary>
        /// Needs RibbonBarManager.Initalize to have run first. Otherwise HookCommand silently skips
        /// the null commands, and no attachment handlers are made.
        /// </summary>
        private void RegisterEvents()
        {
            Events events = _appHelper.Application.Events;
            // Each Event is kept in a field so that ReleaseEvents can unsubscribe it and delete it
            // from the host.
            _topicSelectedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagSelectionChanged, TopicSelectedEvent_Fire);
            _documentClosedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentClosed, DocumentClosedEvent_Fire);
            _documentAddedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentAdded, DocumentAddedEvent_Fire);
            _documentOpenedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentOpened, DocumentOpenedEvent_Fire);
            _documentSavedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentSaved, DocumentSavedEvent_Fire);
            _documentActivatedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentActivated, DocumentActivatedEvent_Fire);
            _documentDeactivatedEvent = AddEvent(events, MmDocumentEventFlags.mmEventFlagDocumentDeactivated, DocumentDeactivatedEvent_Fire);

            // The link manager's before-open events are handled here before the host opens a link.
            _linkManager.BeforeHyperlinkOpened += LinkManager_BeforeHyperlinkOpened;
            _linkManager.BeforeUrlOpened += LinkManager_BeforeUrlOpened;
            _linkManager.BeforeAttachmentOpened += LinkManager_BeforeAttachmentOpened;

            // The fourth argument true subscribes; ReleaseEvents passes the same handler pairs
            // with false.
            HookCommand(_ribbonBarManager.CommandAutoViewHyperLinks, CommandViewHyperlinks_Click, CommandHyperLinks_UpdateState, true);
            HookCommand(_ribbonBarManager.CommandAutoViewAttachments, CommandViewAttachments_Click, CommandAttachments_UpdateState, true);
            HookCommand(_ribbonBarManager.CommandOpenHyperlinkExternally, CommandOpenHyperlinkExternally_Click, CommandOpenHyperlinkExternally_UpdateState, true);
            HookCommand(_ribbonBarManager.CommandOpenHyperlinkInBrowser, CommandOpenHyperlinkInBrowser_Click, CommandOpenHyperlinkInBrowser_UpdateState, true);
            // Index n goes with command n, so the nth menu entry opens the nth attachment. For
            // example, the third command opens attachment 2. The handlers are kept so
            // ReleaseEvents can dispose them.
            for (int n = 0; n < _ribbonBarManager.CommandsOpenAttachmentExternally.Count; n++)
            {
                _attachmentSelectionHanlders.Add(new AttachmentSelectionHanlder(_appHelper, this, _ribbonBarManager.CommandsOpenAttachmentExternally[n], n));
            }

            // Two handlers listen to the same event: one for the component itself and one that
            // forwards loads to other add-ins. Both run on every finished navigation.
            ViewerForm.OnUrlLoading += ViewerForm_OnUrlLoading;
            ViewerForm.OnUrlLoading += ViewerForm_UrlLoaded;
            ViewerForm.OnHideViewerPane += ViewerForm_OnHideViewerPane;
        }

        /// <summary>
        /// Undoes RegisterEvents; it also runs on a component whose set-up stopped halfway.
        /// </summary>
        private void ReleaseEvents()
        {
            // RemoveEvent skips events that were never created.
            RemoveEvent(_topicSelectedEvent, TopicSelectedEvent_Fire);
            RemoveEvent(_documentClosedEvent, DocumentClosedEvent_Fire);
            RemoveEvent(_documentAddedEvent, DocumentAddedEvent_Fire);
            RemoveEvent(_documentOpenedEvent, DocumentOpenedEvent_Fire);
            RemoveEvent(_documentSavedEvent, DocumentSavedEvent_Fire);
            RemoveEvent(_documentActivatedEvent, DocumentActivatedEvent_Fire);
            RemoveEvent(_documentDeactivatedEvent, DocumentDeactivatedEvent_Fire);

            // _linkManager may be null if setup stopped before it was assigned.
            if (_linkManager != null)
            {
                _linkManager.BeforeHyperlinkOpened -= LinkManager_BeforeHyperlinkOpened;
                _linkManager.BeforeUrlOpened -= LinkManager_BeforeUrlOpened;
                _linkManager.BeforeAttachmentOpened -= LinkManager_BeforeAttachmentOpened;
            }

            if (_ribbonBarManager != null)
            {
                HookCommand(_ribbonBarManager.CommandAutoViewHyperLinks, CommandViewHyperlinks_Click, CommandHyperLinks_UpdateState, false);
                HookCommand(_ribbonBarManager.CommandAutoViewAttachments, CommandViewAttachments_Click, CommandAttachments_UpdateState, false);
                HookCommand(_ribbonBarManager.CommandOpenHyperlinkExternally, CommandOpenHyperlinkExternally_Click, CommandOpenHyperlinkExternally_UpdateState, false);
                HookCommand(_ribbonBarManager.CommandOpenHyperlinkInBrowser, CommandOpenHyperlinkInBrowser_Click, CommandOpenHyperlinkInBrowser_UpdateState, false);
            }
            // The list still holds the disposed handlers after this. Calling ReleaseEvents again
            // is harmless, because each handler's Dispose sees a null _cmd.
            if (_attachmentSelectionHanlders != null)
            {
                foreach (AttachmentSelectionHanlder handler in _attachmentSelectionHanlders)
                    handler.Dispose();
            }

            // The pane may not exist when setup failed early.
            if (ViewerForm != null)
            {
                ViewerForm.OnUrlLoading -= ViewerForm_OnUrlLoading;
                ViewerForm.OnUrlLoading -= ViewerForm_UrlLoaded;
                ViewerForm.OnHideViewerPane -= ViewerForm_OnHideViewerPane;
            }
        }

        /// <summary>
        /// Registers for mmEventTimeAfter, so the handler runs after the host has done the action.
        /// The Event is returned so the caller can keep it for RemoveEvent.
        /// </summary>
        private static Event AddEvent(Events events, MmDocumentEventFlags flag, IEventEvents_FireEventHandler handler)
        {
            Event e = events.Add(flag, MmEventTime.mmEventTimeAfter);
            e.Fire += handler;
            return e;
        }

        /// <summary>
        /// Detaches the handler before deleting the Event from the host. A null Event is skipped.
        /// </summary>
        private static void RemoveEvent(Event e, IEventEvents_FireEventHandler handler)
        {
            if (e != null)
            {
                e.Fire -= handler;
                e.Delete();
            }
        }

        /// <summary>
        /// One method for both directions, so registration and release use the same click and
        /// update-state pairs. A null command returns without doing anything.
        /// </summary>
        private static void HookCommand(Command command, ICommandEvents_ClickEventHandler click,
            ICommandEvents_UpdateStateEventHandler updateState, bool add)
        {
            if (command == null)
                return;
            ICommandEvents_Event events = command;
            if (add)
            {
                events.Click += click;
                events.UpdateState += updateState;
            }
            else
            {
                events.Click -= click;
                events.UpdateState -= updateState;
            }
        }

        /// <summary>
        /// Tells other add-ins that the pane loaded a page.
        /// </summary>
        private void ViewerForm_UrlLoaded(bool success)
        {
            // Only successful loads are passed on. For example, a navigation that completes with
            // IsSuccess false arrives here as false and raises nothing. With no subscribers, the
            // null-conditional skips the call.
            if (success)
                BrowserUrlLoaded?.Invoke();
        }
    }
}
