/*
 * Drives the OPML add-in's import, export and send commands through the fake host and checks the
 * OPML files and maps they produce. xUnit builds a new instance for each test, so each test gets
 * its own host, add-in connection and temporary folder. The constructor registers the host and
 * connects the add-in. Dispose disconnects it and deletes the folder. Click stands in for the
 * user: it answers the file dialog, records and closes any modal form, and reports whether the
 * command was enabled. Outline and Body flatten an OPML file into one comparable string.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using Elnerex.MindManager.Interop;
using Elnerex.MmOpml;
using Extensibility;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;

namespace MmOpml.Tests
{
    /// <summary>The OPML add-in's jobs, run as the host runs them: OnConnection, then the command's Click.</summary>
    public class OpmlJobsTests : IDisposable
    {
        private readonly Application _app = new Application();
        private readonly OpmlAddIn _addIn = new OpmlAddIn();
        /// <summary>
        /// A fresh GUID folder under the temp path keeps tests from seeing each other's files, and
        /// Dispose deletes it.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "MmOpmlTests", Guid.NewGuid().ToString("N"));
        private readonly List<string> _messages = new List<string>();

        public OpmlJobsTests()
        {
            Directory.CreateDirectory(_dir);
            // Registration comes before OnConnection, in the order the host would follow.
            HostInstall.Register(_app);
            Array custom = new object[0];
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
        }

        public void Dispose()
        {
            Array custom = new object[0];
            // The add-in is disconnected before the folder is deleted.
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Directory.Delete(_dir, true);
        }

        /// <summary>Clicks a command, answering its file dialog with the given file (null: cancel) and any message box with OK.</summary>
        private bool Click(string caption, string dialogAnswer)
        {
            // Every file dialog the command opens during this click gets the same answer.
            _app.FileDialogHandler = dialog => dialogAnswer;
            Command command = _app.Commands.FindByCaption(caption);
            // The enabled state is read before the click, so a disabled command is still clicked,
            // and the result shows what UpdateState reported.
            command.FireUpdateState(out bool enabled, out bool isChecked);
            using (Timer watcher = new Timer { Interval = 100 })
            {
                // The WinForms timer ticks only while a message loop runs, which is inside a modal
                // dialog's own loop during FireClick; that is how blocking message boxes get
                // closed.
                watcher.Tick += (s, e) =>
                {
                    // ToList takes a copy first, because closing a form changes OpenForms while it
                    // is being enumerated.
                    foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        // Forms without a private msgbox_text field, or with a null value, are
                        // recorded as an empty string, since Convert.ToString turns null into "".
                        _messages.Add(Convert.ToString(form.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.GetValue(form)));
                        form.Close();
                    }
                };
                watcher.Start();
                command.FireClick();
            }
            return enabled;
        }

        private Document NewMap()
        {
            Document map = _app.Documents.Add("Plan");
            Topic travel = map.CentralTopic.AddSubTopic("Travel");
            travel.Notes.Text = "Book early";
            travel.AddSubTopic("Hotel");
            map.CentralTopic.AddSubTopic("Packing");
            return map;
        }

        private static string Outline(XElement e)
        {
            // Each outline renders as its text, then its note in parentheses, then its children in
            // brackets; Travel with note "Book early" and child Hotel gives "Travel(Book
            // early)[Hotel]".
            return (string)e.Attribute("text") + ((string)e.Attribute("_note") is string n ? "(" + n + ")" : "")
                + (e.Elements("outline").Any() ? "[" + string.Join(",", e.Elements("outline").Select(Outline)) + "]" : "");
        }

        private static string Body(string opmlFile)
        {
            XElement opml = XElement.Load(opmlFile);
            // The title and the top-level outlines are joined, giving strings such as
            // "Plan:Travel(Book early)[Hotel],Packing".
            return (string)opml.Element("head").Element("title") + ":" + string.Join(",", opml.Element("body").Elements("outline").Select(Outline));
        }

        [Fact]
        public void ImportMakesTheOutlineAMapAndStaysBehindTheExpiryCheck()
        {
            string file = Path.Combine(_dir, "in.opml");
            File.WriteAllText(file, "<opml version='2.0'><head><title>Plan</title></head><body>"
                + "<outline text='Travel' _note='Book early'><outline text='Hotel'/></outline><outline text='Packing'/></body></opml>");

            // UpdateState reports the command disabled here, yet the click still imports the file.
            Assert.False(Click("Import from OPML", file));
            Document map = _app.ActiveDocument;
            Assert.Equal("Plan", map.CentralTopic.Text);
            Assert.Equal("Travel,Packing", string.Join(",", map.CentralTopic.SubTopics.Cast<Topic>().Select(t => t.Text)));
            Assert.Equal("Book early", map.CentralTopic.SubTopics[1].Notes.Text);
            // SubTopics is indexed from 1, so [1] is the first child.
            Assert.Equal("Hotel", map.CentralTopic.SubTopics[1].SubTopics[1].Text);

            // Once ProductExpired is cleared, the same command reports itself enabled.
            _app.ProductExpired = false;
            _app.Commands.FindByCaption("Import from OPML").FireUpdateState(out bool enabled, out bool isChecked);
            Assert.True(enabled);
        }

        [Fact]
        public void ExportWritesTheMapAsOpml()
        {
            NewMap();
            string file = Path.Combine(_dir, "out.opml");
            Assert.True(Click("Export to OPML", file));
            Assert.Equal("Plan:Travel(Book early)[Hotel],Packing", Body(file));
        }

        [Fact]
        public void SendRunsTheSelectedBranchThroughTheXslt()
        {
            Document map = NewMap();
            // Only the Travel branch is selected, so the expected output drops Packing but keeps
            // the map title.
            map.Selection.Set(map.CentralTopic.SubTopics[1]);
            string file = Path.Combine(_dir, "send.opml");
            Click("Send to OPML", file);
            Assert.Empty(_messages);
            Assert.Equal("Plan:Travel(Book early)[Hotel]", Body(file));
        }

        [Fact]
        public void CancellingTheDialogsChangesNothing()
        {
            Document map = NewMap();
            Click("Export to OPML", null);
            Click("Send to OPML", null);
            Click("Import from OPML", null);
            // All three commands were cancelled, so no file exists and no new map was opened.
            Assert.Empty(Directory.GetFiles(_dir));
            Assert.Same(map, _app.ActiveDocument);
            Assert.Equal(1, _app.Documents.Count);
            Assert.Empty(_messages);
        }

        [Fact]
        public void SendWithoutTheXsltWarnsAndWritesNothing()
        {
            NewMap();
            // This points the add-in at the empty temporary folder, where no XSLT file exists, so
            // Send has to warn and stop.
            _app.ApplicationFolder = _dir + Path.DirectorySeparatorChar;
            string file = Path.Combine(_dir, "send.opml");
            Click("Send to OPML", file);
            Assert.False(File.Exists(file));
            Assert.Contains(_messages, m => m.StartsWith("The XSL transformation file required"));
        }
    }
}
