/*
 * Drives the Excel add-in the way its host would: connect it, fire its commands by caption, and
 * answer the file dialog with a path in a per-test folder. Export tests build a map, export it to
 * xlsx or csv and read the file back with the IO library. Import tests write a workbook or csv,
 * then work the modal wizard from a WinForms timer that finds the form once it is open. WhenShown
 * must always be called before the call that opens the dialog, because that call blocks until the
 * dialog closes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Elnerex.IO.Grid;
using Elnerex.MindManager.Interop;
using Elnerex.MmExcel.AddIn;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.UI.Wizard;
using Elnerex.MmExcel.UI.Wizard.ImportPages.Controls;
using Extensibility;
using Xunit;
using Application = Elnerex.MindManager.Interop.Application;

namespace ElnerexMmExcel.Tests
{
    /// <summary>
    /// The add-in's jobs as the host starts them: connect the add-in, click its command, answer the
    /// host's file dialog, and (for the import) work the wizard while it is shown.
    /// </summary>
    public class ExcelAddInTests : IDisposable
    {
        private readonly Application _app = new Application();
        private readonly AddIn _addIn = new AddIn();
        /// <summary>
        /// A fresh folder per test instance keeps exported and imported files apart.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "ElnerexMmExcel.Tests", Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Passed by reference to the connection calls, which take a custom-array argument.
        /// </summary>
        private Array _custom = new object[0];

        /// <summary>
        /// xUnit creates a new instance for every test, so each test connects its own add-in as at
        /// host startup, which makes its commands available to FireClick.
        /// </summary>
        public ExcelAddInTests()
        {
            Directory.CreateDirectory(_folder);
            _addIn.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, _addIn, ref _custom);
        }

        public void Dispose()
        {
            // Disconnects as on host shutdown, pairing with the connection made in the
            // constructor.
            _addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
        }

        [Fact]
        public void ExportsAMapToExcelWithAColumnPerKindAndStoresTheSettings()
        {
            Document doc = BuildMap();
            string path = Export("Export to Excel", "map.xlsx");

            IGridReader sheet;
            using (IWorkbookReader book = Read(path, ReadFormat.Excel, out sheet))
            {
                // Row 0 of the exported sheet holds the column titles.
                var titles = Row(sheet, 0);
                // The first columns are one per topic depth: central topic, its subtopics, and the
                // sub-subtopic.
                Assert.Equal(new[] { "Level 0", "Level 1", "Level 2" }, titles.Take(3));
                // Only presence is checked, not order. Property columns carry their format in
                // parentheses, and the tag column carries its group name after "Tags: ".
                foreach (string title in new[] { "Priority", "Progress", "Start Date", "Due Date", "Duration (Days)", "Resource 1", "Resource 2", "Dependency",
                    "Cost (Currency)", "Size (Integer)", "Share (Percentage)", "Done (Yes/No)", "When (Date)", "Kind (Text)", "Ratio (Decimal)",
                    "Tags: Tags", "Notes", "Link", "Relationship", "Relationship Type" })
                {
                    Assert.Contains(title, titles);
                }
                // Each topic has its own row in tree order: central topic on row 1, Design on row
                // 2 in level column 1, Build on row 3, and Code on row 4 in level column 2.
                Assert.Equal("Project", sheet.GetCellValeAsString(1, 0));
                Assert.Equal("Design", sheet.GetCellValeAsString(2, 1));
                Assert.Equal("Code", sheet.GetCellValeAsString(4, 2));
                Assert.Equal(12.5, sheet.GetCellCurrencyValue(2, titles.IndexOf("Cost (Currency)"), out _));
                Assert.Equal("Urgent", sheet.GetCellValeAsString(2, titles.IndexOf("Tags: Tags")));
                // Only the "Icons: " prefix is checked; the group name after it is not.
                Assert.Contains(titles, t => t.StartsWith("Icons: "));
                Assert.True(sheet.HasCellHyperlinkValue(2, titles.IndexOf("Link")));
                Assert.True(sheet.HasCellHyperlinkValue(2, titles.IndexOf("Relationship")));
                Assert.True(sheet.HasCellBackgroundColor(0, 0));
                // The colour is compared as uint so that 0xFF336699, the Design fill set in
                // BuildMap, is not a negative int literal.
                Assert.Equal(0xFF336699u, (uint)sheet.GetCellBackgroundColor(2, 1).ToArgb());
                // The HTML note has a sheet of its own; the plain one stays in its cell.
                Assert.Equal(2, book.Sheets.Count());
                // Build's plain note is on row 3, the Build row.
                Assert.Equal("Plain note", sheet.GetCellValeAsString(3, titles.IndexOf("Notes")));
            }
            // The priority, progress and icon columns show the host's marker pictures.
            using (var workbook = new ClosedXML.Excel.XLWorkbook(path))
                Assert.Equal(3, workbook.Worksheet(1).Pictures.Count);
            // After export, the settings are stored as JSON in a document attribute under the
            // serializer's namespace.
            Assert.Contains("\"Header\"", doc[MapSettingsSerializer.c_serializationNamespaceUri].GetAttributeValue("Settings"));
        }

        [Fact]
        public void ExportsCommentsWithMarkupCharactersIntoTheCellNoteAsWritten()
        {
            Document doc = _app.Documents.Add("Review");
            // The comment text contains markup characters; EndsWith leaves room for whatever the
            // cell note puts before the text.
            doc.CentralTopic.AddSubTopic("Design").Comments.Add("Ann", "ann@127.0.0.1", new DateTime(2024, 1, 3), "Use <b> if 1 < 2 & 3 > 2");
            string path = Export("Export to Excel", "comments.xlsx");

            using (var workbook = new ClosedXML.Excel.XLWorkbook(path))
                Assert.EndsWith("Use <b> if 1 < 2 & 3 > 2", workbook.Worksheet(1).CellsUsed().Single(c => c.HasComment).GetComment().Text);
        }

        [Fact]
        public void ExportsAMapToCsvWithQuotedValuesAndTextPercentages()
        {
            BuildMap();
            string path = Export("Export to CSV", "map.csv");

            string[] lines = File.ReadAllLines(path, Encoding.UTF8);
            Assert.StartsWith("\"Level 0\"", lines[0]);
            // In CSV the comments get a column of their own.
            Assert.Contains("\"Comments\"", lines[0]);
            // Complete = 50 is written as the text "50%", and the HTML note is reduced to its
            // plain text.
            Assert.Contains("\"50%\"", lines[2]);
            Assert.Contains("\"Rich note\"", lines[2]);
            Assert.Contains("\"Design\"", lines[2]);
        }

        [Fact]
        public void ImportsAWorkbookThroughTheWizardWithAPreset()
        {
            string book = Path.Combine(_folder, "regions.xlsx");
            // WriteGrid disposes the writer after finalizing it.
            WriteGrid(WriterFactory.BuildWriter(WriteFormat.Excel, book, null));
            string preset = Path.Combine(_folder, "preset.json");
            File.WriteAllText(preset, PresetJson);
            Document doc = _app.Documents.Add("Import");
            string saved = Path.Combine(_folder, "saved.json");

            RunImport(book, wizard =>
            {
                // The preset is loaded before GoNext so that the data page is built from its two
                // levels.
                wizard.LoadPreset(preset);
                Assert.True(wizard.GoNext());
                Assert.Equal(2, wizard.DataPage.LevelControls.Count());
                // The tag column's group is chosen in its options dialog (an advanced option).
                ((ToolStripMenuItem)((Elnerex.UI.Controls.MenuButton)wizard.Controls.Find("m_optionsButton", true)[0]).Menu.Items[0]).Checked = true;
                // The options menu item must be checked first, which turns on the advanced option
                // the tag control's settings button relies on.
                TagControl tags = wizard.DataPage.Controls.Find("TagControl", true).OfType<TagControl>().Single();
                // This is registered before PerformClick, because the click opens the tag options
                // dialog modally; the timer keeps ticking inside that dialog's loop and picks the
                // "Weather" custom group.
                WhenShown<TagOptionsForm>(form =>
                {
                    ((RadioButton)form.Controls.Find("m_customGroupRadioButton", true)[0]).Checked = true;
                    form.Controls.Find("m_groupComboBox", true)[0].Text = "Weather";
                    ((Button)form.Controls.Find("m_okButton", true)[0]).PerformClick();
                });
                ((Button)tags.Controls.Find("m_settingsButton", true)[0]).PerformClick();
                // The preset is saved while the tag's custom group is set, so the saved JSON
                // carries the Tag entry.
                wizard.SavePreset(saved);
                Assert.True(wizard.Finish());
            });

            // Both data rows share the region text, so they merge into one topic with two country
            // subtopics.
            Topic europe = doc.CentralTopic.SubTopics.Cast<Topic>().Single(t => t.Text == "Europe");
            Topic france = europe.SubTopics.Cast<Topic>().Single(t => t.Text == "France");
            Assert.Equal(2, europe.SubTopics.Count);
            // Column 2 becomes an Integer property; its AutoCalc of Sum adds the SUM formula
            // checked on the parent.
            Assert.Equal("68", Property(france, "People").ToString());
            Assert.Contains(europe.Formulas.Cast<Formula>(), f => f.Text == "[SUM People] = SUM(Descendants[People])");
            Assert.Equal("Wine", france.Notes.Text);
            // Row 1 was written with day 1 of the date WriteGrid builds from the row index.
            Assert.Equal(new DateTime(2024, 3, 1), france.Task.StartDate);
            // The resource text from the grid is checked by splitting the task resources on ';'
            // and trimming each name.
            Assert.Equal(new[] { "Ann", "Bob" }, france.Task.Resources.Split(';').Select(r => r.Trim()));
            // Host collections start at index 1, as SubTopics[2] for the second country below also
            // shows.
            Assert.Equal("https://127.0.0.1/fr", france.Hyperlinks[1].Address);
            MapMarkerGroup group = doc.MapMarkerGroups.Cast<MapMarkerGroup>().Single(g => g.Name == "Weather");
            // The tag value becomes a text label in the "Weather" marker group chosen in the
            // options dialog.
            Assert.Contains(france.TextLabels.Cast<TextLabel>(), l => l.Name == "Mild" && l.GroupId == group.GroupId);
            Assert.Contains("\"Type\": \"Tag\"", File.ReadAllText(saved));
        }

        [Fact]
        public void ImportsACsvFileWithTheDefaultLayout()
        {
            string csv = Path.Combine(_folder, "regions.csv");
            // The csv is written with a BOM and commas, and no preset is loaded, so the wizard's
            // default layout is used.
            File.WriteAllText(csv, "Country,People\r\nFrance,68\r\nSpain,48\r\n", new UTF8Encoding(true));
            Document doc = _app.Documents.Add("Import");

            RunImport(csv, wizard =>
            {
                Assert.True(wizard.GoNext());
                Assert.True(wizard.Finish());
            });

            // The default layout turns the first column into topics and the second into a "People"
            // property, in row order.
            Assert.Equal(new[] { "France", "Spain" }, doc.CentralTopic.SubTopics.Cast<Topic>().Select(t => t.Text));
            Assert.Equal("48", Property(doc.CentralTopic.SubTopics[2], "People").ToString());
        }

        [Fact]
        public void WizardShowsItsMessagesForBadAddressesAndEmptySelections()
        {
            string book = Path.Combine(_folder, "regions.xlsx");
            WriteGrid(WriterFactory.BuildWriter(WriteFormat.Excel, book, null));
            _app.Documents.Add("Import");
            var errors = new List<string>();

            RunImport(book, wizard =>
            {
                // Each bad entry on the source page blocks GoNext, and the page's error text for
                // that box is collected.
                var page = wizard.SourcePage;
                TextBox header = (TextBox)page.Controls.Find("m_headerCellTextBox", true)[0];
                TextBox range = (TextBox)page.Controls.Find("m_rangeTextBox", true)[0];
                header.Text = "1A";
                Assert.False(wizard.GoNext());
                errors.Add(page.GetError(header));
                header.Text = "A1";
                range.Text = "A1:";
                Assert.False(wizard.GoNext());
                errors.Add(page.GetError(range));
                // The grid has only three rows, so this range is well formed but selects no data.
                range.Text = "A50:C60";
                Assert.False(wizard.GoNext());
                errors.Add(page.GetError(range));
                // The wizard is closed without finishing, so no import happens.
                wizard.Close();
            });

            Assert.Equal(new[] { "\"1A\" is not a cell address (for example A1).", "\"A1:\" is not a range address (for example A1:D20).",
                "The selection holds no data to import." }, errors);
        }

        /// <summary>
        /// The header is on grid row 0 and the orientation is vertical. Column 0 gives the first
        /// topic level, and column 1 the second, with columns 2 to 7 attached to it as data of the
        /// listed types.
        /// </summary>
        private const string PresetJson = @"{ ""Header"": { ""GridIndex"": 0 }, ""Orientation"": ""Vertical"", ""Levels"": [
  { ""GridIndex"": 0, ""Type"": ""Topic"", ""Data"": [] },
  { ""GridIndex"": 1, ""Type"": ""Topic"", ""Data"": [
    { ""GridIndex"": 2, ""Type"": ""Property"", ""Format"": ""Integer"", ""AutoCalc"": ""Sum"" },
    { ""GridIndex"": 3, ""Type"": ""Note"" },
    { ""GridIndex"": 4, ""Type"": ""TaskStartDate"" },
    { ""GridIndex"": 5, ""Type"": ""TaskResource"" },
    { ""GridIndex"": 6, ""Type"": ""Link"" },
    { ""GridIndex"": 7, ""Type"": ""Tag"" } ] } ] }";

        /// <summary>
        /// Writes three rows without a header row: column 2 of the data rows as integers, column 4
        /// as dates whose day is the row number, and every other cell as text. The writer is
        /// disposed at the end.
        /// </summary>
        private static void WriteGrid(IGridWriter writer)
        {
            using (writer)
            {
                writer.Initialize("Regions", false);
                string[][] rows =
                {
                    new[] { "Region", "Country", "People", "Note", "Start", "Team", "Site", "Climate" },
                    new[] { "Europe", "France", "68", "Wine", "", "Ann, Bob", "https://127.0.0.1/fr", "Mild" },
                    new[] { "Europe", "Spain", "48", "Sun", "", "Cid", "https://127.0.0.1/es", "Hot" },
                };
                for (int r = 0; r < rows.Length; r++)
                    for (int c = 0; c < rows[r].Length; c++)
                        if (r > 0 && c == 2) writer.SetCellIntegerValue(r, c, int.Parse(rows[r][c]));
                        else if (r > 0 && c == 4) writer.SetCellDateValue(r, c, new DateTime(2024, 3, r), GridDateTimeFormat.Date);
                        else writer.SetCellTextValue(r, c, rows[r][c]);
                // The helper is synchronous, so it blocks on FinalizeAsync and asserts that the
                // write succeeded.
                Assert.True(writer.FinalizeAsync(CancellationToken.None).GetAwaiter().GetResult());
            }
        }

        /// <summary>
        /// A map with levels, notes, task data, properties of several formats, tags, links,
        /// relationships, dependencies and comments.
        /// </summary>
        private Document BuildMap()
        {
            Document doc = _app.Documents.Add("Project");
            Topic design = doc.CentralTopic.AddSubTopic("Design");
            Topic build = doc.CentralTopic.AddSubTopic("Build");
            build.AddSubTopic("Code");
            design.Notes.TextXHTML = "<html><body><p>Rich <b>note</b></p></body></html>";
            // unchecked is needed because 0xFF336699 is larger than int.MaxValue; it becomes a
            // negative int with the same bits.
            design.FillColor.Value = unchecked((int)0xFF336699);
            build.Notes.Text = "Plain note";
            design.Task.Priority = MmTaskPriority.mmTaskPriority1;
            design.Task.Complete = 50;
            design.Task.StartDate = new DateTime(2024, 1, 2);
            design.Task.DueDate = new DateTime(2024, 1, 9);
            design.Task.Resources = "Ann; Bob";
            design.Task.Duration = 2.5;
            var properties = design.DataContainer.CustomProperties.CustomPropertyCollection;
            properties.AddCustomProperty("Cost", "Cost", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency).Value = 12.5;
            properties.AddCustomProperty("Size", "Size", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger).Value = 3;
            properties.AddCustomProperty("Share", "Share", MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage).Value = 0.25;
            properties.AddCustomProperty("Done", "Done", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean).Value = true;
            properties.AddCustomProperty("When", "When", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate).Value = new DateTime(2024, 2, 1);
            properties.AddCustomProperty("Kind", "Kind", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText).Value = "web";
            properties.AddCustomProperty("Ratio", "Ratio", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal).Value = 1.25;
            design.TextLabels.AddTextLabel("Urgent", true);
            design.Icons.Add(Icon.Stock(MmStockIcon.mmStockIconFlagRed));
            design.Hyperlinks.AddHyperlink("https://127.0.0.1/spec");
            doc.AddRelationship(design, build);
            // Two relationships join the same pair; only the second is a dependency, so the export
            // has values for both the relationship and the dependency columns.
            Relationship dependency = doc.AddRelationship(design, build);
            dependency.IsDependency = true;
            design.Comments.Add("Ann", "ann@127.0.0.1", new DateTime(2024, 1, 3), "Looks good");
            return doc;
        }

        private string Export(string caption, string fileName)
        {
            string path = Path.Combine(_folder, fileName);
            // Every file dialog the command opens is answered with this path.
            _app.FileDialogHandler = dialog => path;
            // FireClick returns once the command has run, so the file must already exist.
            _app.Commands.FindByCaption(caption).FireClick();
            Assert.True(File.Exists(path));
            return path;
        }

        /// <summary>
        /// Clicks the import command; while the wizard is shown, the action works it.
        /// </summary>
        private void RunImport(string path, Action<ImportWizard> work)
        {
            // RunImport registers WhenShown before firing the command, because the import command
            // shows the wizard modally and FireClick does not return until it closes.
            _app.FileDialogHandler = dialog => path;
            Exception failure = null;
            WhenShown<ImportWizard>(wizard =>
            {
                try { work(wizard); }
                catch (Exception ex) { failure = ex; wizard.Close(); }
            });
            _app.Commands.FindByCaption("Import from Excel").FireClick();
            // The captured failure is rethrown on the test's path, wrapped with its message.
            if (failure != null) throw new Exception("Wizard: " + failure.Message, failure);
        }

        /// <summary>
        /// Works the form of the type when it is shown (a modal dialog the next call opens).
        /// </summary>
        private static void WhenShown<T>(Action<T> work) where T : Form
        {
            // A WinForms timer ticks on the UI thread every 100 ms, and it keeps ticking inside a
            // modal dialog's loop, which is how the dialog gets found.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                T form = System.Windows.Forms.Application.OpenForms.OfType<T>().FirstOrDefault();
                // When no form of that type is open yet, the tick returns and the timer tries
                // again.
                if (form == null) return;
                // The timer is disposed before work runs, so work happens only once, even when
                // work itself opens another modal dialog and blocks.
                timer.Dispose();
                work(form);
            };
            timer.Start();
        }

        private static IWorkbookReader Read(string path, ReadFormat format, out IGridReader sheet)
        {
            // The caller owns and disposes the returned reader; sheet is its first grid.
            IWorkbookReader book = ReadFactory.BuildReader(format, path, null);
            Assert.True(book.InitializeAsync().GetAwaiter().GetResult());
            sheet = book.Sheets.First();
            return book;
        }

        private static List<string> Row(IGridReader sheet, int row)
        {
            // Reads one row as strings across all columns, so the column index of a title can be
            // found with IndexOf.
            return Enumerable.Range(0, sheet.ColumnsCount).Select(c => sheet.GetCellValeAsString(row, c)).ToList();
        }

        private static object Property(Topic topic, string name)
        {
            // Single throws when the property is missing or appears twice.
            return topic.DataContainer.CustomProperties.CustomPropertyCollection.Cast<CustomProperty>().Single(p => p.CustomPropertyName == name).Value;
        }
    }
}
