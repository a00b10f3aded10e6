/*
 * Drives the add-in library's MapController against a live host document through the host's
 * interop types. The reading test builds a map with the host's API and checks what the controller
 * reports through its reader interfaces. The writing test does the reverse: it creates data
 * through the writer interfaces and checks the result with the host's API. The third test checks
 * that an async transaction wraps its worker's changes into undo steps, that Commit closes one
 * step and opens the next, and how failure and cancellation are answered and logged. Each test
 * opens a fresh document named "Plan" in the instance's host Application.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Task = System.Threading.Tasks.Task;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using Xunit;
using Host = Elnerex.MindManager.Interop;

namespace ElnerexAddInLibrary.Tests
{
    public class MapTests
    {
        private readonly Application m_host = new Application();

        /// <summary>
        /// Collects topics depth-first, each parent before its subtopics, starting at the central
        /// topic and then taking each floating topic with its subtree; the tests index into this
        /// order, so 0 is the central topic, 1 is A, 2 is A1, 3 is B and 4 is F.
        /// </summary>
        private static List<ITopicReader> InMapOrder(IMapReader map)
        {
            var result = new List<ITopicReader>();
            void Walk(ITopicReader t) { result.Add(t); t.SubTopics.ToList().ForEach(Walk); }
            Walk(map.VisibleCentralTopic);
            map.FloatingTopics.ToList().ForEach(Walk);
            return result;
        }

        [Fact]
        public void ReadMap_GivesEveryTopicWithItsData_InMapOrder()
        {
            Document doc = m_host.Documents.Add("Plan");
            // Numbering on the central topic gives main topics the prefixes "1. " and "2. " and
            // A's child "1.1. "; the central and floating topics get none, hence the trailing
            // space in the expected strings.
            doc.CentralTopic.NumberSubTopics = true;
            Topic a = doc.CentralTopic.AddSubTopic("A"), a1 = a.AddSubTopic("A1"), b = doc.CentralTopic.AddSubTopic("B");
            doc.AddFloatingTopic("F");
            a.Notes.Text = "note of A";
            a.Task.Priority = MmTaskPriority.mmTaskPriority2;
            a.Task.Complete = 50;
            a.Task.StartDate = new DateTime(2024, 3, 4);
            a.Task.Resources = "Ann; Bob";
            // This duration of 2 is read back as 16 under TaskDurationUnit.Hours, so each unit
            // counts as eight hours here.
            a.Task.Duration = 2;
            // unchecked lets this ARGB value, whose top bit is set, become a negative int; it is
            // read back as "FF336699".
            a.FillColor.Value = unchecked((int)0xFF336699);
            a.Shape = MmTopicShape.mmTopicShapeNone;
            // A Real custom property is reported with PropertyFormat.Decimal and keeps its value
            // of 12.5.
            a.DataContainer.CustomProperties.CustomPropertyCollection
                .AddCustomProperty("Cost", "Cost", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal).Value = 12.5;
            MapMarkerGroup status = doc.MapMarkerGroups.AddTextLabelMarkerGroup("Status");
            status.AddTextLabelMarker("Open");
            a1.TextLabels.AddTextLabelFromGroup("Open", status.GroupId);
            a1.Icons.Add(Host.Icon.Stock(MmStockIcon.mmStockIconClock));
            a1.Hyperlinks.AddHyperlink("http://example.org/");
            // The callout on the relationship from A1 to B becomes the relationship's Name when it
            // is read.
            doc.AddRelationship(a1, b).UnfilteredCalloutTopics.Add("needs");
            // Marked as a dependency, this link appears in A's task data as its single dependency,
            // with B's Guid as Object2Id.
            doc.AddRelationship(a, b).IsDependency = true;

            using (var map = new MapController(doc, false))
            {
                var topics = InMapOrder(map);
                // Level counts from 0 at the central and floating topics, so A is 1 and A1 is 2.
                Assert.Equal(new[] { "Plan 0 ", "A 1 1. ", "A1 2 1.1. ", "B 1 2. ", "F 0 " }, topics.Select(t => $"{t.Text} {t.Level} {t.NumberingPrefix}"));
                Assert.True(new[] { TopicType.Central, TopicType.Main, TopicType.Subtopic, TopicType.Main, TopicType.Floating }.SequenceEqual(topics.Select(t => t.Type)));

                ITopicReader ta = topics[1], ta1 = topics[2];
                TopicData.TaskInfo task = ta.Task;
                // The semicolon-separated resources split into two names; LineColor was never set,
                // so it reports IsDefault, and the None shape reads as NoBorderShape.
                Assert.Equal($"note of A|2|50|2024-03-04|Ann,Bob|16|{b.Guid}|FF336699 True|True", string.Join("|", ta.Note.PlainText, (int?)task.Priority, task.Progress,
                    task.StartDate?.ToString("yyyy-MM-dd"), string.Join(",", task.Resources.Select(r => r.Name)), task.Duration[TaskDurationUnit.Hours],
                    task.Dependencies.Single().Object2Id, $"{ta.FillColor.Color.ToArgb():X8} {ta.LineColor.IsDefault}", ta.NoBorderShape));
                var cost = ta.Properties.Single();
                Assert.Equal(("Cost", PropertyFormat.Decimal, (object)12.5), (cost.Name, cost.Format, cost.Value));
                // B has no priority set, which reads as null rather than as a default level.
                Assert.Null(topics[3].Task.Priority);

                var relationship = ta1.Relationships.Single();
                // An icon is identified by a two-element signature, a stock icon name and an empty
                // second part; the tag's group name is found in map.TagsGroups by its GroupId.
                Assert.Equal(("[\"mmStockIconClock\", \"\"]", "http://example.org/", "needs", a1.Guid, "B", a.Guid, new TopicData.Tag { GroupId = status.GroupId, Name = "Open" }, "Status"),
                    (ta1.Icons.Single().Signature, ta1.Hyperlinks.Single().Url, relationship.Name, relationship.Object1Id, relationship.Object2Text, ((ITopicReader)ta1.Parent).Id,
                    ta1.Tags.Single(), map.TagsGroups.Single(g => g.Id == status.GroupId).Name));
                using (Stream image = map.GetTopicIconImage(ta1.Id, ta1.Icons.Single().Signature))
                using (IGroupReader priorities = map.GetPrioritiesGroup())
                using (IGroupReader progress = map.GetProgressGroup())
                {
                    // 0x89 is the first byte of the PNG signature.
                    Assert.Equal(0x89, image.ReadByte());   // the host's picture (PNG) of the icon
                    // The priority group holds nine markers, priorities 1 through 9.
                    Assert.Equal(Enumerable.Range(1, 9), priorities.Markers.Cast<PriorityMarker>().Select(m => (int)m.Priority));
                    Assert.Contains(progress.Markers.Cast<ProgressMarker>(), m => m.Progress == 75);
                }
            }
        }

        [Fact]
        public void WriteMap_CreatesTopicsWithTheirData_AndAMissingTagGroup()
        {
            Document doc = m_host.Documents.Add("Plan");
            using (var map = new MapController(doc, false))
            {
                // The reader of the central topic is cast to ITopicWriter, and created topics are
                // cast to IMapObject for their ids.
                ITopicWriter central = (ITopicWriter)map.VisibleCentralTopic;
                ITopicWriter a = central.CreateSubTopic("A"), a1 = a.CreateSubTopic("A1"), b = central.CreateSubTopic("B");
                // Priority 3, progress 25 and the due date map onto the host task's priority,
                // percent complete and due date, and the dependency onto a StartToStart host
                // relationship.
                a.Task = new TopicData.TaskInfo
                {
                    Priority = Priority.PRIORITY_3, Progress = 25, DueDate = new DateTime(2024, 5, 6),
                    Resources = { new TopicData.Resource { Name = "Ann" }, new TopicData.Resource { Name = "Doe, Jane" } },
                    Dependencies = { new TopicData.TaskInfo.Dependency { Object1Id = ((IMapObject)a).Id, Object2Id = ((IMapObject)b).Id, Type = TaskDependency.StartToStart } }
                };
                // The import's way to a tag group: look it up by name, add it when the map lacks it.
                Assert.DoesNotContain(a1.Map.TagsGroups, g => g.Name == "Status");
                // The tag added below uses the Id of the group this call creates.
                MarkersGroup group = ((IMapWriter)a1.Map).AddTagGroup("Status");
                // Each writer call below must answer true, and AddIcon is compared by the
                // signature of the icon it returns; the hyperlink with an empty Address and a
                // TargetTopicId links to B.
                Assert.All(new[]
                {
                    a.AddProperty(new TopicData.Property { Name = "Price", Format = PropertyFormat.Currency, Value = 9.5, FormattingOptions = new TopicData.Property.CurrencyFormattingOptions
                        { CurrencySymbol = "€", DecimalPlaces = 1, NegativeRepresentation = NegativeCurrencyRepresentation.SignSymbolNumber } }),
                    ((INotes)a).SetNotes(new TopicData.NoteInfo { PlainText = "first" }),
                    ((INotes)a).AppendRtf(@"{\rtf1{\fonttbl{\f0 Arial;}}\b second\b0\par third \'e9}"),
                    a1.AddTag(new TopicData.Tag { GroupId = group.Id, Name = "Done" }),
                    a1.AddHyperlink(new TopicData.Hyperlink { Address = "", TargetTopicId = ((IMapObject)b).Id }),
                    a1.AddComment(new TopicData.Comment { Author = "Ann", Text = "ok" }),
                    a1.AddIcon("[\"mmStockIconClock\", \"\"]").Signature == "[\"mmStockIconClock\", \"\"]"
                }, Assert.True);
                var added = map.AddRelationship(new RelationshipInfo { Name = "needs", Object1Id = ((IMapObject)a1).Id, Object2Id = ((IMapObject)b).Id });
                // An unknown icon signature and a relationship whose first end matches no object
                // both give null.
                Assert.All(new object[] { a1.AddIcon("[\"\", \"no-such-icon\"]"), map.AddRelationship(new RelationshipInfo { Object1Id = "nowhere", Object2Id = ((IMapObject)b).Id }) }, Assert.Null);

                // Host collections are indexed from 1, so SubTopics[1] is A and SubTopics[2] is B.
                Topic ha = doc.CentralTopic.SubTopics[1], ha1 = ha.SubTopics[1], hb = doc.CentralTopic.SubTopics[2];
                Assert.Equal(new[] { "A", "B" }, doc.CentralTopic.SubTopics.Cast<Topic>().Select(t => t.Text));
                // The two resources come back joined with "; ", so the comma inside the second
                // name survives.
                Assert.Equal((MmTaskPriority.mmTaskPriority3, 25, new DateTime(2024, 5, 6), "Ann; Doe, Jane"), (ha.Task.Priority, ha.Task.Complete, ha.Task.DueDate, ha.Task.Resources));
                Host.Relationship dependency = doc.Relationships.Cast<Host.Relationship>().Single(r => r.IsDependency);
                Assert.Equal((ha, hb, MmDependencyType.mmStartToStart), (dependency.ConnectedObject1, dependency.ConnectedObject2, dependency.DependencyType));
                CustomPropertyFormat price = ha.DataContainer.CustomProperties.CustomPropertyCollection[1].CustomPropertyFormat;
                Assert.Equal((9.5, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency, "€", 1, MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber),
                    ((double)ha.DataContainer.CustomProperties.CustomPropertyCollection[1].Value, price.FormatType, price.CurrencySymbol, price.DecimalPlaces, price.NegativeCurrencyRepresentation));
                // The host reads the RTF: its marks stay in the note's XHTML.
                Assert.Equal("first" + Environment.NewLine + "second" + Environment.NewLine + "third é", ha.Notes.Text);
                // The plain note and the appended RTF each become separate lines, and the \b run
                // survives as <b> in the XHTML.
                Assert.Contains("<p><b>second</b></p>", ha.Notes.TextXHTML);

                // The group added through AddTagGroup appears to the host as a text-label group
                // whose first marker is "Done"; B's Guid is stored as the hyperlink's bookmark.
                MapMarkerGroup status = doc.MapMarkerGroups.Cast<MapMarkerGroup>().Single(g => g.Name == "Status");
                Host.Relationship relationship = (Host.Relationship)doc.FindByGuid(added.Id);
                Assert.Equal((MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel, "Done", true, hb.Guid, MmStockIcon.mmStockIconClock, "Ann ok"),
                    (status.Type, status[1].Label, ha1.TextLabels.ContainsTextLabelFromGroup("Done", status.GroupId), ha1.Hyperlinks[1].Bookmark, ha1.Icons.Single().StockIcon, ha1.Comments[1].Author + " " + ha1.Comments[1].Text));
                // The relationship is found through the Id that AddRelationship returned, which
                // the host resolves as a Guid.
                Assert.Equal((ha1, hb, "needs"), (relationship.ConnectedObject1, relationship.ConnectedObject2, relationship.UnfilteredCalloutTopics[1].Text));
            }
        }

        [Fact]
        public async Task AsyncTransaction_GroupsTheWorkIntoUndoSteps_CommitStartsTheNext()
        {
            Document doc = m_host.Documents.Add("Plan");
            var logger = new ListLogger();
            using (var map = new MapController(doc, false) { Logger = logger })
            using (IAsyncTransaction transaction = map.CreateAsyncTransaction("Import"))
            {
                var executing = new List<bool>();
                transaction.DoWorkAsync += async m =>
                {
                    // Yielding first makes the changes happen after an await, not in the
                    // synchronous part of StartAsync.
                    await Task.Yield();
                    var writer = (IMapWriter)m;
                    writer.CreateFloatingTopic("one");
                    // The newest log entry is still executing while the worker runs, both before
                    // and after Commit.
                    executing.Add(doc.TransactionLog.Last().IsExecuting);
                    // Commit ends the current undo step and opens a new one with the same caption,
                    // so "two" lands in a second step.
                    Assert.True(transaction.Commit());
                    writer.CreateFloatingTopic("two");
                    executing.Add(doc.TransactionLog.Last().IsExecuting);
                };
                Assert.True(await transaction.StartAsync());

                Assert.Equal(new[] { true, true }, executing);
                // Two steps both carry the caption "Import", and none is still executing once
                // StartAsync has completed.
                Assert.Equal(new[] { "Import", "Import" }, doc.TransactionLog.Select(t => t.UndoCaption));
                Assert.All(doc.TransactionLog, t => Assert.False(t.IsExecuting));
                Assert.Equal(new[] { "one", "two" }, doc.AllFloatingTopics.Cast<Topic>().Select(t => t.Text));
            }

            // A failing worker ends the step, is logged and answers false; a cancelled one is not logged.
            using (var map = new MapController(doc, false) { Logger = logger })
            {
                var failing = map.CreateAsyncTransaction("Fail");
                failing.DoWorkAsync += m => throw new InvalidOperationException("boom");
                Assert.False(await failing.StartAsync());
                var cancelled = map.CreateAsyncTransaction("Cancel");
                // OperationCanceledException also makes StartAsync answer false, but it is not
                // logged.
                cancelled.DoWorkAsync += m => throw new OperationCanceledException();
                Assert.False(await cancelled.StartAsync());
                // The shared logger holds only the failure's message, so the successful first
                // transaction logged nothing either.
                Assert.Equal(new[] { "boom" }, logger.Entries);
                Assert.All(doc.TransactionLog, t => Assert.False(t.IsExecuting));
            }
        }

        /// <summary>
        /// Records the entry text, or the exception's message, and drops any description, so tests
        /// compare plain strings.
        /// </summary>
        private class ListLogger : ILogger
        {
            public List<string> Entries { get; } = new List<string>();
            public void LogError(string entry, string description = null) => Entries.Add(entry);
            public void LogInfo(string entry, string description = null) => Entries.Add(entry);
            public void LogException(Exception e, string description = null) => Entries.Add(e.Message);
        }
    }
}
