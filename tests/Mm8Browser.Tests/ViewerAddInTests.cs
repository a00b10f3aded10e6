/*
 * Drives the viewer add-in through a host Application object. Each test builds a host and a
 * document, connects the add-in at startup, registers it under its ProgId and turns on automatic
 * viewing of hyperlinks and attachments; Dispose disconnects it at host shutdown. Tests then raise
 * host events or fire commands found by caption. Each check tells whether a link landed in the
 * add-in's pane (BrowserURL) or was opened by the host (OpenCount). The last test drives
 * ThreadsManager on its own.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Elnerex.MindManager.Interop;
using Extensibility;
using MindManagerViewer;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;

namespace Mm8Browser.Tests
{
    public class ViewerAddInTests : IDisposable
    {
        private readonly Application _app = new Application();
        private readonly Document _doc;
        private readonly AddIn _addIn = new AddIn();
        /// <summary>
        /// The same empty custom array is passed by ref to both OnConnection and OnDisconnection.
        /// </summary>
        private Array _custom = new object[0];

        public ViewerAddInTests()
        {
            _doc = _app.Documents.Add("Central");
            // The host's part: connect the add-in and make it reachable by its ProgId.
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref _custom);
            _app.RegisterAddIn("Elnerex.Mm8Browser.AddIn", _addIn);
            // Both auto-view flags start on, so a link opened from a topic goes to the pane until
            // a test turns a toggle off.
            _addIn.Viewer.AutoViewHyperlinks = true;
            _addIn.Viewer.AutoViewAttachments = true;
        }

        public void Dispose()
        {
            // The first test calls Dispose itself and xUnit calls it again afterwards, so in that
            // test this disconnect runs twice.
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
        }

        [Fact]
        public void LoadsWithRibbonTogglesThatChangeStateAndUnloads()
        {
            // The group at index 1 of the View tab is expected to hold exactly two controls.
            Assert.Equal(2, _app.Ribbon.Tabs[MmRibbonTab.mmRibbonTabView].Groups[1].GroupControls.Count);
            Command toggle = _app.Commands.FindByCaption("View Hyperlinks");
            // The toggle starts enabled and checked because the constructor set AutoViewHyperlinks
            // to true; one click unchecks it and sets its feedback label to "Off".
            toggle.FireUpdateState(out bool enabled, out bool isChecked);
            Assert.True(enabled && isChecked);
            toggle.FireClick();
            toggle.FireUpdateState(out enabled, out isChecked);
            Assert.False(isChecked);
            Assert.Equal("Off", toggle.FeedbackLabel);
            Assert.Equal(1, _app.TaskPanes.Count);

            // Once disconnected, the add-in no longer cancels a URL the host opens, and the
            // commands and task pane it had added are gone.
            Dispose();
            bool cancel = false;
            _app.LinkManager.RaiseBeforeUrlOpened("http://127.0.0.1/page", ref cancel);
            Assert.False(cancel);
            Assert.Equal(0, _app.Commands.Count);
            Assert.Equal(0, _app.TaskPanes.Count);
        }

        [Fact]
        public void OpensLinksInThePaneOrLeavesThemToTheHost()
        {
            Topic topic = _doc.CentralTopic.AddSubTopic("Links");
            Hyperlink web = topic.Hyperlinks.AddHyperlink("http://127.0.0.1/page");
            Hyperlink mail = topic.Hyperlinks.AddHyperlink("mailto:someone@127.0.0.1");
            string file = Path.Combine(Path.GetTempPath(), "viewer-notes.txt");
            File.WriteAllText(file, "notes");
            Attachment attachment = topic.Attachments.Add(file);
            _doc.Selection.Set(topic);

            // The host raises the link manager's events when a link is opened.
            web.Open(false);
            // OpenCount stays 0 because the add-in took the link instead of the host.
            Assert.Equal(0, web.OpenCount);
            // The pane lists every hyperlink and attachment of the selected topic in order, with
            // the attachment under its file name.
            Assert.Equal(new[] { web.Address, mail.Address, "viewer-notes.txt" }, _addIn.Viewer.BrowserLinks.GetAllLinks().Select(l => l.Name));
            Assert.Equal(web.Address, _addIn.BrowserURL);
            Assert.True(_app.TaskPanes.Cast<TaskPane>().Single().Visible);

            attachment.OpenAttachment(false);
            Assert.Equal(0, attachment.OpenCount);
            Assert.EndsWith("/viewer-notes.txt", _addIn.BrowserURL);

            bool cancel = false;
            // With auto-view on, the add-in sets cancel to true so the host does not open the URL
            // itself, and shows it in the pane.
            _app.LinkManager.RaiseBeforeUrlOpened("http://127.0.0.1/other", ref cancel);
            Assert.True(cancel);
            Assert.Equal("http://127.0.0.1/other", _addIn.BrowserURL);

            // Left to the host: a mail link, the "open externally" menu entries (once), any link while auto-view is off.
            mail.Open(false);
            // A mail link is never taken by the pane, so the host opens it.
            Assert.Equal(1, mail.OpenCount);
            _app.Commands.FindByCaption("Open Attachment Externally : viewer-notes.txt").FireClick();
            Assert.Equal(1, attachment.OpenCount);
            _app.Commands.FindByCaption("Open Hyperlink Externally").FireClick();
            Assert.Equal(1, web.OpenCount);
            // With auto-view still on, a second open goes to the pane again and the host's count
            // stays 1.
            web.Open(false);
            Assert.Equal(1, web.OpenCount);
            // Turning hyperlink auto-view off hands the next open to the host (count 2) and leaves
            // the pane on about:blank.
            _app.Commands.FindByCaption("View Hyperlinks").FireClick();
            web.Open(false);
            Assert.Equal(2, web.OpenCount);
            Assert.Equal("about:blank", _addIn.BrowserURL);
        }

        [Fact]
        public void OpenAttachmentExternallyActsOnTheTopicSelectedLast()
        {
            string[] files = new[] { "viewer-first.txt", "viewer-last.txt" }.Select(n => Path.Combine(Path.GetTempPath(), n)).ToArray();
            foreach (string file in files) File.WriteAllText(file, "notes");
            Topic first = _doc.CentralTopic.AddSubTopic("Sources");
            Attachment firstAttachment = first.Attachments.Add(files[0]);
            Topic last = _doc.CentralTopic.AddSubTopic("Other");
            Attachment lastAttachment = last.Attachments.Add(files[1]);
            _doc.Selection.Set(first);
            // The selection holds first, then last; the command caption names last's file, and
            // only last's attachment is opened.
            _doc.Selection.Add(last);

            _app.Commands.FindByCaption("Open Attachment Externally : viewer-last.txt").FireClick();
            Assert.Equal(1, lastAttachment.OpenCount);
            Assert.Equal(0, firstAttachment.OpenCount);
        }

        [Fact]
        public void GrabUrlAddsATopicWithTheCurrentLink()
        {
            Topic topic = _doc.CentralTopic.AddSubTopic("Research");
            _doc.Selection.Set(topic);
            bool cancel = false;
            // The raised URL becomes the pane's current link, which the Grab button uses below.
            _app.LinkManager.RaiseBeforeUrlOpened("http://127.0.0.1/found", ref cancel);
            ViewerForm form = _addIn.Viewer.ViewerForm;
            form.Show();
            // Find searches all nested controls, and Single requires exactly one control with that
            // name.
            Button grab = (Button)form.Controls.Find("GrabUrlButton", true).Single();

            grab.PerformClick();
            // The grab adds one subtopic under the selected topic, with the current URL as both
            // its text and its first hyperlink (the host's collections are indexed from one).
            Topic added = topic.SubTopics.Cast<Topic>().Single();
            Assert.Equal("http://127.0.0.1/found", added.Text);
            Assert.Equal("http://127.0.0.1/found", added.Hyperlinks[1].Address);

            // With nothing selected, the new topic goes under the central topic as its last
            // subtopic.
            _doc.Selection.RemoveAll();
            grab.PerformClick();
            Assert.Equal("http://127.0.0.1/found", _doc.CentralTopic.SubTopics.Cast<Topic>().Last().Hyperlinks[1].Address);
        }

        [Fact]
        public void OtherAddInsGetTheViewerByProgId()
        {
            // Other add-ins reach the viewer only through the host's ProgId lookup; the as cast
            // gives null if the object is not an IViewer.
            IViewer viewer = _app.GetAddInByProgramId("Elnerex.Mm8Browser.AddIn") as IViewer;
            Assert.NotNull(viewer);
            viewer.BrowserUrlLoaded += () => { };
            viewer.OpenViewerPane();
            // EditDocument shows the given URL in the pane and makes the pane visible.
            viewer.EditDocument("http://127.0.0.1/sites/list/EditForm.aspx?ID=1");
            Assert.True(_app.TaskPanes.Cast<TaskPane>().Single().Visible);
            Assert.Equal("http://127.0.0.1/sites/list/EditForm.aspx?ID=1", viewer.BrowserURL);
        }

        [Fact]
        public void JoinThreadWaitsForThePreviousWorker()
        {
            ThreadsManager threads = new ThreadsManager();
            bool firstDone = false;
            threads.JoinThread(ThreadsManager.ViewerThreads.ThreadOpenedDocument, ApartmentState.STA, _ => { Thread.Sleep(300); firstDone = true; }, null);
            threads.JoinThread(ThreadsManager.ViewerThreads.ThreadOpenedDocument, ApartmentState.STA, _ => { }, null);
            // firstDone is already true when the second call returns, so a call for the same slot
            // does not return before the earlier worker, which sleeps 300 ms, has finished.
            Assert.True(firstDone);
        }
    }
}
