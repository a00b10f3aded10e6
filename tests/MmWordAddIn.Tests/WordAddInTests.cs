/*
 * Drives the Word add-in's commands through the fake host and checks their results. Create Map
 * from Word turns a generated .docx into a map: headings become topics, and the other content
 * becomes notes or topic links. The print tests cover the missing-printer error and call the notes
 * and outline print executors directly against a bitmap. They also check the default paper choice
 * and the print settings kept in a map's attributes. Each test gets its own connected add-in and
 * temporary folder, which Dispose disconnects and deletes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using Elnerex.MmWordAddIn;
using Elnerex.MmWordAddIn.AddIn;
using Elnerex.MmWordAddIn.Core;
using Elnerex.MmWordAddIn.Core.Commands;
using Elnerex.MmWordAddIn.Core.Printers;
using Elnerex.MmWordAddIn.Data;
using Extensibility;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;
using Document = Elnerex.MindManager.Interop.Document;
using W = DocumentFormat.OpenXml.Wordprocessing;
using Color = System.Drawing.Color;

namespace MmWordAddIn.Tests
{
    /// <summary>The Word add-in's jobs, run as the host runs them: OnConnection, then a command's Click.</summary>
    public class WordAddInTests : IDisposable
    {
        private readonly Application _app = new Application();
        private readonly WordAddIn _addIn = new WordAddIn();
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "MmWordAddInTests", Guid.NewGuid().ToString("N"));
        private readonly List<string> _messages = new List<string>();

        public WordAddInTests()
        {
            Directory.CreateDirectory(_dir);
            Array custom = new object[0];
            // Unlike the OPML tests, no host registration happens before OnConnection.
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref custom);
        }

        public void Dispose()
        {
            Array custom = new object[0];
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// Clicks a command, answering its file dialog (null: cancel), closing message boxes, and
        /// accepting (OK) its other dialogs when asked to.
        /// </summary>
        private void Click(string caption, string dialogAnswer, bool acceptDialogs = false)
        {
            // Every file dialog the command opens during this click gets the same answer.
            _app.FileDialogHandler = dialog => dialogAnswer;
            using (var watcher = new Timer { Interval = 100 })
            {
                watcher.Tick += (s, e) =>
                {
                    foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        var text = form.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
                        // Only forms without the msgbox_text field, which are not message boxes,
                        // are accepted through their AcceptButton. Message boxes are always
                        // recorded and closed, so with acceptDialogs false a settings dialog is
                        // just closed.
                        if (acceptDialogs && text == null && form.AcceptButton != null)
                        {
                            form.AcceptButton.PerformClick();
                            continue;
                        }
                        // A form without the field is recorded as "", since Convert.ToString turns
                        // null into an empty string.
                        _messages.Add(Convert.ToString(text?.GetValue(form)));
                        form.Close();
                    }
                };
                watcher.Start();
                _app.Commands.FindByCaption(caption).FireClick();
            }
        }

        private static W.Paragraph Para(string style, params OpenXmlElement[] content)
        {
            var paragraph = new W.Paragraph(content);
            // A null style leaves the paragraph without properties, so the reader sees it as plain
            // body text.
            if (style != null)
                paragraph.PrependChild(new ParagraphProperties(new ParagraphStyleId { Val = style }));
            return paragraph;
        }

        private static W.Paragraph Text(string style, string text) => Para(style, new Run(new Text(text)));

        private string MakeDocument()
        {
            string path = Path.Combine(_dir, "Plan.docx");
            using (var package = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                MainDocumentPart main = package.AddMainDocumentPart();
                // Word's own styles (by id and name) and the add-in's style for a topic's link.
                main.AddNewPart<StyleDefinitionsPart>().Styles = new Styles(new[] { "Title:Title", "Heading1:heading 1", "Heading2:heading 2", "MmHyperlink:MmHyperlink" }.Select(
                    style => new Style(new StyleName { Val = style.Split(':')[1] }) { StyleId = style.Split(':')[0], Type = StyleValues.Paragraph }));
                // External hyperlink relationships give the ids that the two Hyperlink elements
                // point to.
                string spec = main.AddHyperlinkRelationship(new Uri("https://example.com/spec"), true).Id;
                string docs = main.AddHyperlinkRelationship(new Uri("https://example.com/docs"), true).Id;
                // A numbered list item at level 0 of numbering id 1; the test expects its text to
                // land in the heading's note like a plain paragraph.
                W.Paragraph item(string text) => new W.Paragraph(new ParagraphProperties(new NumberingProperties(new NumberingLevelReference { Val = 0 }, new NumberingId { Val = 1 })), new Run(new Text(text)));
                TableCell cell(string text) => new TableCell(Text(null, text));
                // Layout: Title, then Heading1 Goals with text, a list, and a linked run whose
                // "See " keeps its trailing space through Preserve; then Heading2 Details with a
                // table and an MmHyperlink paragraph; then Heading1 Schedule with text.
                main.Document = new W.Document(new Body(
                    Text("Title", "Project Plan"),
                    Text("Heading1", "Goals"),
                    Text(null, "Ship the import."),
                    item("First step"),
                    item("Second step"),
                    Para(null, new Run(new Text("See ") { Space = SpaceProcessingModeValues.Preserve }), new W.Hyperlink(new Run(new Text("the spec"))) { Id = spec }),
                    Text("Heading2", "Details"),
                    new W.Table(new TableRow(cell("Owner"), cell("Ann")), new TableRow(cell("Due"), cell("May"))),
                    Para("MmHyperlink", new W.Hyperlink(new Run(new Text("Docs"))) { Id = docs }),
                    Text("Heading1", "Schedule"),
                    Text(null, "Starts in May.")));
            }
            return path;
        }

        /// <summary>
        /// Renders a topic as its text, with its children in brackets, recursively.
        /// </summary>
        private static string Tree(Topic topic) =>
            topic.Text + (topic.SubTopics.Count > 0 ? "[" + string.Join(",", topic.SubTopics.Cast<Topic>().Select(Tree)) + "]" : "");

        [Fact]
        public void CreateMapFromWord_FollowsHeadings_KeepsNotesAndLinks_CancelAndBadFileChangeNothing()
        {
            // A cancelled dialog creates no map.
            Click("Create Map from Word", null);
            Assert.Equal(0, _app.Documents.Count);

            string bad = Path.Combine(_dir, "bad.docx");
            File.WriteAllText(bad, "not a Word document");
            // A file that is not a valid package leaves no map and reports an error naming the
            // file.
            Click("Create Map from Word", bad);
            Assert.Equal(0, _app.Documents.Count);
            Assert.Contains(_messages, m => m.Contains("cannot be read") && m.Contains(bad));

            Click("Create Map from Word", MakeDocument());
            Document map = _app.ActiveDocument;
            // The Title becomes the central topic, Heading1 paragraphs become its children, and
            // the Heading2 nests under the preceding Heading1.
            Assert.Equal("Project Plan[Goals[Details],Schedule]", Tree(map.CentralTopic));
            Topic goals = map.CentralTopic.SubTopics[1], details = goals.SubTopics[1], schedule = map.CentralTopic.SubTopics[2];
            // Blank lines are dropped after trimming, so only the four body paragraphs of Goals
            // are compared, in document order.
            Assert.Equal(new[] { "Ship the import.", "First step", "Second step", "See the spec" }, goals.Notes.Text.Split('\n').Select(l => l.Trim()).Where(l => l.Length > 0));
            Assert.Contains("Owner", details.Notes.Text);
            Assert.Contains("May", details.Notes.Text);
            Assert.Equal("Starts in May.", schedule.Notes.Text.Trim());
            // The MmHyperlink paragraph becomes a hyperlink on the Details topic, not part of its
            // note.
            Assert.Equal(new[] { "https://example.com/docs" }, details.Hyperlinks.Cast<Elnerex.MindManager.Interop.Hyperlink>().Select(l => l.Address));
            // The note's link stays in the note's HTML.
            string noteHtml = Directory.GetFiles(_addIn.TempCollection.TempDir, "index.html", SearchOption.AllDirectories).Select(File.ReadAllText).Single(h => h.Contains("Ship the import."));
            // The note's HTML keeps the inline link as an anchor, found among the index.html files
            // the add-in wrote to its temp collection.
            Assert.Contains("<a href=\"https://example.com/spec\">the spec</a>", noteHtml);
        }

        /// <summary>
        /// The attribute namespace under which a map keeps its print settings.
        /// </summary>
        private const string PrintNamespace = "http://schemas.elnerex.com/MindManager/MmWord/2020/Print";

        [Fact]
        public void PrintNotes_FromItsCommand_NeedsAPrinter_ThePrintersDrawTheMapOnPages()
        {
            Document plan = _app.Documents.Add("Plan");
            Topic travel = plan.CentralTopic.AddSubTopic("Travel");
            travel.Notes.Text = "Book early";
            travel.AddSubTopic("Hotel");

            // A map with no kept paper takes the printer's paper of the default kind: this machine has no
            // printer, so the command ends in its error message and keeps nothing in the map.
            Click("Print Notes", null, acceptDialogs: true);
            // The missing printer ends in exactly one message box, and its text mentions the
            // printer.
            Assert.Contains("printer", Assert.Single(_messages), StringComparison.OrdinalIgnoreCase);
            // The failed command stored no print settings in the map.
            Assert.False(plan.HasAttributesNamespace(PrintNamespace));

            // What the printers draw on a page.
            using (IMapReader map = _addIn.Application.ActiveMap)
            using (var notes = new SimplePrintExecutor(_addIn, new PrintCommand(map, true, new PrintNotesCommand())))
            using (var outline = new OutlinePrintExecutor(_addIn, map))
            using (var page = new Bitmap(400, 200))
            using (Graphics graphics = Graphics.FromImage(page))
            {
                // Notes printing lists Travel and its note; Plan and Hotel have no notes and no
                // entry.
                Assert.Equal(new[] { "Travel", "Book early" }, notes.GetItems().Select(item => item.Text));
                // The outline includes the central topic at level 0, with each child one level
                // deeper.
                Assert.Equal(new[] { "Plan:0", "Travel:1", "Hotel:2" }, outline.GetItems().Select(item => item.Text + ":" + item.Level));
                graphics.Clear(Color.White);
                // The page is large enough for both notes items, so PrintPage returns false and
                // asks for no further page.
                Assert.False(notes.PrintPage(graphics, new Rectangle(10, 10, 380, 180)));
                // This scans the top 40 rows for any dark pixel; index 4005 maps to x=5, y=10.
                Assert.Contains(Enumerable.Range(0, 400 * 40), i => page.GetPixel(i % 400, i / 400).GetBrightness() < 0.5f);
                // A page one line high takes one line at a time.
                Assert.Equal(3, Enumerable.Range(1, 5).First(pages => !outline.PrintPage(graphics, new Rectangle(0, 0, 400, 5))));
            }

            // The default paper follows the host's measurement units.
            Assert.Equal(PaperKind.A4, PrintUtils.GetPaperSize(new PrintSettings(), _addIn.Application.ApplicationOptions).Kind);
            // Imperial units switch the default paper from A4 to Letter.
            _app.Options.MeasurementUnits = MmMeasurementUnits.mmMeasurementUnitsImperial;
            Assert.Equal(PaperKind.Letter, PrintUtils.GetPaperSize(new PrintSettings(), _addIn.Application.ApplicationOptions).Kind);
        }

        [Fact]
        public void PrintOutline_ReadsThePrintSettingsKeptInTheMap_AndStoresThemBack()
        {
            Document plan = _app.Documents.Add("Plan");
            using (IMapReader map = _addIn.Application.ActiveMap)
            {
                var settings = new PrintSettings();
                // Three copies and a custom paper size are stored, so the read-back can tell kept
                // values from defaults.
                settings.PrinterSettings.CopiesInfo.CopiesCount = 3;
                settings.PageSetup.PaperSize = new Size(827, 1169);
                using (var serializer = new MapSettingsSerializer(map))
                    serializer.Serialize(settings);
                // Removing Version lets the test check that the command writes it again after the
                // dialog.
                plan[PrintNamespace].DeleteAttribute("Version");

                // The print dialog is accepted with whatever it shows, so the settings read back
                // afterwards come from the map.
                Click("Print Outline", null, acceptDialogs: true);

                // The dialog showed the kept choice, which the command stored again (with its version).
                Assert.Equal("1", plan[PrintNamespace].GetAttributeValue("Version"));
                // A new serializer reads the settings from the map's attributes, not from the
                // instance that wrote them.
                PrintSettings read = new MapSettingsSerializer(map).DeserializePrintSettings();
                Assert.Equal("3 {Width=827, Height=1169}", $"{read.PrinterSettings.CopiesInfo.CopiesCount} {read.PageSetup.PaperSize}");
                // The print command added no attributes under the Export namespace.
                Assert.Null(map.FindAttributes("http://schemas.elnerex.com/MindManager/MmWord/2020/Export"));
            }
        }
    }
}
