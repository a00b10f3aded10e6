/*
 * Imports a Word document into a newly created map by reading its paragraphs in order and
 * classifying each by its custom style as a topic, callout, floating topic or an attribute of an
 * earlier topic. ExecuteAsync opens the document and the map, then runs ProcessParagraphs on a
 * pool thread inside an async map transaction while main-window drawing is suspended. Topics are
 * tracked in an ImportInfoTree whose items carry scope level, paragraph level and indent, and the
 * Find*Parent helpers walk that tree upward to place each paragraph. Document ids are mapped to
 * new map ids as objects are created. Notes, task data and unresolved topic links are gathered per
 * topic and written by ImportAllCollectedInfo after the last paragraph.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using static Elnerex.AddInLibrary.Data.TopicData;
using Elnerex.IO.Log;
using Elnerex.MmWordAddIn.Data;
using Elnerex.MmWordAddIn.Properties;
using Elnerex.UI;
using DocumentNodes = Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.Core
{
    /// <summary>
    /// Keeps all per-import state in fields filled during ExecuteAsync: id maps, caches, pending
    /// callouts and pending links. Dispose releases the map, the icon groups and the imported topic
    /// handles through CleanResources.
    /// </summary>
    internal class CreateMapCommand : IDisposable
    {
        /// <summary>
        /// Int32.MaxValue means no limit. The modulo check in ProcessParagraphs only fires when the
        /// topic counter is a multiple of the limit, so with this value a commit would need
        /// Int32.MaxValue topics.
        /// </summary>
        private const int c_rollbackDeltaTopicsNoLimit = Int32.MaxValue;
        /// <summary>
        /// With 500, a commit is attempted when the topic counter reaches 500, 1000, 1500 and so
        /// on. EstimateTransactionLimit selects this value for x86 and unknown architectures.
        /// </summary>
        private const int c_rollbackDeltaTopicsLimitForx86 = 500;
        private const int c_rollbackDeltaTopicsLimitForx64 = Int32.MaxValue;
        /// <summary>
        /// HTML notes are saved as index.html in a unique subfolder of the temp directory's Notes
        /// folder, and that subfolder is named after the topic id.
        /// </summary>
        private const string c_notesFolderName="Notes";
        private const string c_htmlFileName="index.html";

        internal delegate void ProgressStartHandler(int stepsCount);

        internal delegate void ProgressHandler(int step, string stepMessage);

        internal delegate void ProgressEndHandler();

        internal delegate void CommitHandler();

        /// <summary>
        /// Raised once from InitProgress with the number of paragraphs. Later Progress steps count
        /// consumed paragraphs against this total.
        /// </summary>
        internal event ProgressStartHandler ProgressStart;

        /// <summary>
        /// Raised mostly from ProcessParagraphs, which runs inside Task.Run, so handlers are called
        /// on a pool thread. ExecuteAsync and the transaction worker also raise it with step 0 to
        /// show status messages.
        /// </summary>
        internal event ProgressHandler Progress;

        /// <summary>
        /// Raised only when the transaction finished with a true result. Cancellation and failure
        /// skip it.
        /// </summary>
        internal event ProgressEndHandler ProgressEnd;

        /// <summary>
        /// Raised after each successful intermediate transaction commit made at a multiple of the
        /// rollback limit. Like Progress, it fires on the worker thread.
        /// </summary>
        internal event CommitHandler Commit;

        /// <summary>
        /// Only stores the inputs. The document and the map are opened later by ExecuteAsync
        /// through InitImport.
        /// </summary>
        internal CreateMapCommand(WordAddIn addIn, string srcDocument)
        {
            AddIn = addIn;
            Logger = addIn.Logger;
            m_sourcePath = srcDocument;
        }

        internal WordAddIn AddIn { get; }

        internal Elnerex.AddInLibrary.ILogger Logger { get; }

        /// <summary>
        /// Becomes true once an intermediate commit has succeeded during the paragraph pass.
        /// ExecuteAsync resets it to false at the start of each run.
        /// </summary>
        internal bool IsRollbackDeltaLimitReached { get; private set; }

        /// <summary>
        /// Returns false when the document or map could not be opened, when the transaction reports
        /// failure without cancellation, or when an unexpected exception is logged.
        /// OperationCanceledException propagates to the caller, including the one raised when the
        /// transaction returned false after cancellation was requested.
        /// </summary>
        internal async Task<bool> ExecuteAsync(CancellationToken cancellationToken)
        {
            bool res = true;
            NextProgressStep(0, Resources.ImportStatus_Init);
            // InitImport runs before the token is stored and before the commit flag is reset. On
            // failure it has already passed an error to Utils.HandleError.
            res = InitImport(m_sourcePath);

            IsRollbackDeltaLimitReached = false;
            m_cancelationToken = cancellationToken;
            if (!res)
                return res;
            try
            {
                var paragraphs = m_docReader.AllParagraphs;

                int paragraphsCount = paragraphs.Count();
                // The tree's root wraps the new map's visible central topic, so imported topics
                // are created beneath it.
                m_importTree = new ImportInfoTree(m_mapReader.VisibleCentralTopic as ITopicWriter);

                // The worker captures res, but anything it assigns is overwritten by the
                // StartAsync result below. Its own checks only decide whether the paragraph pass
                // runs at all.
                TransactionDoWorkAsyncEventHandler worker = async map =>
                {
                    res = (map is IMapReader);
                    if (!res) return;
                    NextProgressStep(0, Resources.ImportStatus_Start);
                    var wnd = AddIn.Application as IApplicationWindows;
                    IntPtr handle = wnd?.MainWindow?.Handle ?? IntPtr.Zero;
                    // The guard suspends main-window drawing for the whole paragraph pass and
                    // resumes it on dispose, even if ProcessParagraphs throws. A zero handle is
                    // passed on when no window is available.
                    using (new RAIIGuard(() => NativeWindowUtils.SuspendDrawing(handle),
                        () => NativeWindowUtils.ResumeDrawing(handle)))
                    {
                        // ProcessParagraphs runs on a pool thread. Everything it calls, including
                        // map writes and progress events, therefore happens off the calling
                        // thread.
                        res = await Task.Run(() => ProcessParagraphs(paragraphs, m_importTree.RootItem), cancellationToken);
                    }
                };

                using (var transaction = m_mapWriter.CreateAsyncTransaction(Resources.WordImportTransactionCaption))
                {
                    try
                    {
                        // The commit interval must be set before StartAsync, because the worker
                        // reads m_rollbackDeltaTopicsLimit as soon as topics are created.
                        EstimateTransactionLimit();
                        // ProcessParagraphs reads m_transaction for intermediate commits. The
                        // finally block detaches the worker and clears the field, so the
                        // transaction is not used after disposal.
                        m_transaction = transaction;
                        m_transaction.DoWorkAsync += worker;
                        InitProgress(paragraphsCount);

                        var taskRes = await m_transaction.StartAsync();
                        // A false result becomes OperationCanceledException when cancellation was
                        // requested. Otherwise false is returned without raising ProgressEnd.
                        res = taskRes; if (res)
                        {
                            FinishProgress();
                        }
                        else
                            cancellationToken.ThrowIfCancellationRequested();
                    }
                    finally
                    {
                        m_transaction.DoWorkAsync -= worker;
                        m_transaction = null;
                    }
                }
            }
            catch (OperationCanceledException)
            { throw; }
            catch (Exception e)
            {
                res = false;
                Logger?.LogException(e);
            }

            return res;
        }

        /// <summary>
        /// Walks the paragraphs from startParagraph, letting ProcessParagraph consume one or more
        /// at a time, then writes the collected data. Returns true even when ImportAllCollectedInfo
        /// reports a problem, in which case the user only gets a notification. Returns false only
        /// when an exception other than cancellation escapes the loop.
        /// </summary>
        private bool ProcessParagraphs(IEnumerable<DocumentNodes.Paragraph> paragraphs, ImportTopicInfo parent,
            int startParagraph = 0)
        {
            m_cancelationToken.ThrowIfCancellationRequested();
            bool res = false;
            try
            {
                // The culture is set on the pool thread, so the resource strings used for progress
                // and notifications follow the add-in's UI culture.
                Thread.CurrentThread.CurrentUICulture = AddIn.UiCulture;
                // lastTopicInfo is the topic the next paragraph is resolved against. It changes
                // only when ProcessParagraph succeeds with a non-null topic.
                ImportTopicInfo lastTopicInfo = parent;

                int paragraphCount = paragraphs.Count();
                int lastStartParagraphIndex = startParagraph;
                // The loop has no increment. ProcessParagraph advances curParagraphIndex by ref:
                // by one normally, or by the size of a property, tag or comment block.
                for (int curParagraphIndex = startParagraph; curParagraphIndex < paragraphCount;)
                {
                    ImportTopicInfo curTopicInfo = null;
                    if (ProcessParagraph(paragraphs, lastTopicInfo, ref curParagraphIndex, out curTopicInfo)
                        && curTopicInfo != null)
                    {
                        // Only a newly returned topic triggers the commit check, so attribute
                        // paragraphs that return the same topic never commit. With a limit of 500,
                        // the check passes when the counter stands at 500 after the 500th topic.
                        if (lastTopicInfo != curTopicInfo)
                        {
                            if (m_processedTopicsCount % m_rollbackDeltaTopicsLimit == 0) // check every m_rollbackDeltaTopicsLimit topics
                            {
                                // With no transaction, the null-coalesce treats the commit as
                                // successful, so the flag is still set and the event still fires.
                                if (m_transaction?.Commit() ?? true)
                                {
                                    IsRollbackDeltaLimitReached = true;
                                    Commit?.Invoke();
                                }

                            }
                        }

                        lastTopicInfo = curTopicInfo;
                    }
                    // The message names the current topic's text. When no topic is known, the
                    // format receives null.
                    string stepMessage = string.Format(Resources.ImportStatus_InProgress_Format, (curTopicInfo?.ImportedTopic as ITopicReader)?.Text);
                    // Progress advances by the number of paragraphs just consumed. For example, a
                    // three-paragraph property block starting at index 10 moves the index to 13
                    // and adds 3.
                    NextProgressStep(curParagraphIndex - lastStartParagraphIndex, stepMessage);
                    lastStartParagraphIndex = curParagraphIndex;
                }

                // Runs once after the loop, so queued links whose target topic appeared later in
                // the document can be resolved against the complete id map.
                if (!ImportAllCollectedInfo())
                {
                    string message = string.Format(Resources.DocumentImportErrorMessage, Path.GetFileName(m_sourcePath));
                    (AddIn.Application as INotification)?.ShowNotification(Resources.DocumentImportErrorTitle, message);
                }

                res = true;
            }
            catch (OperationCanceledException)
            { throw; }
            catch (Exception e)
            {
                Logger?.LogException(e);
            }

            return res;
        }

        /// <summary>
        /// Consumes the paragraph at startParagraphIndex (and, for block types, the ones after it)
        /// and dispatches it by import type. Returns through currentInfo the topic that later
        /// paragraphs resolve against: a new topic for topic-like types, otherwise previousInfo.
        /// Exceptions are logged and give false. The index has already moved, so the caller skips
        /// the failing paragraph.
        /// </summary>
        private bool ProcessParagraph(IEnumerable<DocumentNodes.Paragraph> paragraphs,
            ImportTopicInfo previousInfo, ref int startParagraphIndex, out ImportTopicInfo currentInfo)
        {
            m_cancelationToken.ThrowIfCancellationRequested();
            bool res = true;
            currentInfo = null;
            try
            {
                // The index is incremented here, so the handlers below use startParagraphIndex - 1
                // to refer to the current paragraph.
                DocumentNodes.Paragraph curParagraph = paragraphs.ElementAt(startParagraphIndex++);

                CustomStyle mmStyle = ImportUtils.GetMmCustomStyle(curParagraph);

                if (ImportUtils.IsParagraphShouldBeImported(curParagraph, mmStyle))
                {
                    ImportType importType = ImportUtils.GetImportType(curParagraph, mmStyle);

                    int scopeLevel = ImportUtils.GetScopeLevel(curParagraph);
                    int paragraphLevel = ImportUtils.GetLevel(curParagraph, mmStyle);

                    bool noParents = m_importTree.IsEmpty; // no successful root topic imported before
                    // Rewrites the type to Topic in three cases: a central topic once the tree has
                    // items, a callout while nothing has been imported, and non-blank Misc text
                    // before any topic. Blank Misc paragraphs at the start keep their type and go
                    // to CollectNotes.
                    if ((importType.Equals(ImportType.CentralTopic) && !noParents)
                        || (noParents && importType.Equals(ImportType.Callout))
                        || (noParents && importType.Equals(ImportType.Misc) &&
                            !string.IsNullOrWhiteSpace(curParagraph.GetText(false))))
                    {
                        // if "none" is hard import as topic
                        importType = ImportType.Topic;
                    }

                    // Unknown and Empty paragraphs add nothing. Types that attach data to a topic
                    // leave currentInfo null, so the fallback below keeps previousInfo.
                    switch (importType)
                    {
                        case ImportType.Unknown:
                        case ImportType.Empty:
                            break;
                        case ImportType.CentralTopic:
                            // The central-topic paragraph fills the existing item instead of
                            // creating a topic, so currentInfo stays previousInfo.
                            ImportCentralTopic(previousInfo, curParagraph, scopeLevel);
                            break;
                        case ImportType.Topic:
                        case ImportType.CalloutSubtopic:
                            currentInfo = ImportTopic(previousInfo, importType, curParagraph, scopeLevel, paragraphLevel);
                            break;
                        case ImportType.Callout:
                            currentInfo = ImportCalloutTopic(previousInfo, curParagraph, scopeLevel, paragraphLevel);
                            break;
                        case ImportType.Floating:
                            currentInfo = ImportFloatingTopic(previousInfo, curParagraph, scopeLevel, paragraphLevel);
                            break;
                        case ImportType.Misc:
                        case ImportType.Notes:
                            // Notes do not advance the index. CollectNotes may read many following
                            // paragraphs and records the last one taken, so it skips those
                            // paragraphs when the loop reaches them.
                            CollectNotes(previousInfo, paragraphs, startParagraphIndex - 1);
                            break;
                        case ImportType.Dependency:
                        case ImportType.StartDate:
                        case ImportType.EndDate:
                        case ImportType.Priority:
                        case ImportType.Progress:
                        case ImportType.Duration:
                        case ImportType.Effort:
                        case ImportType.Resource:
                        case ImportType.Milestone:
                        case ImportType.GeneralCost:
                        case ImportType.ResourceCost:
                        case ImportType.TotalCost:
                            // Task attributes are only stored on the owning topic's TaskInfo here.
                            // ImportCollectedInfo applies them to the map later.
                            CollectTaskInfo(previousInfo, importType, paragraphs, startParagraphIndex - 1, scopeLevel);
                            break;
                        case ImportType.Relationship:
                            ImportRelationship(previousInfo, curParagraph);
                            break;
                        case ImportType.Hyperlink:
                            ImportHyperlink(previousInfo, paragraphs, startParagraphIndex - 1, scopeLevel);
                            break;
                        case ImportType.Property:
                            {
                                // The block importers return how many paragraphs they read. One
                                // paragraph was already consumed, so a block of 3 advances the
                                // index by 2 more.
                                int res2 = ImportProperty(previousInfo, paragraphs, startParagraphIndex - 1, scopeLevel);
                                startParagraphIndex += res2 - 1;
                                break;
                            }
                        case ImportType.Tag:
                            {
                                int res2 = ImportTag(previousInfo, paragraphs, startParagraphIndex - 1, scopeLevel);
                                startParagraphIndex += res2 - 1;
                                break;
                            }
                        case ImportType.CommentContent:
                        case ImportType.CommentHeader:
                            {
                                int res2 = ImportComment(previousInfo, paragraphs, startParagraphIndex - 1, scopeLevel);
                                startParagraphIndex += res2 - 1;
                                break;
                            }
                        case ImportType.TopicImage:
                            ImportTopicImage(previousInfo, curParagraph);
                            break;
                        case ImportType.Icon:
                            // With a scope level, the icon owner is resolved by indent. Images
                            // that have no hidden signature text are imported as well.
                            ImportTopicIcons(previousInfo, curParagraph, true, FindGroupName(paragraphs, startParagraphIndex - 1), scopeLevel);
                            break;
                        default:
                            break;
                    }
                }
                // Paragraphs that created no topic leave the caller's current topic unchanged.
                if (currentInfo == null)
                    currentInfo = previousInfo;

            }
            catch (Exception e)
            {
                res = false;
                Logger?.LogException(e);
            }

            return res;
        }

        /// <summary>
        /// Applies task data and notes to every topic in the tree, then retries the queued
        /// topic-to-topic hyperlinks. Every topic is attempted even after a failure, because
        /// ImportCollectedInfo is evaluated before res in the &amp;&amp;. The retried links do not
        /// affect the result.
        /// </summary>
        private bool ImportAllCollectedInfo()
        {
            bool res = true;

            // ToHashSet flattens the tree. A null root leaves topicHierarchy null, so no topic is
            // processed.
            HashSet<ImportTopicInfo> topicHierarchy = m_importTree.RootItem?.ToHashSet();
            topicHierarchy?.ForEach(
                topicInfo =>
                {
                    try
                    {
                        res = ImportCollectedInfo(topicInfo) && res;
                    }
                    catch (Exception e)
                    {
                        res = false;
                        Logger?.LogException(e);
                    }
                });

            m_topic2topicHyperlinks.ForEach(
                kvp => kvp.Value.ForEach(
                    link => ImportTopic2TopicHyperlink(kvp.Key, link)));

            return res;
        }

        /// <summary>
        /// Returns true when the topic has no notes, when its notes are only empty paragraphs, or
        /// when every note node was imported. Task data does not affect the result.
        /// </summary>
        private bool ImportCollectedInfo(ImportTopicInfo topicInfo)
        {
            if (topicInfo.HasTaskInfo)
            {
                // Dependencies are detached before Task is assigned, then added one by one as map
                // dependencies after the task exists. Each added dependency is also registered
                // like a relationship, so pending callouts can move onto it.
                var dependencies = topicInfo.TaskInfo.Dependencies;
                topicInfo.TaskInfo.Dependencies = null;
                topicInfo.ImportedTopic.Task = topicInfo.TaskInfo; // task should be imported before adding relationshipis
                dependencies?.ForEach(
                    dependency =>
                    {
                        var dependencyInfo = m_mapWriter.AddDependency(dependency);
                        MoveCalloutsWithWrongParent(topicInfo, dependency, dependencyInfo);
                    });
            }
            bool res = true;

            List<BaseDocumentNode> notesInfo = null;
            if (topicInfo.HasNotesInfo)
            {
                // Leading separator paragraphs are dropped here. The loop below drops trailing
                // ones.
                notesInfo = topicInfo.NotesInfo.SkipWhile(item =>
                    item is Paragraph && ImportUtils.IsNotesSeparatorParagraph(item as Paragraph)).ToList();

                // Removes one trailing separator per pass until the count stops changing or the
                // list is empty. For example, [A, sep, sep] goes from 3 to 2 to 1 and stops once A
                // is last.
                int notesInfoCount = 0;
                while (notesInfoCount != notesInfo.Count && notesInfo.Count > 0)
                {
                    notesInfoCount = notesInfo.Count;
                    Paragraph notesInfoLast = notesInfo[notesInfoCount - 1] as Paragraph;
                    if (notesInfoLast != null
                        && ImportUtils.IsNotesSeparatorParagraph(notesInfoLast))
                        notesInfo.RemoveAt(notesInfoCount - 1);
                }
            }

            if (notesInfo != null && notesInfo.Any())
            {
                // Notes made only of empty paragraphs are skipped and leave res true.
                if (notesInfo.Any(node => !(node is Paragraph) || ImportUtils.IsNonEmptyNotesParagraph(node as Paragraph)))
                {
                    res = false; // delaying return value until real import is done

                    INotes iNotes = topicInfo.ImportedTopic as INotes;

                    // Tables, whether top-level or nested inside a node, set the order. Without
                    // tables, HTML is tried first and RTF is the fallback. With tables, RTF is
                    // tried first, and HTML only if RTF imported nothing.
                    bool containsTable = notesInfo.Any(node => node is Table || node.GetChildNodes(NodeType.Table, true).Any());
                    int importedNodesCount = 0;

                    if (!containsTable)
                        importedNodesCount = ImportNotesAsHtml(iNotes, notesInfo);

                    if (importedNodesCount == 0)
                    {
                        importedNodesCount = ImportNotesAsRtf(iNotes, notesInfo);
                        if (importedNodesCount == 0 && containsTable)
                        {
                            importedNodesCount = ImportNotesAsHtml(iNotes, notesInfo);
                        }
                    }
                    // Success requires the imported count to equal the node count. For example, 4
                    // nodes with 3 imported gives false.
                    res = importedNodesCount == notesInfo.Count;
                }
            }
            return res;
        }

        /// <summary>
        /// Builds a scratch document from the note nodes, normalises indents and internal links,
        /// saves it as HTML in a temp folder and sets that file as the topic's notes. Returns the
        /// number of nodes written to the scratch document when both the notes and the images were
        /// set, otherwise 0.
        /// </summary>
        private int ImportNotesAsHtml(INotes iNotes, List<BaseDocumentNode> notesInfo)
        {

            int importedNodesCount = 0;
            IDocWriter docWriter;
            int count;
            docWriter = m_docReader.CreateDocumentFromNodes(notesInfo, false, out count);
            if (docWriter != null)
            {
                HashSet<string> topics = null;
                using (var docReader = docWriter.GetDocumentReader())
                {
                    // Remove paragraph's left indent to adjust content to DocWriter scratch pad size
                    Paragraph[] paragraphs = docReader.TopLevelParagraphs.ToArray();
                    Table[] tables = docReader.TopLevelTables.ToArray();
                    // The smallest left indent among top-level paragraphs and tables is subtracted
                    // from all of them. For example, indents 36 and 72 with a table at 54 become
                    // 0, 36 and 18. With no paragraphs or tables the minimum stays double.MaxValue
                    // and nothing changes; a minimum of zero or less also changes nothing.
                    double minLeftIndentPara = paragraphs.Any() ? paragraphs.Min(item => item.LeftIndent) : double.MaxValue;
                    double minLeftIndentTable = tables.Any() ? tables.Min(item => item.LeftIndent) : double.MaxValue;
                    double minLeftIndent = Math.Min(minLeftIndentPara, minLeftIndentTable);
                    if (minLeftIndent > 0 && minLeftIndent < double.MaxValue)
                    {
                        paragraphs.ForEach(item => item.LeftIndent -= minLeftIndent);
                        tables.ForEach(item => item.LeftIndent -= minLeftIndent);
                    }

                    docReader.AllParagraphs.ForEach(paragraph =>
                    {
                        try // paragraph.GetFields may throw exception
                        {
                            // Only hyperlinks with neither an address nor a target point inside
                            // the document. Those whose bookmark maps to an imported topic receive
                            // the new id and are remembered for anchor rewriting; the rest are
                            // unlinked.
                            paragraph.GetFields(FieldType.Hyperlink).Cast<FieldHyperlink>().
                                Where(field => string.IsNullOrEmpty(field.Address) && string.IsNullOrEmpty(field.Target)).
                                ForEach(field =>
                                {
                                    string newLinkId;
                                    if (m_oldId2NewId.TryGetValue(field.SubAddress, out newLinkId))
                                    {
                                        field.SubAddress = newLinkId;
                                        if (topics == null)
                                            topics = new HashSet<string>();
                                        topics.Add(newLinkId);
                                    }
                                    else
                                        field.Unlink();
                                });
                        }
                        catch { }
                    });
                }
                // Each topic gets its own unique directory, so different topics never share an
                // index.html. The directory is registered with the temp collection only after a
                // successful save.
                string tempDir = Path.Combine(AddIn.TempCollection.TempDir, c_notesFolderName);
                string topicId = (iNotes as ITopicReader).Id;
                string notesDir = AddIn.TempCollection.GetUniqueDirectory(tempDir, topicId);
                string htmlFilePath = Path.Combine(notesDir, c_htmlFileName);
                if (docWriter.Save(htmlFilePath, SaveFormat.Html))
                {
                    AddIn.TempCollection.AddDirectory(notesDir);
                    // Adjust hyperlinks to topic with correct new id
                    if (topics != null)
                    {
                        try
                        {
                            // Fix anchors
                            string htmlContent = File.ReadAllText(htmlFilePath, Encoding.UTF8);
                            // The saved HTML refers to bookmarks as #id. Each anchor for a
                            // remapped topic is rewritten to an xpointer selecting the map topic
                            // with that OId. Errors while rewriting are ignored, and the file then
                            // keeps its plain anchors.
                            foreach (string topicId2Fix in topics)
                            {
                                string anchor = " href=\"#" + topicId2Fix + "\"";
                                htmlContent = htmlContent.Replace(anchor,
                                    " href=\"#xpointer(/descendant-or-self::ap:Topic[@OId='" + topicId2Fix + "'])\"");
                            }
                            File.WriteAllText(htmlFilePath, htmlContent, Encoding.UTF8);
                        }
                        catch { }
                    }

                    NoteInfo noteInfo = new NoteInfo();
                    noteInfo.SetText(FormattedTextType.Html, null, htmlFilePath);
                    if (iNotes.SetNotes(noteInfo) && iNotes.InternalizeImages()) // paragraphs have been imported successfully
                        importedNodesCount = count;
                }
            }
            return importedNodesCount;
        }

        /// <summary>
        /// Appends each note node to the topic as RTF and returns the number appended, plus the
        /// empty nodes when at least one append succeeded. notesInfo must not be empty, because
        /// Enumerable.Min throws on an empty sequence; ImportCollectedInfo only calls this with
        /// items.
        /// </summary>
        private int ImportNotesAsRtf(INotes iNotes, List<BaseDocumentNode> notesInfo)
        {
            int res = 0;

            // Nodes that are neither paragraphs nor tables count as double.MaxValue, so they never
            // set the minimum.
            double minLeftIndent = notesInfo.Min(node =>
            {
                double res2 = Double.MaxValue;
                if (node is Paragraph)
                    res2 = (node as Paragraph).LeftIndent;
                else if (node is Table)
                    res2 = (node as Table).LeftIndent;
                return res2;
            });

            // Shifts the source nodes left by the minimum indent and back again. revert negates
            // the amount, so subtracting it restores the original indents.
            void adjustIndent(bool revert)
            {
                if (minLeftIndent > 0 && minLeftIndent < double.MaxValue)
                {
                    double indent = revert ? -minLeftIndent : minLeftIndent;
                    notesInfo.ForEach(node =>
                        {
                            if (node is Paragraph)
                                (node as Paragraph).LeftIndent -= indent;
                            else if (node is Table)
                                (node as Table).LeftIndent -= indent;
                        });
                }
            }

            int emptyNodes = 0;

            // The guard restores the nodes' indents even if ToRtf or AppendRtf throws. The same
            // nodes may be passed to ImportNotesAsHtml afterwards.
            using (new RAIIGuard(() => adjustIndent(false), () => adjustIndent(true)))
            {
                notesInfo.ForEach(info =>
                    {
                        string rtfRepresentation = info.ToRtf();

                        if (!string.IsNullOrEmpty(rtfRepresentation))
                        {
                            if (iNotes.AppendRtf(rtfRepresentation))
                                ++res;
                        }
                        else
                            ++emptyNodes;
                    });
            }

            // Empty nodes count as imported only alongside a real append. For example, 3 nodes
            // with 2 appended and 1 empty gives 3, which matches the node count. If every node is
            // empty the result stays 0, and the caller may fall back to HTML.
            if (emptyNodes > 0 && res > 0)
                res += emptyNodes;
            return res;
        }

        /// <summary>
        /// Reads the notes that follow startParagraphIndex and files each node under its owning
        /// topic. Runs only when the start lies after the last notes paragraph already collected
        /// (or none has been collected yet) and inside the list. Paragraphs taken by an earlier
        /// ReadNotes pass are therefore not collected again when ProcessParagraph reaches them.
        /// </summary>
        private void CollectNotes(ImportTopicInfo topicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs, int startParagraphIndex)
        {
            if ((m_lastImportedNotesParagraph != null ? paragraphs.FindIndex(pr => pr == m_lastImportedNotesParagraph) : -1) < startParagraphIndex && startParagraphIndex < paragraphs.Count())
            {
                var notesInfo = ImportUtils.ReadNotes(paragraphs, topicInfo.Paragraph, startParagraphIndex);
                for (int i = 0; i < notesInfo.Count; i++)
                {
                    var node = notesInfo[i];
                    var notesParent = FindNotesParent(topicInfo, paragraphs, node); // relations with other notes or topics should be estimated after all topics had been created

                    // When a node belongs to another topic, collection restarts from that node for
                    // the new owner and this pass stops. The recursive call handles the remaining
                    // notes.
                    if (topicInfo != notesParent)
                    {
                        var curParagraph = node as DocumentNodes.Paragraph;
                        int curIndex = paragraphs.FindIndex(pr => pr == curParagraph);
                        CollectNotes(notesParent, paragraphs, curIndex);
                        break; // result of recursion is final, so we can exit
                    }
                        
                    // For a table, its last paragraph marks the collected position. Other node
                    // kinds keep the previous marker.
                    m_lastImportedNotesParagraph = (node as DocumentNodes.Paragraph) ?? ((node as DocumentNodes.Table)?.Paragraphs?.Last() ?? m_lastImportedNotesParagraph);

                    if (topicInfo.NotesInfo == null)
                        topicInfo.NotesInfo = new List<BaseDocumentNode>();

                    topicInfo.NotesInfo.Add(node);
                }
            }
        }

        /// <summary>
        /// Stores one task attribute on the owner topic's TaskInfo, creating it on first use.
        /// Dependency ids are resolved against the id map at this point, so only ends already
        /// imported can match. Dependencies that cannot be resolved are dropped.
        /// </summary>
        private void CollectTaskInfo(ImportTopicInfo topicInfo, ImportType importType, IEnumerable<DocumentNodes.Paragraph> paragraphs, int paragraphIndex, int scopeLevel)
        {
            var taskInfo = FindTopicInfoParent(topicInfo, paragraphs, paragraphIndex, scopeLevel);
            if (taskInfo.TaskInfo == null)
                taskInfo.TaskInfo = new TopicData.TaskInfo();

            var curParagraph = paragraphs.ElementAt(paragraphIndex);

            switch (importType)
            {
                case ImportType.Dependency:
                    var dependency = ImportUtils.ReadDependency(curParagraph);
                    if (dependency != null)
                    {
                        string objectId;
                        // When both ends are given, both are mapped to new ids. If either is
                        // unknown, break leaves the switch and the dependency is not added.
                        if (!string.IsNullOrEmpty(dependency.Object1Id) && !string.IsNullOrEmpty(dependency.Object2Id))
                        {
                            if (m_oldId2NewId.TryGetValue(dependency.Object1Id, out objectId))
                                dependency.Object1Id = objectId;
                            else
                                break;
                            if (m_oldId2NewId.TryGetValue(dependency.Object2Id, out objectId))
                                dependency.Object2Id = objectId;
                            else
                                break;

                            taskInfo.TaskInfo.Dependencies.Add(dependency);
                        }
                        else
                        {
                            // When one end is empty, the owning topic fills it. For example, an
                            // empty Object1Id with Object2Id mapping to Y gives Object1Id = owner
                            // id and Object2Id = Y.
                            bool isObj1Empty = string.IsNullOrEmpty(dependency.Object1Id);

                            if (m_oldId2NewId.TryGetValue(isObj1Empty? dependency.Object2Id : dependency.Object1Id, out objectId))
                            {
                                string topicId = (taskInfo.ImportedTopic as ITopicReader).Id;
                                if (isObj1Empty)
                                {
                                    dependency.Object1Id = topicId;
                                    dependency.Object2Id = objectId;
                                }
                                else
                                {
                                    dependency.Object1Id = objectId;
                                    dependency.Object2Id = topicId;
                                }
                                taskInfo.TaskInfo.Dependencies.Add(dependency);
                            }
                        }
                    }
                    break;
                case ImportType.StartDate:
                    taskInfo.TaskInfo.StartDate = ImportUtils.ReadDate(curParagraph);
                    break;
                case ImportType.EndDate:
                    taskInfo.TaskInfo.DueDate = ImportUtils.ReadDate(curParagraph);
                    break;
                case ImportType.Priority:
                    taskInfo.TaskInfo.Priority = ImportUtils.ReadPriority(curParagraph);
                    break;
                case ImportType.Progress:
                    taskInfo.TaskInfo.Progress = ImportUtils.ReadProgress(curParagraph);
                    break;
                case ImportType.Duration:
                    taskInfo.TaskInfo.Duration = ImportUtils.ReadDuration(curParagraph);
                    break;
                case ImportType.Effort:
                    // Effort is read with the same reader as Duration.
                    taskInfo.TaskInfo.Effort = ImportUtils.ReadDuration(curParagraph);
                    break;
                case ImportType.Resource:
                    taskInfo.TaskInfo.Resources = ImportUtils.ReadResources(curParagraph);
                    break;
                case ImportType.Milestone:
                    taskInfo.TaskInfo.Milestone = true;
                    break;
                case ImportType.GeneralCost:
                    taskInfo.TaskInfo.GeneralCost = ImportUtils.ReadCost(curParagraph);
                    break;
                // ResourceCost and TotalCost reach this method from ProcessParagraph but are not
                // stored.
                case ImportType.Comment:
                case ImportType.CommentContent:
                case ImportType.CommentHeader:
                case ImportType.Attachments:
                case ImportType.Tag:
                case ImportType.ResourceCost:
                case ImportType.TotalCost:
                default:
                    break;
            }
        }

        /// <summary>
        /// Adds a relationship immediately, resolving ids as CollectTaskInfo does for dependencies:
        /// either both ends must be known, or an empty end is filled with the current topic. Only a
        /// relationship that was actually added is registered for pending callouts.
        /// </summary>
        private void ImportRelationship(ImportTopicInfo topicInfo, DocumentNodes.Paragraph paragraph)
        {
            var rel = ImportUtils.ReadRelationship(paragraph);

            if (rel != null)
            {
                RelationshipInfo addedRelationshipInfo = null;
                if (!string.IsNullOrEmpty(rel.Object1Id) && !string.IsNullOrEmpty(rel.Object2Id))
                {
                    string id1, id2;
                    if (m_oldId2NewId.TryGetValue(rel.Object1Id, out id1) && m_oldId2NewId.TryGetValue(rel.Object2Id, out id2))
                    {
                        rel.Object1Id = id1;
                        rel.Object2Id = id2;
                        addedRelationshipInfo = m_mapWriter.AddRelationship(rel);
                    }
                }
                else
                {
                    bool isObj1Empty = string.IsNullOrEmpty(rel.Object1Id);
                    string relTopicId;
                    if (m_oldId2NewId.TryGetValue(isObj1Empty ? rel.Object2Id : rel.Object1Id, out relTopicId))
                    {
                        string id = (topicInfo.ImportedTopic as ITopicReader).Id;

                        rel.Object1Id = isObj1Empty ? id : relTopicId;
                        rel.Object2Id = isObj1Empty ? relTopicId : id;

                        addedRelationshipInfo = m_mapWriter.AddRelationship(rel);
                    }
                }

                if (addedRelationshipInfo != null)
                    MoveCalloutsWithWrongParent(topicInfo, rel, addedRelationshipInfo);
            }
        }

        /// <summary>
        /// Registers a newly added relationship or dependency and moves onto it the callouts that
        /// were created earlier on a topic because the relationship did not exist yet. Nothing
        /// happens unless both the stored and the added info carry ids.
        /// </summary>
        private void MoveCalloutsWithWrongParent(ImportTopicInfo topicInfo, RelationshipInfo storedRelInfo, RelationshipInfo addedRelInfo)
        {
            if (!string.IsNullOrEmpty(storedRelInfo.Id) && !string.IsNullOrEmpty(addedRelInfo?.Id))
            {
                // Mapping the old id lets ImportCalloutTopic find the map relationship. Adding the
                // stored info to Relationships lets FindParent match callouts whose export parent
                // is this relationship.
                m_oldId2NewId[storedRelInfo.Id] = addedRelInfo.Id;

                if (topicInfo.Relationships == null)
                    topicInfo.Relationships = new List<RelationshipInfo>();

                topicInfo.Relationships.Add(storedRelInfo);

                // Pending entries are (old relationship id, new callout id) pairs. Callouts that
                // can no longer be found are left out.
                using (var topics = new DisposableCollection<ITopicReader>(
                    m_calloutsWithWrongParent.Where(item => item.Key == storedRelInfo.Id).Select(
                        item => m_mapReader.FindTopic(item.Value)).Where(item => item != null)))
                {
                    if (topics.Any())
                    {
                        using (var rel = m_mapReader.FindMapObject(addedRelInfo.Id) as IRelationship)
                        {
                            // For a named relationship, the first existing callout whose text
                            // matches a pending callout and which has no export info is deleted,
                            // and the scan stops there. The pending callouts are then attached.
                            if (!string.IsNullOrEmpty(addedRelInfo.Name))
                            {
                                foreach (var callout in rel.AllCalloutTopics)
                                {
                                    if (topics.Any(item => item.Text == callout.Text) && !DataUtils.HasExportInfo(callout, new ExportSettings(), false))
                                    {
                                        ((IMapObject)callout).Delete();
                                        callout.Dispose();
                                        break;
                                    }

                                    callout.Dispose();
                                }
                            }
                            topics.ForEach(callout => rel.AddCallout(callout));
                        }
                    }
                }

                // Entries for this relationship are removed whether or not any callout was moved.
                m_calloutsWithWrongParent.RemoveAll(item => item.Key == storedRelInfo.Id);
            }
        }

        /// <summary>
        /// Turns each hyperlink field in the paragraph into a hyperlink on the owning topic. Links
        /// with an address become external links. Links with only a target become topic-to-topic
        /// links, queued when the target topic has not been imported yet.
        /// </summary>
        private void ImportHyperlink(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs,
            int paragraphIndex, int scopeLevel)
        {
            var parentTopicInfo = FindTopicInfoParent(lastTopicInfo, paragraphs, paragraphIndex, scopeLevel);

            paragraphs.ElementAt(paragraphIndex).GetFields(FieldType.Hyperlink).Cast<FieldHyperlink>().ForEach(
                link =>
                {
                    var hypelink = new TopicData.Hyperlink
                    {
                        Name = link.DisplayResult,
                        Address = link.Address,
                        TargetTopicId = link.SubAddress
                    };

                    if (!string.IsNullOrEmpty(hypelink.Address) && !string.IsNullOrEmpty(hypelink.TargetTopicId))
                    {
                        bool converted = false;
                        // A target containing '{' is converted when the address is an existing
                        // local file and the text from the brace on parses as a Guid. The address
                        // then becomes the file path and the target becomes the Guid's bytes in
                        // base64.
                        int pos = hypelink.TargetTopicId?.IndexOf('{') ?? -1;
                        string filePath;
                        if (pos >= 0 && TryGetExistedLocalPath(hypelink.Address, out filePath)
                            && Guid.TryParse(hypelink.TargetTopicId.Substring(pos), out Guid topicGuid))
                        {
                            hypelink.Address = filePath;
                            hypelink.TargetTopicId = Convert.ToBase64String(topicGuid.ToByteArray());
                            converted = true;
                        }

                        // An unconverted target that is not a non-empty base64 Guid is kept as a
                        // fragment. For example, address a.htm with target sec1 becomes a.htm#sec1
                        // with an empty target.
                        if (!converted && GuidUtilities.IsEmpty(
                            GuidUtilities.GuidFromBase64(hypelink.TargetTopicId)))
                        {
                            hypelink.Address += "#" + hypelink.TargetTopicId;
                            hypelink.TargetTopicId = string.Empty;
                        }
                    }

                    if (!string.IsNullOrEmpty(hypelink.Address))
                    {
                        parentTopicInfo.ImportedTopic.AddHyperlink(hypelink);
                    }
                    else if (!string.IsNullOrEmpty(hypelink.TargetTopicId))
                    {
                        if (!ImportTopic2TopicHyperlink(parentTopicInfo.ImportedTopic, hypelink))
                        {
                            AddTopic2TopicHyperlink2WaitingList(parentTopicInfo.ImportedTopic, hypelink);
                        }
                    }
                });
        }

        private bool TryGetExistedLocalPath(string url, out string path)
        {
            bool res = false;
            path = string.Empty;
            try
            {
                const string mjMapProcotol = "mj-map:";
                if (url.StartsWith(mjMapProcotol, StringComparison.OrdinalIgnoreCase))
                {
                    url = url.Substring(mjMapProcotol.Length).Trim('/').Replace('/', Path.DirectorySeparatorChar);
                    url = Uri.UnescapeDataString(url);
                }
                if (File.Exists(url))
                {
                    path = url;
                    res = true;
                }
            }
            catch { }

            return res;
        }

        /// <summary>
        /// The target id is replaced in place with the new id before AddHyperlink. False means the
        /// target is not mapped yet or the add failed, and the caller then queues the link.
        /// </summary>
        private bool ImportTopic2TopicHyperlink(ITopicWriter topic, TopicData.Hyperlink hyperlink)
        {
            bool res = false;
            string targetTopicId;
            if (m_oldId2NewId.TryGetValue(hyperlink.TargetTopicId, out targetTopicId))
            {
                hyperlink.TargetTopicId = targetTopicId;
                res = topic.AddHyperlink(hyperlink);
            }
            return res;
        }

        /// <summary>
        /// Reads a property block. The name comes from the preceding paragraph if it is styled
        /// PropertyName. The values come from consecutive Property paragraphs starting at
        /// startParagraphIndex, each trimmed of ';' and spaces at both ends. For example, 'a;' and
        /// 'b' give value a and b joined by a newline with format UrlList and a result of 2. A
        /// single value gives Plain.
        /// </summary>
        private int ImportProperty(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs,
            int startParagraphIndex, int scopeLevel)
        {
            int res = 0;

            DocumentNodes.Paragraph friendlyNameParagraph = startParagraphIndex > 0 ? paragraphs.ElementAt(startParagraphIndex - 1) : null;
            string propertyName = friendlyNameParagraph != null &&
                                  ImportUtils.GetMmCustomStyle(friendlyNameParagraph) == CustomStyle.PropertyName
                ? ImportUtils.GetText(friendlyNameParagraph)
                : string.Empty;

            var propertyValues = paragraphs.Skip(startParagraphIndex).
                TakeWhile(paragraph => ImportUtils.GetMmCustomStyle(paragraph) == CustomStyle.Property).
                Select(paragraph => paragraph.GetText(false).Trim("; ".ToCharArray())).ToArray();

            res = propertyValues.Count();

            Property property = new Property
            {
                Name = propertyName,
                Value = string.Join(Environment.NewLine, propertyValues),
                Format = res < 2 ? PropertyFormat.Plain : PropertyFormat.UrlList
            };

            FindTopicInfoParent(lastTopicInfo, paragraphs, startParagraphIndex, scopeLevel).ImportedTopic.AddProperty(property);

            return res;
        }

        /// <summary>
        /// Reads consecutive Tag paragraphs, splits each on ', ' and adds every part as a tag, so
        /// 'red, green;' gives red and green. A preceding group name is looked up in the map's tag
        /// groups, cached by name on first use, or created. Without a group name the tags get an
        /// empty group id. Returns the number of tag paragraphs.
        /// </summary>
        private int ImportTag(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs,
            int startParagraphIndex, int scopeLevel)
        {
            int res = 0;

            string groupName = FindGroupName(paragraphs, startParagraphIndex);
            string groupId = string.Empty;

            if (!string.IsNullOrEmpty(groupName))
            {
                if (m_tagsGroups == null)
                {
                    m_tagsGroups = new Dictionary<string, string>();
                    m_mapReader.TagsGroups.ForEach(group => m_tagsGroups.Add(group.Name, group.Id));
                }

                if (!m_tagsGroups.TryGetValue(groupName, out groupId))
                {
                    var group = m_mapWriter.AddTagGroup(groupName);
                    if (group != null)
                    {
                        groupId = group.Id;
                        m_tagsGroups.Add(group.Name, group.Id);
                    }
                }
            }

            var tagNames = paragraphs.Skip(startParagraphIndex).
                TakeWhile(paragraph => ImportUtils.GetMmCustomStyle(paragraph) == CustomStyle.Tag).
                Select(paragraph => paragraph.GetText(false).Trim("; ".ToCharArray())).ToArray();

            res = tagNames.Count();

            var tags = new List<TopicData.Tag>();
            tagNames.ForEach(line => line.Split(new string[] { ", " }, StringSplitOptions.RemoveEmptyEntries).
                ForEach(tagName => tags.Add(new TopicData.Tag { GroupId = groupId, Name = tagName })));

            ImportTopicInfo parentTopicInfo = FindTopicInfoParent(lastTopicInfo, paragraphs, startParagraphIndex, scopeLevel);

            tags.ForEach(tag => parentTopicInfo.ImportedTopic.AddTag(tag));

            return res;
        }

        /// <summary>
        /// Adds comments from a run of comment paragraphs in repeated content-then-header groups.
        /// Each group's content lines become the text of a comment parsed from the first header
        /// after them. Content with no following header becomes one comment per line, dated now.
        /// For example, C1, C2, H1, C3 gives a comment from H1 with C1 and C2, then a comment C3.
        /// Extra consecutive headers are ignored. Returns the run length.
        /// </summary>
        private int ImportComment(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs,
            int startParagraphIndex, int scopeLevel)
        {
            int res = 0;

            var comentParagraphs = paragraphs.Skip(startParagraphIndex).
                TakeWhile(par => (ImportUtils.GetMmCustomStyle(par).Equals(CustomStyle.CommentHeader) ||
                                  ImportUtils.GetMmCustomStyle(par).Equals(CustomStyle.CommentContent))).ToArray();
            
            res = comentParagraphs.Count();

            int curParIndex = 0;
            // Every paragraph in the run is either a header or content, so each pass consumes at
            // least one paragraph and the loop ends.
            while (curParIndex < res)
            {
                var comentContentParagraphs = comentParagraphs.Skip(curParIndex).TakeWhile(
                    par => ImportUtils.GetMmCustomStyle(par).Equals(CustomStyle.CommentContent)).
                    Select(par => par.GetText(false).Trim("; ".ToCharArray())).ToArray();
                curParIndex += comentContentParagraphs.Count();

                var comentHeaderParagraphs = comentParagraphs.Skip(curParIndex).TakeWhile(
                    par => ImportUtils.GetMmCustomStyle(par).Equals(CustomStyle.CommentHeader)).ToArray();
                curParIndex += comentHeaderParagraphs.Count();

                var commentHeaderParagraph = comentHeaderParagraphs.FirstOrDefault();

                // The owner is resolved from the block start on every pass, so all comments in the
                // run go to the same topic.
                ImportTopicInfo parentTopicInfo = FindTopicInfoParent(lastTopicInfo, paragraphs, startParagraphIndex, scopeLevel);

                if (commentHeaderParagraph != null)
                {
                    Comment comment = ImportUtils.ParseCommentHeader(commentHeaderParagraph);
                    comment.Text = string.Join(Environment.NewLine, comentContentParagraphs);

                    parentTopicInfo.ImportedTopic.AddComment(comment);
                }
                else // if there is no comment header, each line of comment is saved as separate comment without author
                {
                    comentContentParagraphs.ForEach(line =>
                    {
                        Comment comment = new Comment { Date = DateTime.Now, Text = line };

                        parentTopicInfo.ImportedTopic.AddComment(comment);
                    });
                }
            }

            return res;
        }

        /// <summary>
        /// Uses the first shape in the paragraph that holds an image. Nothing happens when there is
        /// none or the topic does not support images.
        /// </summary>
        private void ImportTopicImage(ImportTopicInfo topicInfo, DocumentNodes.Paragraph paragraph)
        {
            var picture = paragraph.GetChildNodes(NodeType.Shape, false).Cast<DocumentNodes.Shape>().
                Where(sh => sh.HasImage).FirstOrDefault();

            if (picture != null)
            {
                using (var imageStream = picture.GetStream())
                {
                    (topicInfo.ImportedTopic as ITopicImage)?.CreateImage(imageStream);
                }
            }
        }

        /// <summary>
        /// Icons are marked by hidden text runs that hold icon signatures, and each is added by
        /// signature after passing through the old-to-new signature cache. If the map rejects a
        /// signature, the nearest preceding image is added as a custom icon marker in the group, or
        /// else as a plain image icon. Without hidden runs, images are imported only when
        /// importImagesWithoutHiddenInfo is set.
        /// </summary>
        private void ImportTopicIcons(ImportTopicInfo lastTopicInfo,
            DocumentNodes.Paragraph paragraph, bool importImagesWithoutHiddenInfo = false, string groupName = null, int scopeLevel = -1)
        {
            var iconReferences = paragraph.TextNodes.Where(node => node.Font.Hidden && !string.IsNullOrEmpty(node.Text)).ToArray();
            // A scope level of -1, the default, attaches icons to lastTopicInfo itself. The topic
            // importers rely on this.
            ImportTopicInfo parentTopicInfo = scopeLevel > -1 ? FindTopicInfoParent(lastTopicInfo, paragraph, scopeLevel) : lastTopicInfo;

            if (iconReferences.Any())
            {
                iconReferences.ForEach(textNode =>
                    {
                        string oldIconSignature = textNode.Text;
                        // Hidden '; ' runs separate signatures and are skipped.
                        if (oldIconSignature != "; ")
                        {
                            string newIconSignature = m_old2NewIconSignature.GetValueOrDefault(oldIconSignature, oldIconSignature);
                            var icon = parentTopicInfo.ImportedTopic.AddIcon(newIconSignature);
                            if (icon == null)
                            {
                                DocumentNodes.Shape picture = null;
                                string iconText = string.Empty;
                                // Walks backward to the closest image shape. The label is the
                                // nearest non-empty visible text run before the marker.
                                for (BaseDocumentNode node = textNode.PreviousSibling; node != null; node = node.PreviousSibling)
                                {
                                    if ((node as DocumentNodes.Shape)?.HasImage == true)
                                    {
                                        picture = node as DocumentNodes.Shape;
                                        break;
                                    }

                                    if (string.IsNullOrEmpty(iconText) && node is DocumentNodes.TextNode && !(node as DocumentNodes.TextNode).Font.Hidden)
                                    {
                                        iconText = (node as DocumentNodes.TextNode).Text + iconText;
                                    }
                                }
                                iconText = iconText.GetSingleLineText().Trim();
                                if (picture != null)
                                {
                                    using (Stream imageStream = picture.GetStream())
                                    {
                                        IconMarker iconMarker = GetIconGroup(groupName)?.AddIconMarker(imageStream, iconText);
                                        if (iconMarker != null)
                                        {
                                            icon = parentTopicInfo.ImportedTopic.AddIcon(iconMarker.Signature);
                                            if (icon == null)
                                            {
                                                icon = parentTopicInfo.ImportedTopic.AddIcon(imageStream);
                                            }
                                        }
                                        else
                                        {
                                            icon = parentTopicInfo.ImportedTopic.AddIcon(imageStream);
                                        }
                                        // Caching the resulting signature lets later markers with
                                        // the same old signature be added directly.
                                        if (icon != null)
                                            m_old2NewIconSignature[oldIconSignature] = icon.Signature;
                                    }
                                }
                            }
                        }
                    });
            }
            else if (importImagesWithoutHiddenInfo)
            {
                paragraph.GetChildNodes(NodeType.Shape, false).Cast<DocumentNodes.Shape>().Where(sh => sh.HasImage).
                    ForEach(shape =>
                        {
                            string title = string.Empty;
                            // The title joins the text runs directly after the image and stops at
                            // the first sibling that is not a text node.
                            for (DocumentNodes.TextNode node = shape.NextSibling as DocumentNodes.TextNode;
                                node != null;
                                node = node.NextSibling as DocumentNodes.TextNode)
                            {
                                title += node.Text;
                            }
                            title = title.GetSingleLineText().Trim();

                            using (var imageStream = shape.GetStream())
                            {
                                var iconMarker = GetIconGroup(groupName)?.AddIconMarker(imageStream, title);
                                if (iconMarker != null)
                                {
                                    if (parentTopicInfo.ImportedTopic.AddIcon(iconMarker.Signature) == null)
                                        parentTopicInfo.ImportedTopic.AddIcon(imageStream);
                                }
                                else
                                    parentTopicInfo.ImportedTopic.AddIcon(imageStream);
                            }
                        });
            }
        }

        /// <summary>
        /// Creates no topic. It renames previous's map topic when the paragraph has text, fills the
        /// item's levels from the paragraph and maps the paragraph's original id.
        /// </summary>
        private void ImportCentralTopic(ImportTopicInfo previous, DocumentNodes.Paragraph paragraph, int scopeLevel)
        {
            string topicText = ImportUtils.GetText(paragraph, false);
            if (!string.IsNullOrEmpty(topicText))
                previous.ImportedTopic.Text = topicText;

            ++m_processedTopicsCount;
            previous.FillInfo(paragraph, scopeLevel);

            // Export info supplies the id only when exactly one central-topic entry matches.
            // Otherwise the first bookmark that decodes to a non-empty base64 Guid is used. With
            // neither, no id is mapped and references to this topic resolve to nothing.
            var topicInfoFromExport = ImportUtils.ReadExportInfo(paragraph).Where(
                info => info.MapObjectType == MapObjectType.Topic && info.SubType == TopicType.Central.ToString() &&
                !string.IsNullOrEmpty(info.Id) && ("TopicStart".Equals(info.Description) || string.IsNullOrEmpty(info.Description)));
            string topicId = topicInfoFromExport.Count() == 1 ? topicInfoFromExport.First().Id : paragraph.Bookmarks.FirstOrDefault(val => !GuidUtilities.IsEmpty(GuidUtilities.GuidFromBase64(val)));

            if (!string.IsNullOrEmpty(topicId))
            {
                previous.OriginalId = topicId;

                AddBookmark(topicId, previous.ImportedTopic);
            }

            // The icon scan is skipped for paragraphs styled TopicImage.
            if (ImportUtils.GetMmCustomStyle(paragraph) != CustomStyle.TopicImage)
                ImportTopicIcons(previous, paragraph);
        }

        /// <summary>
        /// Creates a subtopic under a parent chosen by levels for Topic or by indent within a
        /// callout for CalloutSubtopic. The subtopic is counted for the commit check, added to the
        /// tree and has its id mapped as in ImportCentralTopic, without the central-type filter.
        /// </summary>
        private ImportTopicInfo ImportTopic(ImportTopicInfo previous, ImportType importType,
            DocumentNodes.Paragraph paragraph, int scopeLevel, int paragraphLevel)
        {
            var parentTopicInfo = importType == ImportType.Topic ? FindSubTopicParent(previous, paragraph, scopeLevel, paragraphLevel) : FindCalloutSubTopicParent(previous, paragraph, scopeLevel);

            string topicText = ImportUtils.GetText(paragraph, false);
            var topic = parentTopicInfo.ImportedTopic.CreateSubTopic(topicText);
            ++m_processedTopicsCount;
            var topicInfo = parentTopicInfo.AddChildren(topic, paragraph, scopeLevel, paragraphLevel);

            var topicInfoFromExport = ImportUtils.ReadExportInfo(paragraph).Where(
                info => info.MapObjectType == MapObjectType.Topic && !string.IsNullOrEmpty(info.Id) &&
                ("TopicStart".Equals(info.Description) || string.IsNullOrEmpty(info.Description)));
            string topicId = topicInfoFromExport.Count() == 1 ? topicInfoFromExport.First().Id : paragraph.Bookmarks.FirstOrDefault(val => !GuidUtilities.IsEmpty(GuidUtilities.GuidFromBase64(val)));

            if (!string.IsNullOrEmpty(topicId))
            {
                topicInfo.OriginalId = topicId;

                AddBookmark(topicId, topic);
            }

            if (ImportUtils.GetMmCustomStyle(paragraph) != CustomStyle.TopicImage)
                ImportTopicIcons(topicInfo, paragraph);
            return topicInfo;
        }

        /// <summary>
        /// Creates or reuses a callout. When the export parent is a relationship recorded on the
        /// parent item, the callout goes onto that map relationship, reusing a callout with the
        /// same text and no export info. Otherwise it is created on a non-central parent and, if
        /// its export parent names another object, queued for MoveCalloutsWithWrongParent. Returns
        /// null when no callout was made, for example under the central topic.
        /// </summary>
        private ImportTopicInfo ImportCalloutTopic(ImportTopicInfo previous, DocumentNodes.Paragraph paragraph, int scopeLevel, int paragraphLevel)
        {
            ImportTopicInfo res = null;

            string topicText = ImportUtils.GetText(paragraph, false);
            var exportInfo = ImportUtils.ReadExportInfo(paragraph).FirstOrDefault(
                info => info.MapObjectType == MapObjectType.Topic && info.SubType == TopicType.Callout.ToString());
            var parentTopicInfo = FindCalloutParent(previous, exportInfo, paragraph, scopeLevel);
            if (parentTopicInfo != null)
            {
                RelationshipInfo relationshipInfo = null;
                string relationshipId = null;
                if (!string.IsNullOrEmpty(exportInfo?.Parent) && (parentTopicInfo.OriginalId != exportInfo.Parent) && parentTopicInfo.HasRelationships)
                {
                    relationshipInfo = parentTopicInfo.Relationships.FirstOrDefault(item => item.Id == exportInfo.Parent);
                    if (relationshipInfo != null)
                        m_oldId2NewId.TryGetValue(relationshipInfo.Id, out relationshipId);
                }

                // The looked-up map object is disposed after use. When no id was resolved, null is
                // used and nothing is disposed.
                using (var relationship = !string.IsNullOrEmpty(relationshipId) ? m_mapReader.FindMapObject(relationshipId) : null)
                {
                    ITopicWriter callout = null;
                    if (relationship != null && relationship.IsValid && relationship is IRelationship)
                    {
                        var rel = relationship as IRelationship;
                        foreach (var calloutTopic in rel.AllCalloutTopics)
                        {
                            if (calloutTopic.Text == topicText && !DataUtils.HasExportInfo(calloutTopic, new ExportSettings(), false))
                            {
                                callout = calloutTopic as ITopicWriter;
                            }
                            else
                                calloutTopic.Dispose();
                        }
                        if (callout == null)
                            callout = rel.CreateCallout(topicText);
                    }
                    else
                    {
                        if (((parentTopicInfo.ImportedTopic as ITopicReader)?.Type ?? TopicType.Central) != TopicType.Central)
                        {
                            callout = parentTopicInfo.ImportedTopic.CreateCallout(topicText);
                            if (!string.IsNullOrEmpty(exportInfo?.Parent) && (parentTopicInfo.OriginalId != exportInfo.Parent))
                            {
                                m_calloutsWithWrongParent.Add(
                                    new KeyValuePair<string, string>(exportInfo.Parent, (callout as IMapObject).Id));
                            }
                        }
                    }
                    if (callout != null)
                    {
                        ++m_processedTopicsCount;
                        res = parentTopicInfo.AddChildren(callout, paragraph, scopeLevel, paragraphLevel);

                        // When callout export info exists, its id is used even if empty, and an
                        // empty id maps no bookmark. A bookmark is tried only when there is no
                        // export info.
                        string topicId = exportInfo != null ? exportInfo.Id : paragraph.Bookmarks.FirstOrDefault(val => !GuidUtilities.IsEmpty(GuidUtilities.GuidFromBase64(val)));

                        if (!string.IsNullOrEmpty(topicId))
                        {
                            res.OriginalId = topicId;

                            AddBookmark(topicId, callout);
                        }
                    }
                }
            }
            ImportTopicIcons(res, paragraph);
            return res;
        }

        /// <summary>
        /// Floating topics are created on the map itself but recorded in the tree under the root
        /// item, so later paragraphs can use them as parents.
        /// </summary>
        private ImportTopicInfo ImportFloatingTopic(ImportTopicInfo previous, DocumentNodes.Paragraph paragraph, int scopeLevel, int paragraphLevel)
        {
            var parentTopicInfo = m_importTree.RootItem;

            string topicText = ImportUtils.GetText(paragraph, false);
            var topic = m_mapWriter.CreateFloatingTopic(topicText);
            ++m_processedTopicsCount;
            var topicInfo = parentTopicInfo.AddChildren(topic, paragraph, scopeLevel, paragraphLevel);

            var topicInfoFromExport = ImportUtils.ReadExportInfo(paragraph).Where(
                info => info.MapObjectType == MapObjectType.Topic && !string.IsNullOrEmpty(info.Id) &&
                ("TopicStart".Equals(info.Description) || string.IsNullOrEmpty(info.Description)));
            string topicId = topicInfoFromExport.Count() == 1 ? topicInfoFromExport.First().Id : paragraph.Bookmarks.FirstOrDefault(val => !GuidUtilities.IsEmpty(GuidUtilities.GuidFromBase64(val)));

            if (!string.IsNullOrEmpty(topicId))
            {
                topicInfo.OriginalId = topicId;

                AddBookmark(topicId, topic);
            }

            ImportTopicIcons(topicInfo, paragraph);
            return topicInfo;
        }

        /// <summary>
        /// Releases the icon groups, the map reader and every imported topic handle in the tree.
        /// The writer is the same object as the reader, so it is only cleared. The tree field is
        /// cleared before the topics are disposed.
        /// </summary>
        private void CleanResources()
        {
            m_iconsGroups?.ForEach(kvp => kvp.Value.Dispose());
            m_iconsGroups?.Clear();

            if (m_mapReader != null)
            {
                m_mapReader.Dispose();
                m_mapReader = null;
                m_mapWriter = null;
            }

            if (m_importTree != null)
            {
                HashSet<ImportTopicInfo> topicHierarchy = m_importTree.RootItem?.ToHashSet();
                m_importTree = null;
                topicHierarchy?.ForEach(topicInfo => topicInfo.ImportedTopic.Dispose());
            }
        }

        /// <summary>
        /// A later mapping for the same old id replaces the earlier one.
        /// </summary>
        private void AddBookmark(string oldId, ITopicWriter newTopic)
        {
            m_oldId2NewId[oldId] = (newTopic as ITopicReader).Id;
        }

        /// <summary>
        /// Queues a link per topic until ImportAllCollectedInfo retries it after the last
        /// paragraph.
        /// </summary>
        private void AddTopic2TopicHyperlink2WaitingList(ITopicWriter topic, TopicData.Hyperlink hyperlink)
        {
            List<TopicData.Hyperlink> hyperlinks = null;
            if (!m_topic2topicHyperlinks.TryGetValue(topic, out hyperlinks))
            {
                hyperlinks = new List<TopicData.Hyperlink>();
                m_topic2topicHyperlinks.Add(topic, hyperlinks);
            }
            hyperlinks.Add(hyperlink);
        }

        /// <summary>
        /// Maps ids found in the document (topic bookmarks, export ids, relationship ids) to the
        /// ids of objects created in the new map. It is filled as objects are added, so a lookup
        /// succeeds only for objects created earlier.
        /// </summary>
        private Dictionary<string, string> m_oldId2NewId = new Dictionary<string, string>();
        private Dictionary<ITopicWriter, List<TopicData.Hyperlink>> m_topic2topicHyperlinks = new Dictionary<ITopicWriter, List<TopicData.Hyperlink>>();

        private IMapWriter m_mapWriter;
        private IMapReader m_mapReader;
        private IDocReader m_docReader;

        private ImportInfoTree m_importTree;

        private IAsyncTransaction m_transaction;

        private CancellationToken m_cancelationToken;
        /// <summary>
        /// Tag group name to id, loaded from the map on the first ImportTag call that has a group
        /// name.
        /// </summary>
        private Dictionary<string, string> m_tagsGroups;

        /// <summary>
        /// Icon group writers keyed by name, with the empty string for the default group.
        /// CleanResources disposes them.
        /// </summary>
        private Dictionary<string, IGroupWriter> m_iconsGroups;
        /// <summary>
        /// Icon signatures read from the document, mapped to the signatures actually added to the
        /// map.
        /// </summary>
        private Dictionary<string, string> m_old2NewIconSignature = new Dictionary<string, string>();

        /// <summary>
        /// Pairs of (old relationship id, new callout id) for callouts created on a topic while
        /// their parent relationship was not yet in the map.
        /// </summary>
        private List<KeyValuePair<string, string>> m_calloutsWithWrongParent = new List<KeyValuePair<string, string>>();

        private string m_sourcePath;

        private int m_progressStepCount;
        private int m_progressStep;
        private int m_processedTopicsCount; // needed to check rollback delta

        /// <summary>
        /// The last paragraph taken by CollectNotes, used to skip notes paragraphs that have
        /// already been collected.
        /// </summary>
        private Paragraph m_lastImportedNotesParagraph;
        private int m_rollbackDeltaTopicsLimit = c_rollbackDeltaTopicsNoLimit;

        /// <summary>
        /// The short-circuit &amp;&amp; creates the map only if the document opened.
        /// </summary>
        private bool InitImport(string srcDocument)
        {
            m_lastImportedNotesParagraph = null;
            return InitDocument(srcDocument) && InitMap();
        }

        /// <summary>
        /// Creates a new map and keeps it as both reader and writer; flowchart maps are rejected.
        /// On any failure the message goes to Utils.HandleError and the map is released.
        /// </summary>
        private bool InitMap()
        {
            bool res = true;
            string errMessage = string.Empty;
            try
            {
                m_mapReader = AddIn.Application.CreateNewMap();
                bool created = m_mapReader != null;
                bool flowchart = created && m_mapReader.Flowchart; // flowcharts is not supported
                if (created && !flowchart)
                    m_mapWriter = m_mapReader as IMapWriter;
                else
                {
                    res = false;
                    errMessage = flowchart ? Resources.Import_CantUseFlowchart : Resources.Import_CantCreateNewDocument;
                }
            }
            catch (Exception e)
            {
                res = false;
                errMessage = e.Message;
                Logger?.LogException(e);
            }
            finally
            {
                if (!res)
                {
                    if (!string.IsNullOrEmpty(errMessage))
                        Utils.HandleError(errMessage, Resources.ImportDisplayName);
                    CleanResources();
                }
            }
            return res;
        }

        private bool InitDocument(string srcDocument)
        {
            bool res = true;
            try
            {
                m_docReader = new DocumentReader(srcDocument) { Logger = Logger };
            }
            catch (Exception e)
            {
                res = false;
                Logger?.LogException(e);
                Utils.HandleError(string.Format(Resources.Import_CantReadWordDocument, srcDocument),
                    Resources.ImportDisplayName);
            }
            return res;
        }

        /// <summary>
        /// Intermediate commits every 500 topics apply to x86 and unknown architectures. x64, other
        /// values and a null architecture keep the no-limit value.
        /// </summary>
        private void EstimateTransactionLimit()
        {
            m_rollbackDeltaTopicsLimit = c_rollbackDeltaTopicsNoLimit;
            var arch = AddIn?.Application?.Architecture;
            if (arch != null)
            {
                switch (arch)
                {
                    case ApplicationArchitecture.x64:
                        m_rollbackDeltaTopicsLimit = c_rollbackDeltaTopicsLimitForx64;
                        break;
                    case ApplicationArchitecture.Unknown:
                    case ApplicationArchitecture.x86:
                        m_rollbackDeltaTopicsLimit = c_rollbackDeltaTopicsLimitForx86;
                        break;
                    default:
                        m_rollbackDeltaTopicsLimit = c_rollbackDeltaTopicsNoLimit;
                        break;
                }
            }
        }

        private void InitProgress(int paragraphsCount)
        {
            m_progressStepCount = paragraphsCount;
            m_progressStep = 0;
            ProgressStart?.Invoke(m_progressStepCount);
        }

        /// <summary>
        /// The reported step is capped at the total. Before InitProgress the total is 0, so every
        /// step reports 0.
        /// </summary>
        private void NextProgressStep(int stepsCount = 1, string message = null)
        {
            m_progressStep += stepsCount;
            Progress?.Invoke(Math.Min(m_progressStep, m_progressStepCount), message ?? string.Empty);
        }

        private void FinishProgress()
        {
            ProgressEnd?.Invoke();
        }

        /// <summary>
        /// Returns the writer for an icon group by name, creating the group in the map when needed,
        /// and caches it. Null or empty names use the default group under the key ''. If the group
        /// cannot be created, null is returned and nothing is cached.
        /// </summary>
        private IGroupWriter GetIconGroup(string groupName)
        {
            IGroupWriter iconsGroup = null;
            if (m_iconsGroups == null)
            {
                m_iconsGroups = new Dictionary<string, IGroupWriter>();
            }
            if (!m_iconsGroups.TryGetValue(groupName ?? string.Empty, out iconsGroup))
            {
                if (string.IsNullOrEmpty(groupName))
                {
                    iconsGroup = m_mapReader.GetIconsGroup(string.Empty) as IGroupWriter;
                    m_iconsGroups.Add(string.Empty, iconsGroup);
                }
                else
                {
                    var group = m_mapReader.IconsGroups.FirstOrDefault(gr => gr.Name == groupName);
                    if (group == null)
                        group = m_mapWriter.AddIconGroup(groupName);
                    if (group != null)
                    {
                        iconsGroup = m_mapReader.GetIconsGroup(group.Id) as IGroupWriter;
                        m_iconsGroups[group.Name] = iconsGroup;
                    }
                }
            }
            return iconsGroup;
        }

        /// <summary>
        /// Looks up the paragraph's export parent id among the ancestors first. Otherwise it climbs
        /// while the item is a callout or inside one, or sits at the same or a deeper level. In the
        /// same scope, a level-2 paragraph after a level-2 topic climbs to the level-1 parent and
        /// becomes a sibling. A level-3 paragraph stays on the last topic and becomes its child.
        /// </summary>
        private static ImportTopicInfo FindSubTopicParent(ImportTopicInfo lastTopicInfo, DocumentNodes.Paragraph paragraph, int scopeLevel, int paragraphLevel)
        {
            var exportInfo = ImportUtils.ReadExportInfo(paragraph).FirstOrDefault(
                info => info.MapObjectType == MapObjectType.Topic && !string.IsNullOrEmpty(info.Parent));

            var res = FindParent(lastTopicInfo, exportInfo?.Parent);
            if (res == null)
            {
                ImportTopicInfo parent = lastTopicInfo;
                while (parent.HasParent && (parent.IsCallout || parent.IsCalloutDescendant || IsTestTopicLevelDeeperOrEqual(parent, scopeLevel, paragraphLevel)))
                {
                    parent = parent.Parent;
                }
                // to avoid infinite loop if the first topic is already callout or callout descendant
                res = parent.IsCallout || parent.IsCalloutDescendant || IsFirstTopicDeeperOrEqual(parent, lastTopicInfo) ? lastTopicInfo : parent;
            }
            return res;
        }

        /// <summary>
        /// Works like FindSubTopicParent for subtopics inside callouts, but compares left indents
        /// and climbs only through callout descendants, so it stops at the callout itself.
        /// </summary>
        private static ImportTopicInfo FindCalloutSubTopicParent(ImportTopicInfo lastTopicInfo, DocumentNodes.Paragraph paragraph, int scopeLevel)
        {
            var exportInfo = ImportUtils.ReadExportInfo(paragraph).FirstOrDefault(
                info => info.MapObjectType == MapObjectType.Topic && !string.IsNullOrEmpty(info.Parent));

            var res = FindParent(lastTopicInfo, exportInfo?.Parent);
            if (res == null)
            {
                var paragraphIndent = paragraph.LeftIndent;
                ImportTopicInfo parent = lastTopicInfo;
                while (parent.HasParent && parent.IsCalloutDescendant && IsTestTopicIndentDeeperOrEqual(parent, scopeLevel, paragraphIndent))
                {
                    parent = parent.Parent;
                }
                // test_topic_indent < paragraph_indent, no parents;
                res = IsFirstTopicIndentDeeperOrEqual(parent, lastTopicInfo) ? lastTopicInfo : parent;
            }
            return res;
        }

        /// <summary>
        /// Climbs by indent but never past a direct child of the central topic. A callout therefore
        /// attaches at most to a main topic, not to the root.
        /// </summary>
        private static ImportTopicInfo FindCalloutParent(ImportTopicInfo lastTopicInfo, ExportInfo exportInfo, DocumentNodes.Paragraph paragraph, int scopeLevel)
        {
            var res = FindParent(lastTopicInfo, exportInfo?.Parent);
            if (res == null)
            {
                var paragraphIndent = paragraph.LeftIndent;
                ImportTopicInfo parent = lastTopicInfo;
                while (parent.HasParent && !IsTopicTypeEqual(parent.ParentTopic, TopicType.Central) && IsTestTopicIndentDeeperOrEqual(parent, scopeLevel, paragraphIndent))
                {
                    parent = parent.Parent;
                }
                // test_topic_indent < paragraph_indent, no parents;
                res = IsFirstTopicIndentDeeperOrEqual(parent, lastTopicInfo) ? lastTopicInfo : parent;
            }
            return res;
        }

        /// <summary>
        /// Finds the owner of an attribute paragraph by scope and indent. It climbs out of deeper
        /// scopes and, within the same scope, out of callouts whose indent is not less than the
        /// paragraph's. The result is used only if it is shallower than lastTopicInfo and
        /// lastTopicInfo is a callout or HasCalloutAncestor(res) holds. Otherwise the attribute
        /// stays on lastTopicInfo.
        /// </summary>
        private static ImportTopicInfo FindTopicInfoParent(ImportTopicInfo lastTopicInfo, DocumentNodes.Paragraph paragraph, int scopeLevel)
        {
            var res = lastTopicInfo;
            while (res.HasParent && (res.ScopeLevel > scopeLevel || IsTestTopicIndentDeeperOrEqual(res, scopeLevel, paragraph.LeftIndent) && (res.IsCallout || res.IsCalloutDescendant) && res.Parent.ScopeLevel == scopeLevel))
            {
                // empty -> same scope and MM indent && callout || callout descendant scope is the same
                res = res.Parent;
            }
            // deeper -> different scope || same scope and MM indent && callout || callout descendant scope differs;
            return IsFirstTopicIndentDeeperOrEqual(res, lastTopicInfo) || !lastTopicInfo.IsCallout && !lastTopicInfo.HasCalloutAncestor(res) ? lastTopicInfo : res;
        }

        /// <summary>
        /// Export markers take precedence, and scope and indent are the fallback.
        /// </summary>
        private static ImportTopicInfo FindTopicInfoParent(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs, int paragraphIndex, int scopeLevel)
        {
            ImportTopicInfo res = FindTopicInfoParentInExportInfo(lastTopicInfo, paragraphs, paragraphIndex);
            if (res == null) // try to find parent using text attributes
            {
                res = FindTopicInfoParent(lastTopicInfo, paragraphs.ElementAt(paragraphIndex), scopeLevel);
            }
            return res;
        }

        /// <summary>
        /// Scans forward from paragraphIndex, opening each TopicStart id. The first TopicInfoEnd
        /// whose id was not opened in the scanned range names the enclosing topic. For example,
        /// start B, end B, end A gives A. Returns null when no such end exists or that id is not
        /// found among the ancestors.
        /// </summary>
        private static ImportTopicInfo FindTopicInfoParentInExportInfo(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs, int paragraphIndex)
        {
            ImportTopicInfo res = null;

            HashSet<string> startBlocks = new HashSet<string>();

            int paragraphCount = paragraphs.Count();

            for (int curParagraphIndex = paragraphIndex; curParagraphIndex < paragraphCount; curParagraphIndex++)
            {
                IEnumerable<ExportInfo> exportInfos = ImportUtils.ReadExportInfo(paragraphs.ElementAt(curParagraphIndex));

                if (exportInfos.Any())
                {
                    var blockStartInfos = exportInfos.Where(info => "TopicStart".Equals(info.Description));
                    var blockEndInfos = exportInfos.Where(info => "TopicInfoEnd".Equals(info.Description));

                    blockStartInfos.ForEach(info => startBlocks.Add(info.Id));

                    foreach (ExportInfo info in blockEndInfos)
                    {
                        if (!startBlocks.Remove(info.Id))
                        {
                            res = FindParent(lastTopicInfo, info.Id);
                            return res;
                        }
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Locates the notes owner from export markers, using the node's paragraph or, for a table,
        /// its last paragraph. Failing that, only Notes-typed paragraphs can move to another owner,
        /// using the same climb as FindTopicInfoParent. Tables and other paragraphs stay with
        /// lastTopicInfo.
        /// </summary>
        private static ImportTopicInfo FindNotesParent(ImportTopicInfo lastTopicInfo, IEnumerable<DocumentNodes.Paragraph> paragraphs, BaseDocumentNode node)
        {
            ImportTopicInfo res = null;

            var paragraph = node as DocumentNodes.Paragraph ?? (node as DocumentNodes.Table)?.Paragraphs.LastOrDefault();
            int paragraphIndex = paragraph != null ? paragraphs.FindIndex(pr => pr == paragraph) : -1;

            if (paragraphIndex >= 0)
                res = FindTopicInfoParentInExportInfo(lastTopicInfo, paragraphs, paragraphIndex);

            if (res != null)
                return res;

            res = lastTopicInfo;
            paragraph = node as DocumentNodes.Paragraph;
            if (paragraph != null)
            {
                if (ImportUtils.GetImportType(paragraph, null).Equals(ImportType.Notes))
                {
                    int scopeLevel = ImportUtils.GetScopeLevel(paragraph);

                    ImportTopicInfo parent = lastTopicInfo;
                    while (parent.HasParent && (parent.ScopeLevel > scopeLevel || IsTestTopicIndentDeeperOrEqual(parent, scopeLevel, paragraph.LeftIndent) && (parent.IsCallout || parent.IsCalloutDescendant) && parent.Parent.ScopeLevel == scopeLevel))
                    {
                        // empty -> same scope and MM indent && callout || callout descendant scope is the same
                        parent = parent.Parent;
                    }
                    // deeper -> different scope || same scope and MM indent && callout || callout descendant scope differs;

                    if (!IsFirstTopicIndentDeeperOrEqual(parent, lastTopicInfo))
                    {
                        res = lastTopicInfo.IsCallout || lastTopicInfo.HasCalloutAncestor(parent) ? parent : lastTopicInfo;
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Walks up from topicInfo until an item has the id as its original id or among its
        /// recorded relationships. Returns null for an empty id or when no ancestor up to the root
        /// matches.
        /// </summary>
        private static ImportTopicInfo FindParent(ImportTopicInfo topicInfo, string parentId)
        {
            ImportTopicInfo res = null;
            if (!string.IsNullOrEmpty(parentId))
            {
                while (topicInfo.OriginalId != parentId && !(topicInfo.Relationships?.Any(item => item.Id == parentId) ?? false))
                {
                    topicInfo = topicInfo.Parent;
                    if (topicInfo == null)
                        break;
                }
                res = topicInfo;
            }
            return res;
        }

        // Testing topic with scopeLevel && paragraphLevel - use this for finding parent
        private static bool IsTestTopicLevelDeeperOrEqual(ImportTopicInfo testTopic, int scopeLevel, int paragraphLevel)
        {
            return ((testTopic.ScopeLevel > scopeLevel) || ((testTopic.ScopeLevel == scopeLevel) && !(testTopic.ParagraphLevel < paragraphLevel)));
        }

        private static bool IsTestTopicLevelEqual(ImportTopicInfo testTopic, int scopeLevel, int paragraphLevel)
        {
            return ((testTopic.ScopeLevel == scopeLevel) && (testTopic.ParagraphLevel == paragraphLevel));
        }

        // Testing topic with scopeLevel && indent - use this for finding parent
        private static bool IsTestTopicIndentDeeperOrEqual(ImportTopicInfo testTopic, int scopeLevel, double indent)
        {
            // Same test as the level check but by left indent, with an equal indent counting as
            // deeper.
            return ((testTopic.ScopeLevel > scopeLevel) || (testTopic.ScopeLevel == scopeLevel && testTopic.ParagraphIndent >= indent));
        }

        /// <summary>
        /// Identity counts as deeper-or-equal, so parent searches that did not move fall back to
        /// the last topic.
        /// </summary>
        private static bool IsFirstTopicDeeperOrEqual(ImportTopicInfo firstTopic, ImportTopicInfo secondTopic)
        {
            return firstTopic == secondTopic || IsTestTopicLevelDeeperOrEqual(firstTopic, secondTopic.ScopeLevel, secondTopic.ParagraphLevel)
                || IsTestTopicLevelEqual(firstTopic, secondTopic.ScopeLevel, secondTopic.ParagraphLevel) &&
                IsTestTopicIndentDeeperOrEqual(firstTopic, secondTopic.ScopeLevel, secondTopic.ParagraphIndent);
        }

        private static bool IsFirstTopicIndentDeeperOrEqual(ImportTopicInfo firstTopic, ImportTopicInfo secondTopic)
        {
            return firstTopic == secondTopic || IsTestTopicIndentDeeperOrEqual(firstTopic, secondTopic.ScopeLevel, secondTopic.ParagraphIndent);
        }

        private static bool IsTopicTypeEqual(ITopicWriter topicWriter, TopicType topicType)
        {
            bool res = false;
            var topicReader = topicWriter as ITopicReader;
            if (topicReader != null)
            {
                res = topicReader.Type == topicType;
            }
            return res;
        }

        /// <summary>
        /// Looks back only when startParagraphIndex is greater than 1. Otherwise, or when the
        /// preceding paragraph is not styled GroupName, the name is empty.
        /// </summary>
        private static string FindGroupName(IEnumerable<DocumentNodes.Paragraph> paragraphs, int startParagraphIndex)
        {
            DocumentNodes.Paragraph groupParagraph = startParagraphIndex > 1 ? paragraphs.ElementAt(startParagraphIndex - 1) : null;
            return groupParagraph != null &&
                ImportUtils.GetMmCustomStyle(groupParagraph) == CustomStyle.GroupName
                ? ImportUtils.GetText(groupParagraph)
                : string.Empty;
        }

        /// <summary>
        /// Cleanup runs only when disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                CleanResources();
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
    }
}
