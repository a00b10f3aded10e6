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
            Topic a = doc.CentralTopic.AddSubTopic("A");
            Topic a1 = a.AddSubTopic("A1");
            Topic b = doc.CentralTopic.AddSubTopic("B");
            doc.AddFloatingTopic("F");
            a.Notes.Text = "note of A";
            a.Task.Priority = MmTaskPriority.mmTaskPriority2;
            a.Task.Complete = 50;
            a.Task.StartDate = new DateTime(2024, 3, 4);
            a.Task.Resources = "Ann; Bob";
            a.Task.Duration = 2;
            a.DataContainer.CustomProperties.CustomPropertyCollection
                .AddCustomProperty("Cost", "Cost", MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal).Value = 12.5;
            MapMarkerGroup status = doc.MapMarkerGroups.AddTextLabelMarkerGroup("Status");
            status.AddTextLabelMarker("Open");
            a1.TextLabels.AddTextLabelFromGroup("Open", status.GroupId);
            a1.Icons.Add(Host.Icon.Stock(MmStockIcon.mmStockIconClock));
            a1.Hyperlinks.AddHyperlink("http://example.org/");
            Host.Relationship rel = doc.AddRelationship(a1, b);
            rel.UnfilteredCalloutTopics.Add("needs");
            doc.AddRelationship(a, b).IsDependency = true;

            using (var map = new MapController(doc, false))
            {
                var topics = InMapOrder(map);
                Assert.Equal(new[] { "Plan", "A", "A1", "B", "F" }, topics.Select(t => t.Text));
                Assert.Equal(new[] { 0, 1, 2, 1, 0 }, topics.Select(t => t.Level));
                Assert.True(new[] { TopicType.Central, TopicType.Main, TopicType.Subtopic, TopicType.Main, TopicType.Floating }.SequenceEqual(topics.Select(t => t.Type)));

                ITopicReader ta = topics[1];
                Assert.Equal("note of A", ((INotes)ta).GetNote(FormattedTextType.Txt).PlainText);
                Assert.Equal(Priority.Priority2, ta.Task.Priority);
                Assert.Equal(50, ta.Task.Progress);
                Assert.Equal(new DateTime(2024, 3, 4), ta.Task.StartDate);
                Assert.Equal(new[] { "Ann", "Bob" }, ta.Task.Resources.Select(r => r.Name));
                Assert.Equal(16, ta.Task.Duration[TaskDurationUnit.Hours]);
                Assert.Equal(b.Guid, ta.Task.Dependencies.Single().Object2Id);
                var cost = ta.Properties.Single();
                Assert.Equal(("Cost", PropertyFormat.Decimal, (object)12.5), (cost.Name, cost.Format, cost.Value));
                Assert.Null(topics[3].Task.Priority);

                ITopicReader ta1 = topics[2];
                Assert.Equal(new TopicData.Tag { GroupId = status.GroupId, Name = "Open" }, ta1.Tags.Single());
                Assert.Contains(map.TagsGroups, g => g.Id == status.GroupId && g.Name == "Status");
                Assert.Equal("[\"mmStockIconClock\", \"\"]", ta1.Icons.Single().Signature);
                Assert.Equal("http://example.org/", ta1.Hyperlinks.Single().Url);
                var relationship = ta1.Relationships.Single();
                Assert.Equal(("needs", a1.Guid, "B"), (relationship.Name, relationship.Object1Id, relationship.Object2Text));
                Assert.Equal(a.Guid, ((ITopicReader)ta1.Parent).Id);

                using (IGroupReader priorities = map.GetPrioritiesGroup())
                    Assert.Equal(Enumerable.Range(1, 9), priorities.Markers.Cast<PriorityMarker>().Select(m => (int)m.Priority));
                using (IGroupReader progress = map.GetProgressGroup())
                    Assert.Contains(progress.Markers.Cast<ProgressMarker>(), m => m.Progress == 75);
            }
        }

        [Fact]
        public void WriteMap_CreatesTopicsWithTheirData_AndAMissingTagGroup()
        {
            Document doc = m_host.Documents.Add("Plan");
            using (var map = new MapController(doc, false))
            {
                ITopicWriter central = (ITopicWriter)map.VisibleCentralTopic;
                ITopicWriter a = central.CreateSubTopic("A");
                ITopicWriter a1 = a.CreateSubTopic("A1");
                ITopicWriter b = central.CreateSubTopic("B");

                a.Task = new TopicData.TaskInfo
                {
                    Priority = Priority.PRIORITY_3, Progress = 25, DueDate = new DateTime(2024, 5, 6),
                    Resources = { new TopicData.Resource { Name = "Ann" }, new TopicData.Resource { Name = "Doe, Jane" } },
                    Dependencies = { new TopicData.TaskInfo.Dependency { Object1Id = ((IMapObject)a).Id, Object2Id = ((IMapObject)b).Id, Type = TaskDependency.StartToStart } }
                };
                Assert.True(a.AddProperty(new TopicData.Property
                {
                    Name = "Price", Format = PropertyFormat.Currency, Value = 9.5,
                    FormattingOptions = new TopicData.Property.CurrencyFormattingOptions { CurrencySymbol = "€", DecimalPlaces = 1, NegativeRepresentation = NegativeCurrencyRepresentation.SignSymbolNumber }
                }));
                Assert.True(((INotes)a).SetNotes(new TopicData.NoteInfo { PlainText = "first" }));
                Assert.True(((INotes)a).AppendRtf(@"{\rtf1{\fonttbl{\f0 Arial;}}\b second\b0\par third \'e9}"));

                // The import's way to a tag group: look it up by name, add it when the map lacks it.
                Assert.DoesNotContain(a1.Map.TagsGroups, g => g.Name == "Status");
                MarkersGroup group = ((IMapWriter)a1.Map).AddTagGroup("Status");
                Assert.True(a1.AddTag(new TopicData.Tag { GroupId = group.Id, Name = "Done" }));
                Assert.True(a1.AddHyperlink(new TopicData.Hyperlink { Address = "", TargetTopicId = ((IMapObject)b).Id }));
                Assert.Equal("[\"mmStockIconClock\", \"\"]", a1.AddIcon("[\"mmStockIconClock\", \"\"]").Signature);
                Assert.Null(a1.AddIcon("[\"\", \"no-such-icon\"]"));
                Assert.True(a1.AddComment(new TopicData.Comment { Author = "Ann", Text = "ok" }));
                var added = map.AddRelationship(new RelationshipInfo { Name = "needs", Object1Id = ((IMapObject)a1).Id, Object2Id = ((IMapObject)b).Id });
                Assert.Null(map.AddRelationship(new RelationshipInfo { Object1Id = "nowhere", Object2Id = ((IMapObject)b).Id }));

                Topic ha = doc.CentralTopic.SubTopics[1], ha1 = ha.SubTopics[1], hb = doc.CentralTopic.SubTopics[2];
                Assert.Equal(new[] { "A", "B" }, doc.CentralTopic.SubTopics.Cast<Topic>().Select(t => t.Text));
                Assert.Equal((MmTaskPriority.mmTaskPriority3, 25, new DateTime(2024, 5, 6), "Ann; Doe, Jane"),
                    (ha.Task.Priority, ha.Task.Complete, ha.Task.DueDate, ha.Task.Resources));
                Host.Relationship dependency = doc.Relationships.Cast<Host.Relationship>().Single(r => r.IsDependency);
                Assert.Equal((ha, hb, MmDependencyType.mmStartToStart), (dependency.ConnectedObject1, dependency.ConnectedObject2, dependency.DependencyType));
                CustomProperty price = ha.DataContainer.CustomProperties.CustomPropertyCollection[1];
                Assert.Equal((9.5, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency, "€", 1, MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber),
                    ((double)price.Value, price.CustomPropertyFormat.FormatType, price.CustomPropertyFormat.CurrencySymbol, price.CustomPropertyFormat.DecimalPlaces, price.CustomPropertyFormat.NegativeCurrencyRepresentation));
                Assert.Equal("first" + Environment.NewLine + "second" + Environment.NewLine + "third é", ha.Notes.Text);

                MapMarkerGroup status = doc.MapMarkerGroups.Cast<MapMarkerGroup>().Single(g => g.Name == "Status");
                Assert.Equal(MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel, status.Type);
                Assert.Equal("Done", status[1].Label);
                Assert.True(ha1.TextLabels.ContainsTextLabelFromGroup("Done", status.GroupId));
                Assert.Equal(hb.Guid, ha1.Hyperlinks[1].Bookmark);
                Assert.Equal(MmStockIcon.mmStockIconClock, ha1.Icons.Single().StockIcon);
                Assert.Equal(("Ann", "ok"), (ha1.Comments[1].Author, ha1.Comments[1].Text));
                Host.Relationship relationship = (Host.Relationship)doc.FindByGuid(added.Id);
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
                    await Task.Yield();
                    var writer = (IMapWriter)m;
                    writer.CreateFloatingTopic("one");
                    executing.Add(doc.TransactionLog.Last().IsExecuting);
                    Assert.True(transaction.Commit());
                    writer.CreateFloatingTopic("two");
                    executing.Add(doc.TransactionLog.Last().IsExecuting);
                };
                Assert.True(await transaction.StartAsync());

                Assert.Equal(new[] { true, true }, executing);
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
                cancelled.DoWorkAsync += m => throw new OperationCanceledException();
                Assert.False(await cancelled.StartAsync());
                Assert.Equal(new[] { "boom" }, logger.Entries);
                Assert.All(doc.TransactionLog, t => Assert.False(t.IsExecuting));
            }
        }

        private class ListLogger : ILogger
        {
            public List<string> Entries { get; } = new List<string>();
            public void LogError(string entry, string description = null) => Entries.Add(entry);
            public void LogInfo(string entry, string description = null) => Entries.Add(entry);
            public void LogException(Exception e, string description = null) => Entries.Add(e.Message);
        }
    }
}
