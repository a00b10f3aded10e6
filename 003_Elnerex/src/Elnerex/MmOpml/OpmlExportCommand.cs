#region Namespaces
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.IO;
using Microsoft.Win32;
using Elnerex.MindManager.Interop;
using Application = Elnerex.MindManager.Interop.Application;
using FileDialog = Elnerex.MindManager.Interop.FileDialog;
#endregion

namespace Elnerex.MmOpml
{
    /// <summary>
    /// Represents the commands for exporting a file to OPML
    /// </summary>
    public partial class OpmlExportCommand : IDisposable
    {
        /// <summary>
        /// Prefixes ap, cor and pri are bound to these URIs; the XPath queries and the XSL
        /// stylesheet rely on the same names.
        /// </summary>
        private static string ApplicationNamespace = "http://schemas.elnerex.com/MindManager/Application/2003";
        private static string CoreNamespace = "http://schemas.elnerex.com/MindManager/Core/2003";
        private static string PrimitiveNamespace = "http://schemas.elnerex.com/MindManager/Primitive/2003";

        private const string feedBackLabelName = "OPML (Outline Processor Markup language)";
        private string _smallImageFilename = null;
        private string _largeImageFilename = null;
        private string _fileExtension = null;
        private string _internalNameSend = null;
        private string _internalNameExport = null;
        private string _xslRegistryLocation;
        private string _xslRegistryFileValue;
        private string _xslRegistryFolderValue;
        private Application _application;
        private OpmlAddIn _addIn;
        Command _exportCommand = null;
        Command _sendCommand = null;

        /// <summary>
        /// Invoked when the user clicks the Export command
        /// </summary>
        private void OnExportClick()
        {
            FileDialog fileDialog = _application.GetFileDialog(MmFileDialogType.mmFileDialogSaveAs);

            string targetFile = this.ShowSaveDialog(MmOpml.ExportDialogTitle, fileDialog);
            // An empty string means the user cancelled the dialog.
            if (targetFile.Length > 0)
            {
                IFeedbackManager feedbackManager = _application.FeedbackManager;

                Document document = _application.ActiveDocument;
                IDocumentFeedbackManager documentFeedbackManager = feedbackManager.GetDocumentManager(document);

                // The command's feedback name follows the document type, so slide decks are
                // reported separately from maps.
                _exportCommand.FeedbackName = feedbackManager[MmUtils.GetDocumentExportSelectedAction(document)];

                bool exportUnderway = false;

                try
                {
                    // Logging Feedback Manager Event Export  Selected
                    documentFeedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportSelectedAction(document)], feedBackLabelName, 0);
                    using (ProgressIndicator pi = new ProgressIndicator(MmOpml.ExportProgressCaption))
                    {
                        pi.Text = _application.Name;
                        // Owned by the host window so the progress form stays above it.
                        pi.Show(new Win32Window(_application.hWnd));
                        AddInUtilities.CenterForm(_application, pi);
                        // Pumps messages so the progress window paints before the blocking export
                        // begins.
                        System.Windows.Forms.Application.DoEvents();
                        // Performs the save through the host's own exporter using the file chosen
                        // in the dialog.
                        fileDialog.Execute();

                        // We can not have an non-zero HResult error after fileDialog.Execute() because it's non blocking !!!	
                        exportUnderway = true; // Somehow we need to make sure no non-zero HResult error occur after Export call
                                               // Logging Feedback Manager Event Export Succeed
                        documentFeedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportSucceededAction(document)], feedBackLabelName, 0);

                        // Closed explicitly on success; on an exception the using block disposes
                        // the form.
                        pi.Close();
                    }
                }
                catch (Exception ex)
                {
                    if (!exportUnderway)
                    {
                        // Logging Feedback Manager Event Export  Failed
                        documentFeedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportFailedAction(document)], feedBackLabelName, 0);
                    }
                    MessageBox.Show(MmOpml.ExportError + ex.Message, _application.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                finally
                {
                    // document is not released here; only the two feedback managers are.
                    ComUtilities.Release(documentFeedbackManager);
                    ComUtilities.Release(feedbackManager);
                }
            }
        }

        /// <summary>
        /// Invoked to determine the state of the Export command
        /// </summary>
        /// <param name="isEnabled"></param>
        /// <param name="isChecked"></param>
        private void OnUpdateState(ref bool isEnabled, ref bool isChecked)
        {
            isChecked = false;
            isEnabled = false;
            Document document = _application.ActiveDocument;
            // The command is disabled with no document, while loading, for flowcharts, and for
            // documents that are not browsable.
            if ((document != null) && document.IsBrowsable && !document.ExternalDocument.IsLoading
                && !document.IsFlowchart)
            {
                isEnabled = true;
            }
        }

        /// <summary>
        /// Invoked when the user clicks the Send command
        /// </summary>
        private void OnSendClick()
        {
            FileDialog fileDialog = _application.GetFileDialog(MmFileDialogType.mmFileDialogSaveAs);
            // Places are turned off only while this dialog is shown, and are restored afterwards
            // so other callers of the shared dialog are unaffected.
            fileDialog.EnablePlaces = false;

            string targetFile = this.ShowSaveDialog(MmOpml.SendDialogTitle, fileDialog);
            fileDialog.EnablePlaces = true;

            if (targetFile.Length == 0)
            {
                return;
            }

            string sendToXSLTPath = this.FindXslPath();
            // Checked before any feedback is sent, so a missing stylesheet is neither logged as a
            // selected nor as a failed export.
            if (sendToXSLTPath == null || sendToXSLTPath.Length == 0 || !System.IO.File.Exists(sendToXSLTPath))
            {
                MessageBox.Show(MmOpml.SendToXslError, _application.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            IFeedbackManager feedbackManager = _application.FeedbackManager;
            Document document = _application.ActiveDocument;
            bool exportUnderway = false;

            try
            {
                // Logging Feedback Manager Event Export  Selected
                feedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportSelectedAction(document)], feedBackLabelName, 0);

                // Display Send to OPML Progress bar
                using (ProgressIndicator pi = new ProgressIndicator(MmOpml.ExportProgressCaption))
                {
                    pi.Text = _application.Name;
                    pi.Show(new Win32Window(_application.hWnd));
                    AddInUtilities.CenterForm(_application, pi);
                    System.Windows.Forms.Application.DoEvents();

                    // Application XML
                    XmlDocument xmlDocument = new XmlDocument();
                    // These prefixes must be registered before InsertMapXml, since its XPath
                    // queries use ap:.
                    XmlNamespaceManager namespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                    namespaceManager.AddNamespace("ap", ApplicationNamespace);
                    namespaceManager.AddNamespace("cor", CoreNamespace);
                    namespaceManager.AddNamespace("pri", PrimitiveNamespace);

                    this.InsertMapXml(xmlDocument, namespaceManager);

                    // Load XSLT file
                    XslCompiledTransform sendToXSLT = new XslCompiledTransform();
                    // Loaded from disk on every send; a malformed stylesheet throws and is
                    // reported as an export error.
                    sendToXSLT.Load(sendToXSLTPath);

                    // FileMode.Create truncates any existing file at the chosen path.
                    using (FileStream fileOutput = new FileStream(targetFile, FileMode.Create, FileAccess.Write))
                    {
                        // A null encoding makes the writer emit UTF-8 without an encoding
                        // declaration.
                        XmlTextWriter writer = new XmlTextWriter(fileOutput, null);

                        // Transformation
                        sendToXSLT.Transform(xmlDocument, writer);
                    }

                    // Set only after the output stream is closed, so an XSLT or I/O failure is
                    // still logged as failed.
                    exportUnderway = true; // Somehow we need to make sure no non-zero HResult error occur after Export call

                    // Logging Feedback Manager Event Export Succeed
                    feedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportSucceededAction(document)], feedBackLabelName, 0);

                    pi.Close();
                }
            }
            catch (Exception ex)
            {
                if (!exportUnderway)
                {
                    // Logging Feedback Manager Event Export  Failed
                    feedbackManager.SendCustomEvent(MmUtils.GetDocumentExportCategory(document), feedbackManager[MmUtils.GetDocumentExportFailedAction(document)], feedBackLabelName, 0);
                }
                MessageBox.Show(MmOpml.ExportError + ex.Message, _application.Name, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            finally
            {
                ComUtilities.Release(feedbackManager);
            }
        }

        /// <summary>
		/// Inserts the Map Xml.
		/// </summary>
		/// <param name="xmlDocument">The XmlDocument of the map.</param>
		/// <param name="namespaceManager">Check AppNamespaceManager.</param>
		private void InsertMapXml(XmlDocument xmlDocument, XmlNamespaceManager namespaceManager)
        {
            // Create root element
            XmlElement rootElement = xmlDocument.CreateElement("ap:Map", ApplicationNamespace);
            // Builds a synthetic ap:Map holding only the DocumentGroup and a OneTopic branch,
            // rather than the whole map.
            xmlDocument.AppendChild(rootElement);

            Document document = _application.ActiveDocument;
            string mapXml = document.Xml;

            // create Map document group
            XmlDocumentFragment documentFragment = xmlDocument.CreateDocumentFragment();
            documentFragment.InnerXml = mapXml;
            // Returns null if the map XML has no DocumentGroup, and AppendChild then throws.
            XmlNode docGroup = documentFragment.SelectSingleNode("/ap:Map/ap:DocumentGroup", namespaceManager);
            rootElement.AppendChild(docGroup);

            // create 1-topic branch
            XmlElement oneTopic = xmlDocument.CreateElement("ap:OneTopic", ApplicationNamespace);
            rootElement.AppendChild(oneTopic);

            // add the central topic
            XmlNode centralTopic = this.GetTopicXml(document.CentralTopic, xmlDocument, namespaceManager, false /*withSubtopics*/);
            XmlNode appendedCentralTopic = oneTopic.AppendChild(centralTopic);
            XmlElement subtopics = xmlDocument.CreateElement("ap:SubTopics", ApplicationNamespace);
            appendedCentralTopic.AppendChild(subtopics);

            // add the selected topics
            List<Topic> outputTopics = ComUtilities.GetTopicSelectionRoot(document);
            foreach (Topic topic in outputTopics)
            {
                // Selecting the central topic exports all of its subtopics, not the central topic
                // a second time.
                if (!topic.IsCentralTopic)
                {
                    XmlNode topXml = this.GetTopicXml(topic, xmlDocument, namespaceManager, true /*subtopics*/);
                    subtopics.AppendChild(topXml);
                }
                else
                {
                    // We don't add the subtopics if the central topic is selected because we would actually add the central topic a second time and not only the subtopics
                    foreach (Topic subTopic in topic.AllSubTopics)
                    {
                        XmlNode subXml = this.GetTopicXml(subTopic, xmlDocument, namespaceManager, true /*subtopics*/);
                        subtopics.AppendChild(subXml);
                    }
                }
            }

        }

        /// <summary>
        /// Gets the Topic xml as an XmlNode.
        /// </summary>
        /// <param name="topic">The topic for which we need the Xml.</param>
        /// <param name="xmlDocument">The parent XmlDocument of the map.</param>
        /// <param name="namespaceManager">Check AppNamespaceManager.</param>
        /// <param name="withSubtopics">True if the subtopics are exported as well.</param>
        /// <returns>The xml corresponding to the topic or the topic branch.</returns>
        private XmlNode GetTopicXml(Topic topic, XmlDocument xmlDocument, XmlNamespaceManager namespaceManager, bool withSubtopics)
        {
            string topXml = topic.Xml;
            XmlDocumentFragment documentFragment = xmlDocument.CreateDocumentFragment();
            // Parsed into the target document so the node can be appended without an ImportNode
            // call.
            documentFragment.InnerXml = topXml;

            // Assumes the topic XML has ap:Topic as its root; otherwise topNode is null and the
            // code below throws.
            XmlNode topNode = documentFragment.SelectSingleNode("/ap:Topic", namespaceManager);

            //deletes the subtopics if the topic is exported alone
            if (!withSubtopics)
            {
                // Only direct children are removed, so nested content inside other elements is
                // kept.
                XmlNode subTopics = topNode.SelectSingleNode("ap:SubTopics", namespaceManager);
                if (subTopics != null)
                {
                    topNode.RemoveChild(subTopics);
                }

                XmlNode floatingTopic = topNode.SelectSingleNode("ap:FloatingTopics", namespaceManager);
                if (floatingTopic != null)
                {
                    topNode.RemoveChild(floatingTopic);
                }
            }

            return topNode;
        }

        /// <summary>
        /// Find the Path of the conversion file from MindManager to OPML.
        /// </summary>
        /// <returns>The path of the .xsl conversion file</returns>
        private string FindXslPath()
        {
            string pathXsl = null;

            string fullRegistryLocation = AddInUtilities.MmRegistrySoftwareLocation + "\\" + _xslRegistryLocation;
            // Read from HKLM only, because the stylesheet location is machine-wide installation
            // data.
            RegistryKey key = Registry.LocalMachine.OpenSubKey(fullRegistryLocation);

            // A missing key returns null, which the caller treats as "stylesheet not found".
            if (key != null)
            {
                string xslFileName = (key.GetValue(_xslRegistryFileValue) as string) ?? "";
                string xslFolder = (key.GetValue(_xslRegistryFolderValue) as string) ?? "";
                // Missing values become empty strings, which yield a path that fails the caller's
                // File.Exists check.
                xslFolder += @"\";

                string language = _application.MindManagerLanguageShort + @"\";
                // GetPath's result is expected to end with a separator. Example: app dir + "XSLT\"
                // + folder + "\" + "en\" + file.
                pathXsl = _application.GetPath(MmDirectory.mmDirectoryApplication) + @"XSLT\" + xslFolder + language + xslFileName;
            }
            return pathXsl;
        }

        /// <summary>
        /// Display standard save dialog and set the filename
        /// </summary>
        /// <param name="dialogCaption">Export dialog caption</param>
        /// <param name="saveAsDialog">File dialog</param>
        /// <returns>Selected file name</returns>
        private string ShowSaveDialog(string dialogCaption, FileDialog saveAsDialog)
        {
            string result = string.Empty;

            // Clear all filters other than requested
            for (int i = 1; i <= saveAsDialog.Filters.Count; ++i)
            {
                // Contains is a substring match on the filter's extensions text, not an exact
                // extension comparison.
                if (!saveAsDialog.Filters[i].Extensions.Contains(_fileExtension))
                {
                    saveAsDialog.Filters.Delete(i);
                    i--;
                }
            }

            // Set export dialog title
            saveAsDialog.Title = dialogCaption;

            // Set initial path and filename
            string initialPath = _application.ActiveDocument.Path;
            // Documents with no local path, or ones held by an online service, start in the
            // hyperlink base folder instead.
            if ((initialPath.Length == 0) || (_application.ActiveDocument.MjServiceID.Length != 0))
            {
                initialPath = _application.ActiveDocument.Properties.CurrentHyperlinkBase;
            }
            initialPath = Path.Combine(initialPath, _application.ActiveDocument.Name);
            // Replaces the map's extension, so "Plan.mmap" becomes "Plan" plus the OPML extension.
            initialPath = Path.ChangeExtension(initialPath, _fileExtension);

            saveAsDialog.InitialFileName = initialPath;

            // Show dialog
            if (saveAsDialog.Show() != 0)
            {
                result = saveAsDialog.Item;
            }

            return result;
        }

    }
}
