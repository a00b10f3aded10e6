/*
 * Gathers static helpers for an add-in that runs on top of a map application's COM object model.
 * They build install and user-data paths, name command images and command registry entries, and
 * read and write custom attributes on maps and topics. They also find topics and map parts, edit
 * and store sync definitions through WPF dialogs, and keep column-backed tag groups in step with
 * SharePoint items. GetPath is the root of every folder lookup and calls itself to chain base
 * folders together. Most finders hand back COM references that the caller then owns, while
 * intermediate objects met during tree walks are released through ComUtilities. A map part stores
 * its SyncDefinition on its topic, and the map keeps a newline-separated list of map part GUIDs in
 * a map attribute.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using Elnerex.MindManager.Interop;
using System.Collections.Generic;
using O365Comm.Connectors;
using asSPAIItems = MMSharePointConnector.Data;
using Elnerex.IO;
using System.Security.Principal;
using System.Security.AccessControl;
using System.IO;
using Elnerex;
using O365Comm.Columns;
using O365Comm.Utilities;
using System.Drawing;
using Icon = System.Drawing.Icon;
using OSImages = DraraVan.Utilities.OSImages;
using View = O365Comm.Connectors.View;
using Elnerex.RemoteData;
using MMSharePointConnector.MMHelpers;
using System.Linq;
using Elnerex.IO.Utilities;
using MMSharePointConnector.UI_Components.Windows;
using WpfUiBackdrop = Wpf.Ui.Controls.WindowBackdropType;
using MMSharePointConnector.UI_Components.View_Models;
using System.Text;
using asSPAIItem = MMSharePointConnector.Data.SharePointContext;
using MMSharePointConnector.Data;

namespace MMSharePointConnector
{
    partial class MMUtils
    {
        #region Fields

        /// <summary>
        /// Prefix that CreateCommandRegistryName places before every command name, joined by an
        /// underscore, so "Send Items" becomes "SPC_Send_Items".
        /// </summary>
        private const string CmdRegistryPrefix = "SPC";

        /// <summary>
        /// Folder and file names that GetPath joins onto the install folder or the add-in's data
        /// folders; each one is a single path segment.
        /// </summary>
        public const string DirNameInstallSys = "sys";
        public const string SpaiInstallSubDirectory = "SharePoint Connector";
        public const string DirNameInstallGroupings = "Groupings";
        public const string DirNameInstallMapParts = "map parts";
        public const string DirNameDataGroupings = "Groupings";
        public const string DirNameDataLogs = "logs";
        public const string DirNameDataTypeTemplates = "Type Templates";
        public const string DirNameDataImages = "Images";
        public const string DirNameDataThumbnails = "ThumbNails";
        public const string DirNameDataSiteConnections = "Site Connections";

	    /// <summary>
	    /// Keywords recognized in the SiteConnectionsFilePath setting. GetPath maps each keyword to
	    /// a known base folder, and any other non-blank value is used as a literal folder path.
	    /// </summary>
	    public const string AppSettingValue_LocalUserData = "LocalUserAppDataPath";
        public const string AppSettingValue_UserData      = "UserAppDataPath";
        public const string AppSettingValue_CommonData    = "CommonAppDataPath";

        /// <summary>
        /// Fixed attribute and property names shared by the map-attribute and topic helpers in this
        /// class.
        /// </summary>
        public const String CentralTopicGuid       = "CentralTopic";
        public const String OffSetDelim            = ",";
        public const String DefaultDelim           = ",";
        public const String PropNameUnread         = "TDUnread";
        /// <summary>
        /// Attribute name holding a map part's SyncDefinitionType as text. CreateSPAIMapPart writes
        /// it on new map parts, and GetMapPartType reads it back and parses it with
        /// StringToMapPartType.
        /// </summary>
        public const String PropMapPartType        = "MapPartType";
        public const string   BaseMapPartName     = "BaseMapPart";
        public const string   ControlStripError   = "ControlStripError";

        /// <summary>
        /// Modification type names: IsBidirectionalModificationType accepts exactly these four, and
        /// IsBuiltInMMProp also treats the text-property name as built in.
        /// </summary>
        public const string   TopicUpdateTypeTaskInfo     = "Task";
        public const string   TopicUpdateTypeTextProperty = "Text";
        public const string   TopicTextLabels             = "TextLabels";
        public const string   TopicCustomProperty         = "CustomPropertiesBusinessData";

        // Extended file properties.
        public const string AttributeInternalColumnName = "InternalName";
        /// <summary>
        /// Together with InternalName, the attribute keys stored on a column's tag group.
        /// FindMarkerGroup matches a non-category group only when both values equal the column's
        /// values, and IsSpMarkerGroup requires both keys to be present.
        /// </summary>
        public const string AttributeColumnId = "ColumnId";

        /// <summary>
        /// Folder name that GetPath, through getAddInAppDirName, appends to the common app data,
        /// local user data and roaming user data bases.
        /// </summary>
        private const string c_addInAppDirName = "MindManager Explorer for SharePoint";
        private static string _addInRibbonUri  = "http://www.elnerex.com/MindManager/Ribbon/2007/MapDataGroup";
        private static string _baseAddInUri        = "http://www.elnerex.com/MindManager/SharePointConnector";
        /// <summary>
        /// Built with a doubled slash after the base URI; GetControlStripUri then adds another
        /// doubled slash and the strip's enum name.
        /// </summary>
        private static string _controlStripUri = _baseAddInUri + "//ControlStrips";
        /// <summary>
        /// Namespace for map-level MapAttrs values. It is also the prefix that CreateCustomPropUri
        /// adds and CustomPropUriToName strips, and one of the namespaces IsSpMarkerGroup accepts
        /// on a tag group.
        /// </summary>
        public static string SpaiAttrNameSpace           = _baseAddInUri + "/SyncItemAttributes";
        /// <summary>
        /// Namespace that GetMapPartType reads the map part type attribute from.
        /// </summary>
        public static string SpaiMapPartNameSpace        = _baseAddInUri + "/SPCMapPartAttributes";

        /// <summary>
        /// c_categoriesUri is the other namespace IsSpMarkerGroup accepts. c_categoriesAttribute is
        /// the key that GetTagGroup sets to "true" on category groups and that FindMarkerGroup
        /// checks only for presence.
        /// </summary>
        internal const string c_categoriesUri = "http://schemas.elnerex.com/MindManager/MsOutlookLinker/2005";
        internal const string c_categoriesAttribute = "CategoriesGroup";

        /// <summary>
        /// The topic fields that one column at most maps to; IsExclusiveTopicField tests membership only.
        /// </summary>
        private static IEnumerable<TopicField> ExclusiveTopicFields { get; } = new HashSet<TopicField>
        {
            TopicField.Text,
            TopicField.StartDate,
            TopicField.DueDate,
            TopicField.Priority,
            TopicField.Progress,
            TopicField.Comments,
            TopicField.Notes,
            TopicField.Resource
        };

        #endregion

        #region Public Methods

        /// <summary>
        /// Resolves a folder for the requested kind, calling itself where one folder is built on
        /// another. For example, Logging falls back to LocalUserDataPath, which in turn is the host
        /// application's local folder plus the add-in folder name.
        /// </summary>
        public static string GetPath(SPAIDirectory directory, bool createDirIfNecessary = false)
        {
            // Stays empty when the enum value has no case below, and the empty path is then
            // returned as is.
            string path = string.Empty;
           
            switch (directory)
            {
                case SPAIDirectory.AppDataPath:
                    // Shared per-machine data folder: the WinForms common application data path
                    // plus the add-in folder name. FileTypeImages and the CommonAppDataPath
                    // keyword build on it.
                    path = Path.Combine(System.Windows.Forms.Application.CommonAppDataPath, getAddInAppDirName());
                    break;

                case SPAIDirectory.AppResources:
                    // Resources live in a sys folder beside the running assembly. The trailing
                    // separator lets GetImagesDirectory callers append a file name by plain
                    // concatenation, e.g. directory + "SP_AddIn_List_16.png".
                    path = Path.Combine(getRunningAssemblyPath(), DirNameInstallSys);
                    path += Path.DirectorySeparatorChar;
                    break;

                case SPAIDirectory.GroupingFiles:
                    // Grouping files and thumbnails are per user and sit under the local user data
                    // folder, so each user keeps separate copies.
                    path = Path.Combine(MMUtils.GetPath(SPAIDirectory.LocalUserDataPath), DirNameDataGroupings);
                    break;

                case SPAIDirectory.ItemThumbnails:
                    path = Path.Combine(MMUtils.GetPath(SPAIDirectory.LocalUserDataPath), DirNameDataThumbnails);
                    break;

                case SPAIDirectory.GroupingFilesSource:
                    // Source copies of the grouping files ship under the install folder;
                    // verifyGroupingFile copies from here into GroupingFiles.
                    path = Path.Combine(getRunningAssemblyPath(), SpaiInstallSubDirectory, DirNameDataGroupings);
                    break;

                case SPAIDirectory.LocalUserDataPath:
                    // Every per-user folder below chains to this case, so the host application's
                    // local directory decides where user data lands.
                    path = Path.Combine(MMAppContext.Instance.MMApp.GetPath(MmDirectory.mmDirectoryLocal), getAddInAppDirName());
                    break;

                case SPAIDirectory.Logging:
                    // A non-blank LogFileDirectory setting wins; otherwise logs go to a logs
                    // subfolder of the local user data folder.
                    path = Properties.Settings.Default.LogFileDirectory;
                    if (path.IsBlank())
                    {
                        path = Path.Combine(MMUtils.GetPath(SPAIDirectory.LocalUserDataPath), DirNameDataLogs);
                    }
                    break;

                case SPAIDirectory.FileTypeImages:
                    path = Path.Combine(MMUtils.GetPath(SPAIDirectory.AppDataPath), DirNameDataImages);
                    break;

                case SPAIDirectory.SiteConnectionsSource:
                    // The sample site connections file is looked for directly in the assembly's
                    // folder.
                    path = getRunningAssemblyPath();
                    break;

                case SPAIDirectory.SiteConnections:
                    // A blank setting selects the local user data folder itself, with no
                    // subfolder. A keyword or literal folder gets a "Site Connections" subfolder
                    // appended after the switch.
                    String connectionsFilePath = Properties.Settings.Default.SiteConnectionsFilePath;

                    if (connectionsFilePath.IsBlank())
                    {
                        path = MMUtils.GetPath(SPAIDirectory.LocalUserDataPath);
                    }
                    else
                    {
                        switch (connectionsFilePath)
                        {
                            case MMUtils.AppSettingValue_LocalUserData:
                                path = MMUtils.GetPath(SPAIDirectory.LocalUserDataPath);
                                break;

                            case MMUtils.AppSettingValue_UserData:
                                path = Path.Combine(System.Windows.Forms.Application.UserAppDataPath, getAddInAppDirName());
                                break;

                            case MMUtils.AppSettingValue_CommonData:
                                path = MMUtils.GetPath(SPAIDirectory.AppDataPath);
                                break;

                            default:
                                // Any value that is not one of the three keywords is taken as a
                                // literal base folder.
                                path = connectionsFilePath;
                                break;
                        }
                        path = Path.Combine(path, DirNameDataSiteConnections);
                    }
                    break;
            }

            // The directory is created only when it is missing and the caller asked for it. Both
            // operands are always evaluated, but only their combined result matters.
            if (!Directory.Exists(path) & createDirIfNecessary)
            {
                Directory.CreateDirectory(path);
            }

            return path;
        }

        /// <summary>
        /// Joins the site connections folder with the configured file name. If that throws, the
        /// stack trace is shown to the user and an empty string comes back.
        /// </summary>
        public static string GetSiteConnectionsFilePath()
        {
            String filePathName = String.Empty;
            try
            {
                filePathName = Path.Combine(MMUtils.GetPath(MMUtils.SPAIDirectory.SiteConnections), Properties.Settings.Default.SiteConnectionsFileName);
            }
            catch (Exception ex)
            {
				UIMessaging.ShowMsg(ex.StackTrace);
            }
            return filePathName;
        }

        /// <summary>
        /// Documents and lists share one grouping file name, and every other type gets an empty
        /// string. Because of this, verifyGroupingFile and deleteGroupingFile handle the same file
        /// for both types.
        /// </summary>
        public static string GetGroupingFileName(SyncDefinitionType mapPartType)
        {
            String fileName = String.Empty;
            switch (mapPartType)
            {
                case SyncDefinitionType.SharePointDocuments:
                case SyncDefinitionType.SharePointList:
                    fileName = "ListGroupings.xml";
                    break;
            }
            return fileName;
        }

        /// <summary>
        /// Install-side source path of a type's grouping file. For a type with no file name, the
        /// result is just the source folder.
        /// </summary>
        public static string GetGroupingSourceFilePath(SyncDefinitionType mapPartType)
        {
            return Path.Combine(MMUtils.GetPath(SPAIDirectory.GroupingFilesSource), GetGroupingFileName(mapPartType));
        }

        /// <summary>
        /// Produces a folder image file named "folder" in the file-type images folder. When
        /// createIfNecessary is true and the file is missing, it is drawn from the system folder
        /// icon for the grouping files folder; later calls reuse the saved file.
        /// </summary>
        public static string GetFolderImagePath(string extension, bool createIfNecessary = true)
        {
            string imagePath = GetPath(SPAIDirectory.FileTypeImages, createIfNecessary);
            imagePath = Path.Combine(imagePath, "folder");

            // Create the folder file type image if it is not already there.
            if (!File.Exists(imagePath) & createIfNecessary)
            {
                // The icon and its bitmap are both disposed right after the save, so no GDI
                // handles outlive the call.
                using (Icon icon = OSImages.GetFolderIcon(GetPath(MMUtils.SPAIDirectory.GroupingFiles)))
                {
                    using (Bitmap bitmap = icon.ToBitmap())
                    {
                        bitmap.Save(imagePath);
                    }
                }
            }

            return imagePath;
        }

        public static string GetFileTypeImagePath(string extension, bool createIfNecessary = true)
        {
            // Strip off any leading periods.
            extension = extension.TrimStart('.');

            // With leading periods trimmed, ".docx" and "docx" share one cached image file named
            // docx. createIfNecessary also creates the images folder itself before the file is
            // written.
            string imagePath = GetPath(SPAIDirectory.FileTypeImages, createIfNecessary);
            imagePath = Path.Combine(imagePath, extension);

            // Create the file type image if it is not already there.
            if (!File.Exists(imagePath) & createIfNecessary)
            {
                // The system icon for the extension is converted to a bitmap and saved once; later
                // calls find the file and skip this block.
                using (Icon icon = OSImages.GetFileIcon(extension))
                {
                    using (Bitmap bitmap = icon.ToBitmap())
                    {
                        bitmap.Save(imagePath);
                    }
                }
            }

            return imagePath;
        }

        /// <summary>
        /// Dialog icon path, appended directly to the images folder, which already ends with a
        /// separator.
        /// </summary>
        public static string GetFormIconPath(bool isQuery)
        {
            string imageUri = MMUtils.GetImagesDirectory();
            string iconName = isQuery ? "SP_AddIn_Dialog_Query.ico" : "SP_AddIn_Dialog.ico";

            return imageUri + iconName;
        }


        /// <summary>
        /// The user's copy of a type's grouping file, joined with a literal backslash.
        /// </summary>
        public static string GetPreDefinedGroupingPath(SyncDefinitionType mapPartType)
        {
            String path = GetPath(SPAIDirectory.GroupingFiles);
            String filename = GetGroupingFileName(mapPartType);

            return path + "\\" + filename;
        }

        /// <summary>
        /// Activity log path with no extension, under whatever folder the Logging case resolves.
        /// </summary>
        public static string GetXmlActivityFilePath()
        {
            return GetPath(SPAIDirectory.Logging) + "\\ActivityLog";
        }

        /// <summary>
        /// Turns a localized ribbon caption into a stable internal name and then adds the registry
        /// prefix, e.g. the send button title becomes "SPC_Send_Items_To_SharePoint". A caption
        /// that matches no resource string passes through with its spaces replaced by underscores.
        /// </summary>
        public static string GetInternalCommandName(string cmdName)
        {
            string internalCmdName = cmdName;

            if (cmdName == Properties.Resources.SendToSPRibbon_SendBtnTitle)
            {
                internalCmdName = "Send_Items_To_SharePoint";
            }
            else if (cmdName == Properties.Resources.SendToSPRibbon_RefreshSelectedBtnTitle)
            {
                internalCmdName = "Refresh_Selected_SharePoint_Items";
            }
            else if (cmdName == Properties.Resources.SendToSPRibbon_RefreshAllBtnTitle )
            {
                internalCmdName = "Refresh_All_SharePoint_Items_in_Map";
            }
            else if (cmdName == Properties.Resources.Cmd_Documents_Title)
            {
                internalCmdName = "Cmd_Documents";
            }
            else if (cmdName == Properties.Resources.Cmd_Tasks_Title)
            {
                internalCmdName = "Cmd_Tasks";
            }
            else if (cmdName == Properties.Resources.Cmd_Document_List_Title)
            {
                internalCmdName = "Query_SharePoint_Documents";
            }
            else if (cmdName == Properties.Resources.Cmd_Ms_List_Title)
            {
                internalCmdName = "Query_Microsoft_Lists";
            }
            else if (cmdName == Properties.Resources.Cmd_Ms_List_Title_UnderSPLib)
            {
                internalCmdName = "Query_SharePoint_Lists";
            }

            // Comparisons are exact and case sensitive against the current resource strings, so a
            // caption from another language falls through unchanged.
            return CreateCommandRegistryName(internalCmdName);
        }

        // extracts icon file path (image type) from cmd name
        public static string GetCmdImagePath(string cmdName, bool getLargeImage)
        {
            // The images folder ends with a separator, so the file name is appended directly. An
            // unknown command yields an empty file name, and the method then returns an empty
            // string rather than the bare folder.
            string imageUri = GetImagesDirectory();
            string filename = GetImageFileName(cmdName, getLargeImage);
            if (String.IsNullOrEmpty(filename))
            {
                return String.Empty;
            }
            else
                return imageUri + filename;
        }

        /// <summary>
        /// Images are read from the install-side resources folder, which always carries a trailing
        /// separator.
        /// </summary>
        public static string GetImagesDirectory()
        {
            return GetPath(SPAIDirectory.AppResources);
        }

        /// <summary>
        /// Unlike GetCmdImagePath, there is no empty check here: a type without an image name
        /// returns the images folder itself.
        /// </summary>
        public static string GetMapPartImagePath(SyncDefinitionType mapPartType, bool getLargeImage)
        {
            string imageUri = GetImagesDirectory();
            string filename = GetMapPartImageFileName(mapPartType, getLargeImage);

            return imageUri + filename;
        }

        /// <summary>
        /// The control strip's enum name is used as the file name as it stands, with no extension
        /// added.
        /// </summary>
        public static string GetControlStripImagePath(SPControlStrip controlStrip)
        {
            string imageUri = GetImagesDirectory();

            string fileName = controlStrip.ToString() ;

            return imageUri + fileName;
        }
        #endregion
        #region Private Methods

        /// <summary>
        /// Only SharePointList has an image. The size suffix is added only to a non-blank name,
        /// e.g. large gives "SP_AddIn_List_32.png" and small gives "SP_AddIn_List_16.png".
        /// </summary>
        private static string GetMapPartImageFileName(SyncDefinitionType type, bool getLargeImage)
        {
            string filename = string.Empty;
            if (type == SyncDefinitionType.SharePointList)
            {
                filename = "SP_AddIn_List";
            }

            if (!filename.IsBlank())
            {
                if (getLargeImage)
                {
                    filename += "_32.png";
                }
                else
                {
                    filename += "_16.png";
                }
            }
            return filename;
        }

        /// <summary>
        /// Maps a localized command caption to an image base name. Several commands share the list
        /// image or the items image.
        /// </summary>
        private static string GetImageFileName(String cmdName, bool getLargeImage)
        {
            string filename = string.Empty;
            if (cmdName == Properties.Resources.Cmd_Tasks_Title)
            {
                filename = "SP_AddIn_MyTasks";
            }
            else if (cmdName == Properties.Resources.Cmd_Documents_Title)
            {
                filename = "SP_AddIn_Documents";
            }
            else if (cmdName == Properties.Resources.Cmd_Document_List_Title)
            {
                filename = "SP_AddIn_List";
            }
            else if (cmdName == Properties.Resources.Cmd_Ms_List_Title)
            {
                filename = "SP_AddIn_List";
            }
            else if (cmdName == Properties.Resources.Cmd_Sharepoint_Documents_MainButton_Title)
            {
                filename = "SP_AddIn_SharepointDocuments";
            }
            else if (cmdName == Properties.Resources.Cmd_Ms_Lists_MainButton_Title)
            {
                filename = "SP_AddIn_MicrosoftLists";
            }
            else if (cmdName == Properties.Resources.SendToSPRibbon_SendBtnTitle)
            {
                filename = "SP_AddIn_SharepointItems";
            }
            else if (cmdName == Properties.Resources.RibbonGroupSendTasksToName)
            {
                filename = "SP_AddIn_SharepointItems";
            }
            else if (cmdName == Properties.Resources.Cmd_Ms_List_Title_UnderSPLib)
            {
                filename = "SP_AddIn_List";
            }

            // An unmatched caption stays blank and gets no suffix, which is what GetCmdImagePath
            // tests for.
            if (!filename.IsBlank())
            {
               if (getLargeImage)
                {
                    filename += "_32.png";
                }
               else
                {
                    filename += "_16.png";
                }
            }

            return filename;
        }

        /// <summary>
        /// Fixed large image used for the control strip, appended to the images folder.
        /// </summary>
        public static string GetSpaiControlStripIcon()
        {
            return GetImagesDirectory() + "SP_AddIn_SharepointDocuments_32.png";
        }

        private static string getAddInAppDirName()
        {
            return c_addInAppDirName;
        }

        #endregion

        #region SharePoint Addin Utilities

        // Begin of utilities for custom atttributes and namespaces.
        public static bool HasMapAttrVal(Document map, MapAttrs mapAttr)
        {
            // A null map counts as having no value. Otherwise the attribute named after the
            // MapAttrs enum value is looked up in the add-in's attribute namespace.
            bool hasAttrVal = false;
            if (null != map )
            {
                hasAttrVal = HasMMAttrVal(map[MMUtils.SpaiAttrNameSpace], mapAttr.ToString());
            }
            return hasAttrVal;
        }

        /// <summary>
        /// A null map is silently ignored. SetMMAttrVal decides whether anything is actually
        /// written.
        /// </summary>
        public static void SetMapAttrVal(Document map, MapAttrs mapAttr, string attrVal)
        {
            if (null != map )
            {
                SetMMAttrVal(map[MMUtils.SpaiAttrNameSpace], mapAttr.ToString(), attrVal);
            }
        }

        /// <summary>
        /// Unlike HasMapAttrVal, this indexes the map directly, so the map must be non-null;
        /// GetSPAIMapPartGuids relies on it.
        /// </summary>
        public static string GetMapAttrVal(Document map, MapAttrs mapAttr)
        {
            return GetMMAttrVal(map[MMUtils.SpaiAttrNameSpace], mapAttr.ToString());
        }

        /// <summary>
        /// A null attribute set gives false, and any COM failure is logged and also yields false.
        /// </summary>
        public static bool HasMMAttrVal(CustomAttributes topicCustAttrs, string AttrName)
        {
            bool hasAttrVal = false ;
            try
            {
                if (null != topicCustAttrs)
                {
                    hasAttrVal = topicCustAttrs.HasAttribute(AttrName);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
            }
            return hasAttrVal;
        }

        /// <summary>
        /// Writes only when the new value is non-empty or an existing value is non-empty. This way
        /// an empty value can clear a stored one but never creates an empty attribute where none
        /// existed, e.g. saving an empty GUID list on a fresh map writes nothing.
        /// </summary>
        public static void SetMMAttrVal(CustomAttributes topicCustAttrs, string AttrName, string AttrVal)
        {
            try
            {
                if (null != topicCustAttrs)
                {
                    if (!string.IsNullOrEmpty(AttrVal) || !string.IsNullOrEmpty(GetMMAttrVal(topicCustAttrs, AttrName)))
                    {
                        topicCustAttrs.SetAttributeValue(AttrName, AttrVal);
                    }
                }

           }
            catch (Exception ex)
            {
                Logging.LogException(ex);
            }
        }

        /// <summary>
        /// Returns an empty string for a null attribute set or on a logged COM failure.
        /// </summary>
        public static string GetMMAttrVal(CustomAttributes topicCustomAttrs, string AttrName)
        {
            string attrVal = string.Empty;
            try
            {
                if (null != topicCustomAttrs)
                {
                   attrVal = topicCustomAttrs.GetAttributeValue(AttrName);
                   // List and view IDs are passed through SPUtils.NormalizeId so that callers
                   // compare them in a single form, whatever form they were stored in.
                   if ((AttrName == MMTopic.TopicAttrs.ListID.ToString()) || 
                        (AttrName == MMTopic.TopicAttrs.SPViewID.ToString()))
                   {
                       attrVal = SPUtils.NormalizeId(attrVal);
                   }
                }    
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
            }
            return attrVal;
        }
        // End of utilities for custom atttributes and namespaces.


        #region Topic Find utility methods

        public delegate string GetTopicPropertyCallback(Topic aTopic);

        /// <summary>
        /// Lets FindTopic compare topics by different keys: text, GUID or grouping definition. The
        /// string overload is what the finders call with their search value.
        /// </summary>
        public interface ITopicComparer
        {
            bool Equals(Topic Topic1, Topic Topic2);
            bool Equals(Topic Topic1, string value);
        }

        /// <summary>
        /// Compares topic text with exact, case-sensitive string equality.
        /// </summary>
        public class TopicTextComparer : ITopicComparer
        {
            public bool Equals(Topic Topic1, Topic Topic2)
            {
                return Topic1.Text == Topic2.Text;
            }

            public bool Equals(Topic Topic1, string value)
            {
                return Topic1.Text == value;
            }

        }

        /// <summary>
        /// Compares topic GUID strings exactly.
        /// </summary>
        public class GuidComparer : ITopicComparer
        {

            public bool Equals(Topic Topic1, Topic Topic2)
            {
                return Topic1.Guid == Topic2.Guid; 
            }

            public bool Equals(Topic Topic1, string value)
            {
                return Topic1.Guid == value;
            }

        }

        /// <summary>
        /// Compares the GroupingDefinition topic attribute. Two topics without the attribute
        /// compare equal, since both read back as the same empty value.
        /// </summary>
        public class GroupingDefinitionComparer : ITopicComparer
        {
            #region ITopicComparer Members

            public bool Equals(Topic Topic1, Topic Topic2)
            {
                String value1 = MMHelpers.MMTopic.GetTopicAttrVal(Topic1, MMTopic.TopicAttrs.GroupingDefinition);
                String value2 = MMHelpers.MMTopic.GetTopicAttrVal(Topic2, MMTopic.TopicAttrs.GroupingDefinition);

                return value1 == value2;
            }

            public bool Equals(Topic Topic1, string value)
            {
                return MMHelpers.MMTopic.GetTopicAttrVal(Topic1, MMTopic.TopicAttrs.GroupingDefinition) == value;
            }

            #endregion
        }

        /// <summary>
        /// Find a MindManager topic using a topic comparer.
        /// </summary>
        /// <param name="map"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static Topic FindTopic(IDocument map, string value, ITopicComparer topicComparer)
        {
            Topics topics    = null;

            try
            {
                // The central topic itself is never compared, only what lies below it. Floating
                // topics are searched only when nothing is found under the central topic, and
                // likewise a floating topic itself is not compared.
                Topic centralTopic = FindTopic(map.CentralTopic, value, topicComparer);
                if (null == centralTopic)
                {
                    Topic floatingTopic = null;
                    // Floating topics are tried in collection order, and the first one whose
                    // subtree holds a match ends the loop.
                    foreach (Topic topic in map.AllFloatingTopics)
                    {
                        floatingTopic = topic;
                        centralTopic = FindTopic(floatingTopic, value, topicComparer);
                        if (null != centralTopic)
                        {
                            // If the match is the floating topic's own reference, it is kept. If
                            // the match is deeper, the floating topic's reference is released and
                            // only the match is returned.
                            if (centralTopic.Guid == floatingTopic.Guid)
                            {
                                break;
                            }
                            else
                            {
                                ComUtilities.Release(topic);
                                floatingTopic = null;
                                break;
                            }
                        }
                    }
                }
                return centralTopic;
            }
            finally
            {
                ComUtilities.Release(topics);
                topics = null;
            }
        }

        /// <summary>
        /// Short form used by the other finders: the parent itself is excluded and the search
        /// recurses through every descendant.
        /// </summary>
        public static Topic FindTopic(Topic parTopic, string value, ITopicComparer topicComparer)
        {
            return FindTopic(parTopic, value, false, false, topicComparer);
        }

        public static Topic FindTopic(Topic parTopic, string value, bool searchAllDescendents, bool includeParentInSearch, ITopicComparer topicComparer)
        {
            Topic foundTopic = null;
            Topic ChildTopic = null;

            // The sub-topic collection is a COM object that the finally block releases whatever
            // path the search takes.
            Topics topics = parTopic.AllSubTopics;
            try
            {
                // The parent is tested only when includeParentInSearch is set; when it matches,
                // its subtree is not searched.
                if (includeParentInSearch && topicComparer.Equals(parTopic, value))
                {
                    foundTopic = parTopic;
                }
                else
                {
                    // Depth first, in sibling order: each child is compared, and if it does not
                    // match, its whole subtree is searched before the next sibling is tried.
                    foreach (object child in topics)
                    {
                        ChildTopic = child as Topic;
                        if (null != ChildTopic)
                        {
                            if (topicComparer.Equals(ChildTopic, value))
                            {

                                foundTopic = ChildTopic;
                            }
                            else
                            {
                                foundTopic = FindTopic(ChildTopic, value, topicComparer);
                            }

                        }


                        // When the match came from deeper down, the direct child's reference is
                        // released so that only the matched topic stays alive for the caller.
                        if (foundTopic != null)
                        {
                            if (foundTopic.Guid == ChildTopic.Guid)
                            {
                                break;
                            }
                            else
                            {
                                ComUtilities.Release(ChildTopic);
                                ChildTopic = null;
                                break;
                            }
                        }

                    }
                }

                return foundTopic; 
            }
            finally
            {
                ComUtilities.Release(topics);
                topics = null;
            }
        }

        /// <summary>
        /// Find a MindManager topic using a callback to a search function.
        /// </summary>
        /// <returns></returns>
        public static Topic FindTopicByValue(Topic parTopic, string testValue, GetTopicPropertyCallback getValue, bool excludeSPAIMapParts)
        {
            // Recursive form of the callback search.
            return FindTopicByValue(parTopic, testValue, getValue, excludeSPAIMapParts, true);
        }

        public static Topic FindTopicByValue(Topic parTopic, string testValue, GetTopicPropertyCallback getValue, bool excludeSPAIMapParts, bool recursive)
        {
            Topic foundTopic = null ;
            Topic aTopic     = null;
            Topics topics    = parTopic.AllSubTopics;

            try
            {
                // The parent is compared first, so a parent whose value equals testValue is
                // returned before any child is looked at. The callback must return non-null,
                // because Equals is called on its result.
                if (getValue(parTopic).Equals(testValue))
                {
                    foundTopic = parTopic;
                }
                else
                {
                    foreach (object topic in topics)
                    {
                        aTopic = (Topic) topic;
                        // When excludeSPAIMapParts is set, map part children and their whole
                        // subtrees are skipped, and foundTopic stays null for that child.
                        if (!excludeSPAIMapParts || (!MMHelpers.MMTopic.IsSPAIMapPart(aTopic)))
                        {
                            foundTopic = FindTopicByValue(aTopic, testValue, getValue, excludeSPAIMapParts, recursive);
                        }

                        // A match from a deeper level releases this child's reference. A match
                        // that is the child itself keeps it for the caller.
                        if (null != foundTopic)
                        {
                            // Release the new one and get out.
                            if (foundTopic.Guid != aTopic.Guid)
                            {
                                Elnerex.ComUtilities.Release(aTopic);
                                aTopic = null;
                            }
                            break;
                        }
                        // Children that did not lead to a match are released straight away, so a
                        // wide tree does not pile up COM references.
                        Elnerex.ComUtilities.Release(aTopic);
                        aTopic = null;
                    }
                }

                return foundTopic;
            }
            finally
            {
                Elnerex.ComUtilities.Release(topics);
                topics = null;
            }
        }

        #endregion

        /// <summary>
        /// Looks up the open map by its instance ID and then searches it by GUID. The map wrapper
        /// is disposed on exit, while the returned topic is a separate reference the caller owns.
        /// Failures are logged and give null.
        /// </summary>
        public static Topic FindTopicByGuid(string mapIdentifier, String topicGuid)
        {
            Topic topic = null ;
            try
            {
                using (ComObjectWrapper<Document> document = ComUtilities.CreateComObjectWrapper<Document>(GetMap(mapIdentifier)))
                {
                    if (document.Item?.IsValid == true)
                    {
                        topic = FindTopicByGuid(document.Item, topicGuid);
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
            }
            return topic;
        }


        /// <summary>
        /// A null map or an empty GUID returns null without asking the map. A found object that is
        /// not a Topic also comes back as null.
        /// </summary>
        public static Topic FindTopicByGuid(IDocument map, String topicGuid)
        {
            Topic topic = null;

            if (null != map && !String.IsNullOrEmpty(topicGuid))
            {
                topic = map.FindByGuid(topicGuid) as Topic;
            }

            return topic;
        }

        /// <summary>
        /// Searches the topic's own map; the document wrapper is released after the lookup.
        /// </summary>
        public static Topic FindTopicByGuid(Topic parTopic, String topicGuid)
        {
            using (var map = ComUtilities.CreateComObjectWrapper<Document>(parTopic.Document))
                return FindTopicByGuid(map.Item, topicGuid);
        }

        /// <summary>
        /// Finds an open map by instance ID, the same identifier GetMapIdentifier returns.
        /// </summary>
        public static Document GetMap(string mapIdentifier)
        {
            return MMAppContext.Instance.MMApp.FindDocumentByInstanceId(mapIdentifier);
        }

        public static string GetMapIdentifier(IDocument map)
        {
            return map.InstanceId;
        }

        /// <summary>
        /// Returns an empty string when the topic is null or its document is invalid, so
        /// TransactionManager callers always receive a string.
        /// </summary>
        internal static string GetMapIdentifierFromTopic(ITopic topic)
        {
            string mapIdentifier = string.Empty;
            using (var map = ComUtilities.CreateComObjectWrapper<Document>(topic?.Document))
                if (map?.Item?.IsValid == true)
                    mapIdentifier = GetMapIdentifier(map.Item);
            return mapIdentifier;
        }

        #region Map Utilities

        /// <summary>
        /// Resolves the topic's map and applies the map overload; the document wrapper is released
        /// afterwards.
        /// </summary>
        internal static bool IsMapEditable(ITopic topic)
        {
            using (var map = ComUtilities.CreateComObjectWrapper<Document>(topic.Document))
                return IsMapEditable(map.Item);
        }

        /// <summary>
        /// A map counts as editable only if it is non-null, the host reports it as editable, and
        /// its instance ID is not in the application's pending co-edit set.
        /// </summary>
        public static bool IsMapEditable(IDocument map)
        {
            return map != null
                && (map.IsEditable)
                && (!MMAppContext.Instance.PendingCoeditMaps.Contains(GetMapIdentifier(map)));
        }

        /// <summary>
        /// Same as IsMapEditable, but asks the host about a given contributor permission, which
        /// defaults to view.
        /// </summary>
        public static bool IsMapEditableFor(IDocument map, MmContributorPermissions permission = MmContributorPermissions.mmContributorPermissionsView)
        {
            return map != null
               && (map.IsEditableFor(permission))
               && (!MMAppContext.Instance.PendingCoeditMaps.Contains(GetMapIdentifier(map)));
        }

        public static bool IsMapEditableFor(ITopic topic, MmContributorPermissions permission = MmContributorPermissions.mmContributorPermissionsView)
        {
            using (var map = ComUtilities.CreateComObjectWrapper<Document>(topic.Document))
                return IsMapEditableFor(map.Item, permission);
        }

        /// <summary>
        /// Returns true for every input; the silent flag does not change the result.
        /// </summary>
        public static bool IsAddInEnabled(bool silent)
        {
            return true;
        }

        /// <summary>
        /// Recognizes the host's busy-dialog error by its message text. Any exception raised while
        /// reading the message, including a null exception, gives false.
        /// </summary>
        public static bool IsDialogOpenException(Exception ex)
        {
            try
            {
                return ex.Message.Contains("A dialog is currently open");
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Exact, case-sensitive match against six task-field display names. For example, "Due
        /// Date" returns true and "due date" returns false.
        /// </summary>
        public static bool IsTaskInfoProp(String MMPropName)
        {
            bool res = true;

            switch (MMPropName)
            {
                case "Start Date":
                    break;

                case "Complete":
                    break;

                case "% Complete":
                    break;

                case "Due Date":
                    break;

                case "Resources":
                    break;

                case "Priority":
                    break;

                default:
                    res = false;
                    break;
            }

            return res;
        }

        /// <summary>
        /// The task-field names plus Notes, Title, Attachments and the text-property type name; any
        /// other name returns false.
        /// </summary>
        public static bool IsBuiltInMMProp(String MMPropName)
        {
            bool res = true;

            switch (MMPropName)
            {
                case "Start Date":
                    break;

                case "Complete":
                    break;

                case "% Complete":
                    break;

                case "Due Date":
                    break;

                case "Resources":
                    break;

                case "Priority":
                    break;

                case "Notes":
                    break;

                case "Title":
                    break;

                case TopicUpdateTypeTextProperty :
                    break;

                case "Attachments":
                    break;

                default:
                    res = false;
                    break;
            }

            return res;

        }

        #endregion

        /// <summary>
        /// Compares resource lists regardless of order or delimiter. "Bob; Ann" and "Ann, Bob" both
        /// sort to Ann, Bob, so the result is false. Duplicates count, so "Ann; Ann" differs from
        /// "Ann".
        /// </summary>
        public static bool AreResourcesCollectionsDifferent(string resources1, string resources2)
        {
            IOrderedEnumerable<string> sortedParts1 = 
                SplitResources(resources1).OrderBy( r => r );
            IOrderedEnumerable<string> sortedParts2 = 
                SplitResources( resources2 ).OrderBy( r => r );

            return ! sortedParts1.SequenceEqual( sortedParts2 );
        }

        /// <summary>
        /// Membership test against the fixed set above.
        /// </summary>
        public static bool IsExclusiveTopicField( TopicField topicField )
        {
            return ExclusiveTopicFields.Contains( topicField ) ;
        }

        /// <summary>
        /// Orders topics for a refresh: ordinary topics come before map parts, and among ordinary
        /// topics a topic that lists another as an outgoing dependency, directly or through
        /// others, is placed before it; the rest go by dependency depth, then by title.
        /// </summary>
        public static List<Topic> SortTopicsForRefreshing( IEnumerable<Topic> topics )
        {
            // The list is sorted in place, so a copy is taken first and the caller's sequence is
            // left untouched.
            var unsortedTopics = topics.ToList();
            // Maps each topic GUID to its outgoing dependencies. Map parts get an empty list, so
            // they never constrain the order of the other topics.
            var depsDictionary = new Dictionary<String, List<Topic>>();

            foreach ( var mmTopic in unsortedTopics )
                if ( !MMHelpers.MMTopic.IsSPAIMapPart( mmTopic ) )
                    depsDictionary.Add( mmTopic.Guid, MMHelpers.MMTopic.GetOutgoingDependencies( mmTopic, true ) );
                else
                    depsDictionary.Add( mmTopic.Guid, new List<Topic>() );

            // Dependency depth gives every topic a fixed rank, so the order stays consistent
            // across all pairs; the pass count bounds the work when dependencies form a cycle.
            var depthByGuid = depsDictionary.Keys.ToDictionary( g => g, g => 0 );
            // Each pass pushes every dependency at least one level deeper than the topic that
            // lists it. Dependencies outside the input are ignored. For example, A lists B and B
            // lists C: after the passes the depths are A 0, B 1, C 2, so A sorts before C although
            // A does not list C.
            for ( int pass = 0; pass < unsortedTopics.Count; pass++ )
                foreach ( var entry in depsDictionary )
                    foreach ( var dep in entry.Value )
                        if ( depthByGuid.ContainsKey( dep.Guid ) && depthByGuid[dep.Guid] <= depthByGuid[entry.Key] )
                            depthByGuid[dep.Guid] = depthByGuid[entry.Key] + 1;

            // Comparer rules in order: ordinary topics before map parts; map parts by title; a
            // topic that directly lists the other comes first; otherwise smaller depth first; ties
            // by title.
            unsortedTopics.Sort( ( t1, t2 ) =>
            {
                int result = 0;

                bool t1IsListPart = MMHelpers.MMTopic.IsSPAIMapPart( t1 );
                bool t2IsListPart = MMHelpers.MMTopic.IsSPAIMapPart( t2 );

                // Two topics of different kinds are ordered by kind alone; for example a map part
                // compared to an ordinary topic always returns 1.
                if ( t1IsListPart != t2IsListPart )
                    result = ( t1IsListPart ? 1 : -1 );
                else if ( t1IsListPart )
                    result = MMHelpers.MMTopic.GetTopicTitle( t1 ).CompareTo( MMHelpers.MMTopic.GetTopicTitle( t2 ) );
                else if ( depsDictionary[t1.Guid].FirstOrDefault( t => t.Guid == t2.Guid ) != null )
                    result = -1;
                else if ( depsDictionary[t2.Guid].FirstOrDefault( t => t.Guid == t1.Guid ) != null )
                    result = 1;
                else if ( depthByGuid[t1.Guid] != depthByGuid[t2.Guid] )
                    result = depthByGuid[t1.Guid].CompareTo( depthByGuid[t2.Guid] );
                else
                    result = MMHelpers.MMTopic.GetTopicTitle( t1 ).CompareTo( MMHelpers.MMTopic.GetTopicTitle( t2 ) );

                return result;
            } );

            return unsortedTopics;
        }

        /// <summary>
        /// Semicolon takes priority as the delimiter. "Smith, Ann; Bob" splits on ';' into "Smith,
        /// Ann" and "Bob", while "Ann, Bob" splits on ','. Entries are trimmed and blanks dropped,
        /// and resources must be non-null.
        /// </summary>
        public static String[] SplitResources( String resources )
        {
            char delim = resources.IndexOf( ';' ) >= 0 ? ';' : ',';
            return
                resources
                    .Split( delim )
                    .Select( resource => resource?.Trim() )
                    .Where( resource => !String.IsNullOrEmpty( resource ) )
                    .ToArray();
        }

        /// <summary>
        /// Joins non-null names with "; ". A single name that contains a comma gets a trailing ';',
        /// so "Smith, Ann" becomes "Smith, Ann;" and SplitResources later splits it on ';' back
        /// into the one name instead of two.
        /// </summary>
        public static String JoinResources( String[] resources )
        {
            String[] validResources = resources.Where( resource => resource != null ).ToArray();
            String joinedValue = String.Join( "; ", validResources ).TrimEnd();

            // The trailing ';' is needed only for a single entry; with two or more entries the ";
            // " separator already makes SplitResources choose ';'.
            if ( validResources.Length == 1 && joinedValue.IndexOf( ',' ) >= 0 && ! joinedValue.EndsWith( ";" ) )
                joinedValue = joinedValue + ";";

            return joinedValue;
        }

        

        #region SharePoint List Part MindPart Utilities

        /// <summary>
        /// Builds a table mapping topic GUID to title for every synchronized or grouping topic
        /// under the parent, map part subtrees excluded.
        /// </summary>
        public static Hashtable CreateSPTopicLists(Topic parentTopic)
        {
            Hashtable TopicList = new Hashtable();

            PopulateSPTopicList(TopicList, parentTopic);

            return TopicList;
        }

        /// <summary>
        /// Only strings are stored in the table, so each enumerated topic can be released in the
        /// finally block whatever happens in the body.
        /// </summary>
        public static void PopulateSPTopicList(Hashtable spTopics, Topic parentTopic)
        {
            using (var subTopics = ComUtilities.CreateComObjectWrapper<Topics>(parentTopic.AllSubTopics))
            {
                foreach (Topic topic in subTopics.Item)
                {
                    try
                    {
                        // A map part and everything below it are skipped. Other topics are
                        // recorded if synchronized or grouping, and are then searched in turn.
                        if (!MMHelpers.MMTopic.IsSPAIMapPart(topic))
                        {
                            if (MMHelpers.MMTopic.IsSynchronizedTopic(topic) || MMHelpers.MMTopic.IsGroupingTopic(topic))
                            {
                                // A GUID already in the table keeps its first title; Hashtable.Add
                                // would throw on a duplicate key.
                                if (!spTopics.ContainsKey(topic.Guid))
                                    spTopics.Add(topic.Guid, MMHelpers.MMTopic.GetTopicTitle(topic));
                            }

                            PopulateSPTopicList(spTopics, topic);
                        }
                    }
                    finally
                    {
                        ComUtilities.Release(topic);
                    }
                }
            }
        }

        /// <summary>
        /// Stops at the first synchronized or grouping topic found at any depth, skipping map part
        /// subtrees. Each child is released in the finally block, including the one that triggered
        /// the break.
        /// </summary>
        public static bool HasSPTopics(Topic parentTopic)
        {
            bool found = false;

            using (var subtopics = ComUtilities.CreateComObjectWrapper<Topics>(parentTopic.AllSubTopics))
            {
                foreach (Topic topic in subtopics.Item)
                {
                    try
                    {
                        if (!MMHelpers.MMTopic.IsSPAIMapPart(topic))
                        {
                            if (MMHelpers.MMTopic.IsSynchronizedTopic(topic) || MMHelpers.MMTopic.IsGroupingTopic(topic) || HasSPTopics(topic))
                            {
                                found = true;
                                break;
                            }
                        }
                    }
                    finally
                    {
                        ComUtilities.Release(topic);
                    }
                }
            }

            return found;
        }

        #endregion

        #region SharePoint List Part Utility Methods

        /// <summary>
        /// Returns true only when the query dialog was accepted and the definition was stored on
        /// the topic. Any other path, including an unreadable definition or a non-list type,
        /// returns false.
        /// </summary>
        public static bool EditSPAIMapPart(Topic spaiMapPart, bool firstTimeEdit)
        {
            bool cancel = false;

            // IsAddInEnabled currently returns true, so this early exit is never taken.
            if ( ! IsAddInEnabled( false ) )
                return cancel;

            string listPartCaption = spaiMapPart.Text;
            try
            {
                SyncDefinition syncDef = GetSyncDefinition(spaiMapPart);
                if (null == syncDef)
                {
                    UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_EditMapPart,
                                         listPartCaption,
                                         Properties.Resources.ErrMsgDetails_CantGetMapPartDefinition));
                }
                else if (syncDef.SyncDefType == SyncDefinitionType.SharePointList)
                {
                    // EditQuery reports whether the dialog was accepted; syncDef is what gets
                    // stored afterwards.
                    cancel = EditQuery(syncDef);

                    if (cancel)
                    {
                        // The site connections property and title are refreshed only after a
                        // successful store; a failed store turns the result back to false.
                        if (SyncDefinition.StoreWithTopic(spaiMapPart, syncDef))
                        {
                            SetSiteConnectionsProperty(syncDef, spaiMapPart);
                        }
                        else
                        {
                            cancel = false;
                        }
                    }
                    // The first-refresh flag is set for list map parts whether or not the dialog
                    // was accepted.
                    MMHelpers.MMTopic.SetInFirstRefresh(spaiMapPart, firstTimeEdit);
                }
            }
            catch (Exception ex)
            {
                // A thrown exception always yields false, and the user sees the error text with
                // the map part's caption.
                cancel = false;
                ErrorHandling.HandleException(ex, Utils.StringFormat(Properties.Resources.ErrMsg_EditMapPart,
                                                     listPartCaption,
                                                     ex.Message),
                                  true);
            }
            return cancel;
        }

        /// <summary>
        /// Returns the stored definition's site connections, or null when there is no definition or
        /// reading it fails.
        /// </summary>
        public static SiteConnections.SPSiteConnections GetSPConnections(Topic spaiMapPart)
        {
            SiteConnections.SPSiteConnections res = null;
            SyncDefinition syncDef = null;
            try
            {
                syncDef = GetSyncDefinition(spaiMapPart);
                if (null != syncDef)
                {
                    res = syncDef.SiteConnections;
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex);
            }
            return res;
        }

        /// <summary>
        /// False when there is no definition or reading it fails.
        /// </summary>
        public static bool GetIncludeSubSites(Topic spaiMapPart)
        {
           SyncDefinition syncDef = null;
           bool res = false;
           try
           {
                syncDef = GetSyncDefinition(spaiMapPart);
                if (null != syncDef)
                {
                    res = syncDef.IncludeSubSites;
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex);
            }
            return res;
        }

        /// <summary>
        /// Reads the definition stored on the map part. When none is stored and allowCreate is set,
        /// a fresh one is made for the type found in the map part attribute. Exceptions are
        /// reported and leave null.
        /// </summary>
        public static SyncDefinition GetSyncDefinition(Topic spaiMapPart, bool allowCreate = true)
        {
            SyncDefinition syncDef = null;
            string spaiMapPartCaption = "Undefined";
            try
            {
                spaiMapPartCaption = MMHelpers.MMTopic.GetTopicTitle(spaiMapPart);

                syncDef = SyncDefinition.ReadSyncDefinition(spaiMapPart);

                // With allowCreate false, a map part with nothing stored gives null instead of an
                // empty default. FindSyncDefinition relies on this to tell the two cases apart.
                if (null == syncDef && allowCreate)
                {
                    syncDef = new SyncDefinition(MMUtils.GetMapPartType(spaiMapPart));
                }
            }
            catch (Exception ex)
            {
                ErrorHandling.HandleException(ex,
                                  Utils.StringFormat(Properties.Resources.ErrMsg_EditMapPart,
                                                     spaiMapPartCaption,
                                                     ex.Message),
                                  true);
            }
            return syncDef;
        }

        /// <summary>
        /// Map parts use their own definition. Synchronized topics use the definition of the
        /// nearest map part above them. Other topics, and synchronized topics with no map part
        /// above them, give null. No default definition is ever created here.
        /// </summary>
        public static SyncDefinition FindSyncDefinition(Topic topic)
        {
            SyncDefinition syncDefinition = null ;

            if (MMHelpers.MMTopic.IsSPAIMapPart(topic))
            {
                syncDefinition = GetSyncDefinition(topic, false);
            }
            else if (MMHelpers.MMTopic.IsSynchronizedTopic(topic))
            {
                // The parent map part found by the upward walk is owned here and released when the
                // wrapper is disposed.
                using (var parTopic = ComUtilities.CreateComObjectWrapper<Topic>(GetParentSPAIMapPart(topic)))
                    if (parTopic.Item?.IsValid == true)
                        syncDefinition = GetSyncDefinition(parTopic.Item, false);
            }

            return syncDefinition;
        }

        public static List<SPFieldMapping> GetOrCreateMappings(List spList, Topic topic, IDocument document )
        {
            var syncDefinition = FindSyncDefinition( topic );
            return GetOrCreateMappings( spList, syncDefinition, document );
        }

        /// <summary>
        /// Stored mappings for the list win and are copied into a new list. Otherwise a default
        /// mapping is built from the list, the definition's view for that list (null without a
        /// definition) and the document.
        /// </summary>
        static public List<SPFieldMapping> GetOrCreateMappings( List spList, SyncDefinition syncDef, IDocument document )
        {
            IEnumerable<SPFieldMapping> mappings = syncDef?.GetFieldMappings( spList, true );

            // An empty stored mapping counts the same as none, so defaults are generated.
            if ( mappings != null && mappings.Any() )
                return new List<SPFieldMapping>( mappings );

            View view = syncDef?.FindView( spList );
            return Commands.MMSPTranslator.CreateDefaultMapping( spList, view, document );
        }

        /// <summary>
        /// Applies the same connections to each listed map part; every GUID is handled, and its
        /// errors reported, inside the single-topic overload.
        /// </summary>
        public static void UpdateStoredConnections(Document map, List<string> spaiGuids, SiteConnections.SPSiteConnections siteConnections)
        {
            try
            {
                foreach (String spaiGuid in spaiGuids)
                {
                    UpdateStoredConnections(map, spaiGuid, siteConnections);
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_StoringSiteConnections, ex.Message));
            }
        }

        /// <summary>
        /// Overwrites the map part's site connections, stores the definition on the topic, and
        /// refreshes its display property. The found topic is released in the finally block; a GUID
        /// that is not found does nothing.
        /// </summary>
        public static void UpdateStoredConnections(Document map, string topicGuid, SiteConnections.SPSiteConnections siteConnections)
        {
            Topic spaiMapPart = null;
            try
            {
                spaiMapPart = FindTopicByGuid(map, topicGuid);
                if (null != spaiMapPart)
                {
                    SyncDefinition syncDef = GetSyncDefinition(spaiMapPart);
                    // GetSyncDefinition may have created a fresh definition, so a map part without
                    // a stored definition gets one that holds only these connections.
                    syncDef.SiteConnections = siteConnections;
                    SyncDefinition.StoreWithTopic(spaiMapPart, syncDef);
                    SetSiteConnectionsProperty(syncDef, spaiMapPart);
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_StoringSiteConnections, ex.Message));
            }
            finally
            {
                ComUtilities.Release(spaiMapPart);
         
            }
        }

        /// <summary>
        /// Same pattern as UpdateStoredConnections, but for the include-sub-sites flag.
        /// </summary>
        public static void UpdateIncludeSubSites(Document map, List<string> spaiGuids, bool includeSubSites)
        {
            try
            {
                foreach (String spaiGuid in spaiGuids)
                {
                    UpdateIncludeSubSites(map, spaiGuid, includeSubSites);
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_StoringSiteConnections, ex.Message));
            }
        }

        /// <summary>
        /// Only the flag changes and is stored; unlike UpdateStoredConnections, the display
        /// property is not refreshed.
        /// </summary>
        public static void UpdateIncludeSubSites(Document map, string topicGuid, bool includeSubSites)
        {
            Topic spaiMapPart = null;
            try
            {
                spaiMapPart = FindTopicByGuid(map, topicGuid);
                if (null != spaiMapPart)
                {
                    SyncDefinition syncDef = GetSyncDefinition(spaiMapPart);
                    syncDef.IncludeSubSites = includeSubSites;
                    SyncDefinition.StoreWithTopic(spaiMapPart, syncDef);
                }
            }
            catch (Exception ex)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_StoringSiteConnections, ex.Message));
            }
            finally
            {
                ComUtilities.Release(spaiMapPart);
            }
        }

        /// <summary>
        /// Opens the import window for a new query and returns its selected definition. Cancelling,
        /// or accepting with no selection, gives null.
        /// </summary>
        public static SyncDefinition CreateQuery(UI_Components.View_Models.QueryFilterType filterType)
        {

            SyncDefinition res = null;
            var mmApp = MMAppContext.Instance.MMApp;

            // The synchronization context is set before the WPF window is created, so the window's
            // asynchronous work has a context to run on.
            RestSyncronizationContext.SetSynchronizationContext();
          
            using (var activeDocumentWrapper = ComUtilities.CreateComObjectWrapper(mmApp.ActiveDocument))
            using (var mapWindowWrapper = ComUtilities.CreateComObjectWrapper(activeDocumentWrapper.IsValid ? activeDocumentWrapper.Item.Window : null))
            {
                // The dialog is owned by the active map's window when there is one, and by the
                // main application window otherwise.
                var windowPointer = new IntPtr(mapWindowWrapper.IsValid ? mapWindowWrapper.Item.hWnd : mmApp.hWnd);
                var importWindow = new ImportWindow(filterType, windowPointer);

                if (importWindow.ShowDialog() == true)
                {
                    // The null-conditional covers an accepted dialog that has no selected query.
                    res = importWindow.ViewModel.SelectedQuery?.SyncDefinition;
                }
            }


            return res;
        }

        /// <summary>
        /// Opens the import window on an existing definition and returns true only when the dialog
        /// result is true; a false or null result counts as cancelled.
        /// </summary>
        public static bool EditQuery(SyncDefinition syncDef)
        {
            bool res = false;
            var mmApp = MMAppContext.Instance.MMApp;
            RestSyncronizationContext.SetSynchronizationContext();
            using (var activeDocumentWrapper = ComUtilities.CreateComObjectWrapper(mmApp.ActiveDocument))
            using (var mapWindowWrapper = ComUtilities.CreateComObjectWrapper(activeDocumentWrapper.IsValid ? activeDocumentWrapper.Item.Window : null))
            {
                var windowPointer = new IntPtr(mapWindowWrapper.IsValid ? mapWindowWrapper.Item.hWnd : mmApp.hWnd);
                var importWindow = new ImportWindow(syncDef, windowPointer);
                res = importWindow.ShowDialog() == true;
            }
            return res;
        }

        #endregion
  
        /// <summary>
        /// Sends the selected topics to a chosen list or library. Returns true when the send dialog
        /// was accepted, false otherwise, including when nothing is selected. The selected topics
        /// are released on exit, so callers cannot reuse them.
        /// </summary>
        internal static bool SendTopicsToSharePoint(bool useMsListsIcon = true)
        {
            bool cancel = false;

            // The target types offered in the send dialog: Lists and tasks lists, document
            // libraries and document lists.
            var connectors = new List<List.ListTypes>();
            connectors.Add(List.ListTypes.msListsList);
            connectors.Add(List.ListTypes.msTasksList);

            connectors.Add(List.ListTypes.spDocumentLibrary);
            connectors.Add(List.ListTypes.spDocumentList);

            var selectedTopics = GetSelectedTopics();

            // An empty selection returns before any dialog appears. The finally block is not
            // reached, which is fine because the list holds no references.
            if (selectedTopics.Count == 0)
                return false;

            try
            {
                RestSyncronizationContext.SetSynchronizationContext();
                var importWindow = new SendTopicsWindow(connectors, Utils.ParentWindow?.Handle ?? IntPtr.Zero, useMsListsIcon);

                cancel = (importWindow.ShowDialog() == true);

                if (cancel)
                {
                    var listItemType = importWindow.ViewModel.CurrentList.CurrentList;
                    bool includeSubTopics = importWindow.ViewModel.IncludeSubTopics;
                    // Dialog choices are turned into field mappings that pair each SharePoint
                    // field's internal and display name with a topic field.
                    var fieldMappings = importWindow.ViewModel.SelectedFieldMappings.Select(fm => new SPFieldMapping
                        { InternalName = fm.SharePointFieldInternalName, DisplayName = fm.SharePointFieldName, TopicField = fm.MindManagerField }).ToList();
                    var errors = new CommandErrors();


                    // The map is taken from the first selected topic; every selected topic is
                    // assumed to sit in that same map.
                    using (var map = ComUtilities.CreateComObjectWrapper(selectedTopics[0].Document))
                    using (Commands.SPAddQueue commandQueue = new Commands.SPAddQueue($"AddQueue{DateTime.Now.Ticks}", string.Empty, ref errors))
                    {

                        // A feedback event marks the start of the send, before any topic is
                        // queued.
                        FeedbackManagerWrapper.SendEvent(map.Item, EmjFeedbackAction.SendToSelected);

                        foreach (var selectedTopic in selectedTopics)
                        {
                            Utils.DebugWriteLine("SEND " + MMHelpers.MMTopic.GetTopicTitle(selectedTopic));
                            commandQueue.AddToSendQueue(selectedTopic, includeSubTopics, listItemType, fieldMappings);
                        }

                        // Declared first and assigned afterwards, so the lambda can refer to
                        // itself and unsubscribe.
                        Commands.ExecutionFinishedEventHandler sendFinishedHandler = null;

                        sendFinishedHandler = (sender) =>
                        {

                            var sendTopicsCmd = sender as Commands.SPCommand;
                            if (sendTopicsCmd != null)
                            {

                                // Unsubscribing on the first finish keeps a reused queue from
                                // reporting the same send twice.
                                sendTopicsCmd.ExecutionFinished -= sendFinishedHandler;

                                // Reports success or failure from the command's result, but only
                                // if the map is still valid when the command finishes.
                                EmjFeedbackAction action = sendTopicsCmd.Success ? EmjFeedbackAction.SendToSucceded : EmjFeedbackAction.SendToFailed;

                                if (map.Item.IsValid)
                                {
                                    FeedbackManagerWrapper.SendEvent(map.Item, action);
                                }
                            }
                        };
                        // Subscribed before the progress window opens, so completion during the
                        // modal dialog is still seen.
                        commandQueue.ExecutionFinished += sendFinishedHandler;

                        using (var sendTopicsProgressViewModel = new SendTopicsProgressViewModel(commandQueue))
                        {

                            var progressWindow = new ProgressWindow(sendTopicsProgressViewModel, Utils.ParentWindow?.Handle ?? IntPtr.Zero);

                            // A missing or bad icon file leaves the window's default icon in place
                            // instead of aborting the send.
                            try
                            {
                                string cmdImagePath = GetCmdImagePath(useMsListsIcon? Properties.Resources.Cmd_Ms_Lists_MainButton_Title: Properties.Resources.Cmd_Sharepoint_Documents_MainButton_Title, true);
                                progressWindow.Icon = new System.Windows.Media.Imaging.BitmapImage(new Uri(cmdImagePath, UriKind.Absolute));
                            }
                            catch (Exception) { }

                            progressWindow.ShowDialog();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
            }
            finally
            {
                // Runs on every path after the empty check, including accepted, cancelled and
                // failed sends.
                selectedTopics.ForEach(selectedTopic => ComUtilities.Release(selectedTopic));
            }

            return cancel;
        }

        /// <summary>
        /// Builds a comma separated list of the display names of the site connections.
        /// </summary>
        /// <param name="syncDef"></param>
        /// <returns></returns>
        private static string createSiteConnectionList(SyncDefinition syncDef)
        {
            // Produces display names joined by ", ", e.g. "Site A, Site B". A null definition or
            // null connections gives an empty string.
            string delim = ", ";
            StringBuilder connectionList = new StringBuilder();

            if ( ( null != syncDef ) && ( null != syncDef.SiteConnections ) )
            {
                // Each name is followed by the delimiter, and the last delimiter is trimmed below;
                // with no connections there is nothing to trim.
                foreach (var connection in syncDef.SiteConnections.Items)
                {
                    connectionList.Append(connection.DisplayName + delim);
                }
                // Remove the extra ', ' that was added on the end.
                if (connectionList.Length >= delim.Length)
                    connectionList.Remove(connectionList.Length - delim.Length, delim.Length);
            }

            return connectionList.ToString();

       }

        /// <summary>
        /// Shows the definition's site connections in the map part's SPSiteConnections property
        /// (and its name as the title), in one undoable map transaction.
        /// </summary>
        public static void SetSiteConnectionsProperty(SyncDefinition syncDef, Topic topic)
        {
            // The setter object carries the topic and definition into the transaction callback,
            // and the map is identified by the topic's document.
            var setter = new SyncSetter(topic, syncDef);
            TransactionManager.Instance.PerformTransaction(GetMapIdentifierFromTopic(topic), setter.Execute,
                Properties.Resources.UndoCaption_StoreSharePointSettings, true);
        }

        /// <summary>
        /// Holds a topic and a definition so that its Execute method fits the transaction callback
        /// signature, which receives only a document.
        /// </summary>
        internal class SyncSetter
        {
            private SyncDefinition _syncDef;
            private Topic _topic;

            public SyncSetter(Topic topic, SyncDefinition syncDef)
            {
                _topic = topic;
                _syncDef = syncDef;
            }

            /// <summary>
            /// Invoked by TransactionManager inside the transaction; the passed document is not
            /// consulted.
            /// </summary>
            public void Execute(IDocument doc)
            {
                setSiteConnectionsProperty(_syncDef, _topic);
            }

            private bool setSiteConnectionsProperty(SyncDefinition syncDef, Topic topic)
            {
                string topicCaption = topic.Text;
                bool success = true;
                try
                {
                    string connectionList = MMUtils.createSiteConnectionList(syncDef);
                    // Writes the joined connection names to the SPSiteConnections custom property
                    // first and then retitles the map part with the definition's display name. Any
                    // failure is reported with the map part's old caption.
                    topic.DataContainer.CustomProperties.SetCustomPropertyValue("SPSiteConnections", connectionList);
                    MMHelpers.MMTopic.SetTopicTitle(topic, syncDef.DisplayName, false, null);
                }
                catch (Exception ex)
                {
                    success = false;
                    ErrorHandling.HandleException(ex, Utils.StringFormat(Properties.Resources.ErrMsg_EditMapPart,
                                                         topicCaption,
                                                         ex.Message),
                                      true);
                }
                return success;
            }
        }

        public static string RibbonTabUri
        {
            get { return _addInRibbonUri; }
        }

        public static string BaseAddInUri
        {
            get { return _baseAddInUri; }
        }

        public static string BaseControlStripUri
        {
            get { return _controlStripUri; }
        }

        /// <summary>
        /// For example, the Error strip gives the control strip base URI followed by "//Error".
        /// </summary>
        public static string GetControlStripUri(SPControlStrip controlStripType )
        {
            return BaseControlStripUri + "//" + controlStripType.ToString();
        }

        /// <summary>
        /// Deletes the placeholder topic titled with the no-matches text, skipping map part
        /// subtrees. A match that is a business topic is kept. Because FindTopicByValue compares
        /// the parent first, a parent with that title is itself the match.
        /// </summary>
        public static void RemoveNoMatchesTopic(Topic parTopic)
        {
            Topic noMatchesTopic = null ;
            try
            {
                // The trailing false is passed as the recursive argument; the search still
                // descends through the non-map-part children.
                noMatchesTopic = FindTopicByValue(parTopic, Properties.Resources.TopicTitle_NoMatches, MMHelpers.MMTopic.GetTopicTitle, true, false);
                if ((noMatchesTopic != null) && !(MMHelpers.MMTopic.IsBusinessTopic(noMatchesTopic)))
                {
                    noMatchesTopic.Delete();
                }
            }
            finally
            {
                Elnerex.ComUtilities.Release(noMatchesTopic);
            }
        }

        /// <summary>
        /// Adds the no-matches placeholder under the parent only when none is found, using the same
        /// search as RemoveNoMatchesTopic. The reference to the found or new topic is always
        /// released.
        /// </summary>
        public static void AddNoMatchesTopic(Topic parTopic)
        {
            Topic noMatchesTopic = null ;

            try
            {
                noMatchesTopic = FindTopicByValue(parTopic, Properties.Resources.TopicTitle_NoMatches, MMHelpers.MMTopic.GetTopicTitle, true, false);
                if (noMatchesTopic == null)
                {
                    // Floating flowchart-style parents have their growth direction changed first,
                    // so the new sub-topic is added in map layout.
                    EnsureNotFlowchart(parTopic);
                    noMatchesTopic = parTopic.AddSubTopic(Properties.Resources.TopicTitle_NoMatches);
                }
            }
            finally
            {
                Elnerex.ComUtilities.Release(noMatchesTopic);
            }
        }

        /// <summary>
        /// Obtain the user's selected topic.
        /// </summary>
        /// <returns></returns>
        public static Topic GetSelectedTopic()
        {
            // Null when there is no application, no active document or no primary topic. The
            // caller owns the returned reference.
            Topic topic = null;

            using (var document = ComUtilities.CreateComObjectWrapper<Document>(MMAppContext.Instance.MMApp?.ActiveDocument))
            {
                topic = GetSelectedTopic(document.Item);
            }
            
            return topic;
        }

        /// <summary>
        /// The primary topic of the document's selection; the selection wrapper is released, the
        /// topic is not.
        /// </summary>
        public static Topic GetSelectedTopic( Document document )
        {
            Topic topic = null;

            using (var selection = ComUtilities.CreateComObjectWrapper<Selection>(document?.Selection))
            {
                topic = selection.Item?.PrimaryTopic;
            }
            
            return topic;
        }

        /// <summary>
        /// Only topic objects are kept from the active document's selection. An active document is
        /// required, and the caller must release each returned topic, as SendTopicsToSharePoint
        /// does.
        /// </summary>
        public static List<Topic> GetSelectedTopics()
        {
            var selectedTopics = new List<Topic>();
            var mmApp = MMAppContext.Instance.MMApp;

            foreach (DocumentObject docObj in mmApp.ActiveDocument.Selection)
            {
                if (docObj.Type == MmDocumentObjectType.mmDocumentObjectTypeTopic )
                {
                    selectedTopics.Add( docObj as Topic );
                }
            }

            return selectedTopics;
        }

        /// <summary>
        /// The internal name is made property-safe and prefixed with the attribute namespace and a
        /// slash.
        /// </summary>
        public static String CreateCustomPropUri( String internalPropName )
        {
            return SpaiAttrNameSpace + "/" + MMCustomProperties.NameToSafePropName(internalPropName);
        }

        // Parses out the custom property name from its fully qualified URI.
        // Ex.: the name of '<SpaiAttrNameSpace>/Title' is 'Title'
        public static String CustomPropUriToName(String uri )
        {
            // The prefix test ignores case and requires at least one character after the
            // separator. Both the namespace alone and a non-matching URI give an empty string.
            return
                uri?.StartsWith( SpaiAttrNameSpace, StringComparison.OrdinalIgnoreCase ) == true && uri.Length > SpaiAttrNameSpace.Length + 1
                ? uri.Substring( SpaiAttrNameSpace.Length + 1 )
                : String.Empty;
        }

        /// <summary>
        /// Synchronized and grouping topics describe themselves through their own attributes. Any
        /// other topic borrows the context of the nearest map part at or above it, or, with none, a
        /// general context that allows every supported list type.
        /// </summary>
        public static asSPAIItem GetSPContext( Topic aTopic)
        {
            asSPAIItem spaiItem = null;

            // Only site, list, folder and item identifiers are copied; the item ID comes from the
            // ServerID attribute.
            if (MMHelpers.MMTopic.IsSynchronizedTopic(aTopic) || MMHelpers.MMTopic.IsGroupingTopic(aTopic))
            {
                spaiItem = new asSPAIItem();

                spaiItem.SiteURL    = MMHelpers.MMTopic.GetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.SiteURL);
                spaiItem.ListID     = MMHelpers.MMTopic.GetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ListID);
                spaiItem.FolderPath = MMHelpers.MMTopic.GetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.FolderPath);
                spaiItem.ItemID     = MMHelpers.MMTopic.GetTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ServerID);
            }
            else
            {
                // A map part is used as is; anything else is swapped for its nearest map part
                // ancestor, which may be null.
                if (!MMHelpers.MMTopic.IsSPAIMapPart(aTopic))
                {
                    aTopic = GetParentSPAIMapPart(aTopic);
                }
                if (aTopic != null)
                {
                    spaiItem = GetSPContextFromSPAIMapPart(aTopic);
                }
                else
                {
                    spaiItem = CreateGeneralSPContext();
                }
            }
            return spaiItem;
        }

        /// <summary>
        /// A context with no site or list chosen and nine list types allowed, used when a topic has
        /// no map part above it.
        /// </summary>
        public static asSPAIItem CreateGeneralSPContext()
        {
            asSPAIItem spaiItem = new asSPAIItem();

            // Add list types we can handle.
            spaiItem.AvailableTypes = new List<List.ListTypes>();

            spaiItem.AvailableTypes.Add(List.ListTypes.spContacts);
            spaiItem.AvailableTypes.Add(List.ListTypes.spEvents);
            spaiItem.AvailableTypes.Add(List.ListTypes.spAnnouncements);
            spaiItem.AvailableTypes.Add(List.ListTypes.spIssues);
            spaiItem.AvailableTypes.Add(List.ListTypes.spLinks);
            spaiItem.AvailableTypes.Add(List.ListTypes.msTasksList);
            spaiItem.AvailableTypes.Add(List.ListTypes.msListsList);
            spaiItem.AvailableTypes.Add(List.ListTypes.spDocumentLibrary);
            spaiItem.AvailableTypes.Add(List.ListTypes.spDocumentList);

            return spaiItem;
        }

        /// <summary>
        /// Fills a context from the map part's stored definition. Site, list and list type are
        /// preset only when exactly one choice exists. Errors are logged and return whatever was
        /// filled so far.
        /// </summary>
        public static asSPAIItem GetSPContextFromSPAIMapPart(Topic spaiMapPart)
        {
            // Custom attributes for a new object need to be initialized
            // before they are used.
            asSPAIItem spaiItem = new asSPAIItem();
            try
            {
                SyncDefinition syncDef = GetSyncDefinition(spaiMapPart);

                if (null != syncDef)
                {
                    // Pass in the URLs of all sites that this map part can connect to.
                    foreach (var connection in syncDef.SiteConnections.Items)
                    {
                        // Connections that share a site URL are listed once, so two connections to
                        // one site still count as a single choice.
                        if (!spaiItem.AvailableSiteUrls.Contains(connection.SiteUrl))
                        {
                            spaiItem.AvailableSiteUrls.Add(connection.SiteUrl);
                        }
                    }

                    // With exactly one distinct site, it becomes the preselected site.
                    if (1 == spaiItem.AvailableSiteUrls.Count)
                    {
                        spaiItem.SiteURL = spaiItem.AvailableSiteUrls[0];
                    }

                    // Get the configurations for all of the lists this view can send to.
                    if (null != syncDef.SiteListViews)
                    {
                        spaiItem.SiteListViews = syncDef.SiteListViews;
                    }
                    
                    // Pass in defaults if the
                    // there is a limited number of choices available.
                    if (1 == spaiItem.SiteListViews.Count)
                    {
                        // A single list view preselects its list, e.g. one configured list means
                        // the list ID is filled in and the user is not asked to pick.
                        spaiItem.ListID = spaiItem.SiteListViews[0].ListID;
                    }

                    if (null != syncDef.ObjectTypes)
                    {
                        foreach (List.ListTypes listType in syncDef.ObjectTypes)
                        {
                            spaiItem.AvailableTypes.Add(listType);
                        }
                        // If map part has only a single list and object type, 
                        // then prevent the user from choosing to change it.
                        if ((1 == spaiItem.AvailableTypes.Count) ) 
                        {
                            // Only when the definition contributes exactly one type and the
                            // context held none before does the count equal 1 and lock in the
                            // type.
                            spaiItem.ListType = spaiItem.AvailableTypes[0];
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error getting SharePoint Context From Map part.");
            }

            return spaiItem;
        }

        /// <summary>
        /// Reads the type attribute from the map part namespace. A blank or unparsable value gives
        /// SyncDefinitionType.None, which GetSyncDefinition then passes to the new definition.
        /// </summary>
        public static SyncDefinitionType GetMapPartType(Topic aTopic)
        {
            SyncDefinitionType mapPartType = SyncDefinitionType.None;

            using (var customAttributs = ComUtilities.CreateComObjectWrapper<CustomAttributes>(aTopic[SpaiMapPartNameSpace]))
            {
                mapPartType = StringToMapPartType(customAttributs.Item.GetAttributeValue(PropMapPartType));
            }

            return mapPartType;
        }

        /// <summary>
        /// Walks up parents until a map part is found, returning it for the caller to own. Parents
        /// passed over are released on the way. For example, item under folder under map part: the
        /// folder is released and the map part returned. Reaching the root gives null.
        /// </summary>
        public static Topic GetParentSPAIMapPart(Topic aTopic)
        {
            Topic spaiMapPart = null;
            Topic parent      = null;

            bool releaseParent = false;
            try
            {
                // The topic passed in is only read and is never released here.
                parent = aTopic.ParentTopic;
                if (null != parent)
                {
                    if (MMHelpers.MMTopic.IsSPAIMapPart(parent))
                    {
                        releaseParent = false;
                        spaiMapPart = parent;
                    }
                    else
                    {
                        // This parent is not a map part, so it is released once the recursive call
                        // has finished with it.
                        releaseParent = true;
                        spaiMapPart = GetParentSPAIMapPart(parent);
                    }
                }
            }
            finally
            {
                if (releaseParent)
                {
                    Elnerex.ComUtilities.Release(parent);
                }
                parent = null;
            }

            return spaiMapPart;
        }

        /// <summary>
        /// Parses ignoring case, so "mstaskslist" matches msTasksList. A blank string gives
        /// undefined without logging, and a failed parse is logged and also gives undefined.
        /// </summary>
        public static List.ListTypes StringToListType(string listPartType)
        {
            var output = List.ListTypes.undefined;

            try
            {
                if (! listPartType.IsBlank())
                {
                    output = (List.ListTypes)Enum.Parse(typeof(List.ListTypes), listPartType, true);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "The listPartType string value = '" + listPartType + "' does not resolve into a valid listPartType enum value");
                output = List.ListTypes.undefined;
            }

            return output;
        }

        /// <summary>
        /// Same rules as StringToListType, with None as the fallback.
        /// </summary>
        public static SyncDefinitionType StringToMapPartType(string mapPartType)
        {
            SyncDefinitionType output = SyncDefinitionType.None;

            try
            {
                if ( ! mapPartType.IsBlank() )
                {
                    output = (SyncDefinitionType)Enum.Parse(typeof(SyncDefinitionType), mapPartType, true);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "The mapPartType string value = '" + mapPartType + "' does not resolve into a valid mapPartType enum value");
                output = SyncDefinitionType.None;
            }

            return output;
        }

        /// <summary>
        /// Topics without data container properties return at once; otherwise every custom
        /// property's read-only flag is set to the given state.
        /// </summary>
        public static void SetCustomPropertiesReadOnly( Topic topic, bool readOnly )
        {
            if ( !MMCustomProperties.HasDataContainerProperties( topic ) )
                return;

            using (var dataContainer = ComUtilities.CreateComObjectWrapper<DataContainer>(topic.DataContainer))
            using (var customProperties = ComUtilities.CreateComObjectWrapper(dataContainer.Item.CustomProperties))
            using (var customPropCollection = ComUtilities.CreateComObjectWrapper(customProperties.Item.CustomPropertyCollection))
            {
                // Each property object is released right after it is set, so a long collection
                // does not hold references.
                foreach (CustomProperty cp in customPropCollection.Item)
                {
                    cp.ReadOnly = readOnly;
                    ComUtilities.Release(cp);
                }
            }
        }

        /// <summary>
        /// Notes are always locked or unlocked. Task fields and the title change only for list
        /// types that are neither Lists nor custom lists. For example, a tasks list changes notes,
        /// title, and start, due, milestone, duration and effort, but not priority.
        /// </summary>
        public static void SetItemTopicReadOnlyState(Topic itemTopic, bool state, List.ListTypes listType)
        {
            try
            {
                using (var itemNotes = ComUtilities.CreateComObjectWrapper(itemTopic.Notes))
                {
                    itemNotes.Item.ReadOnly = state;
                }

                if (listType != List.ListTypes.msListsList && !List.IsCustomListType(listType))
                {
                    using (var itemTask = ComUtilities.CreateComObjectWrapper(itemTopic.Task))
                    {
                        // Tasks lists leave priority editable regardless of state.
                        if (listType != List.ListTypes.msTasksList)
                        {
                            itemTask.Item.PriorityReadOnly = state;
                        }
                        itemTask.Item.StartDateReadOnly = state;
                        itemTask.Item.DueDateReadOnly = state;
                        itemTask.Item.MilestoneReadOnly = state;
                        itemTask.Item.DurationReadOnly = state;
                        itemTask.Item.EffortReadOnly = state;
                    }

                    using (var itemTitle = ComUtilities.CreateComObjectWrapper(itemTopic.Title))
                    {
                        itemTitle.Item.ReadOnly = state;
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error setting topic enabled state.  Topic = " + MMHelpers.MMTopic.GetTopicTitle(itemTopic));
            }
        }

        /// <summary>
        /// Locks the title and every task field on a folder topic; nothing here unlocks them.
        /// </summary>
        public static void SetFolderTopicEnabledStates(Topic folderTopic)
        {
            using (var title = ComUtilities.CreateComObjectWrapper(folderTopic.Title))
            {
                title.Item.ReadOnly = true ;
            }

            using (var folderTask = ComUtilities.CreateComObjectWrapper(folderTopic.Task))
            {
                folderTask.Item.DueDateReadOnly = true;
                folderTask.Item.DurationReadOnly = true;
                folderTask.Item.ResourcesReadOnly = true;
                folderTask.Item.StartDateReadOnly = true;
                folderTask.Item.MilestoneReadOnly = true;
                folderTask.Item.EffortReadOnly = true;
                folderTask.Item.CompleteReadOnly = true;
                folderTask.Item.PriorityReadOnly = true;
            }
        }

        #region Activity Logging utilities

        /// <summary>
        /// The file name joins the month, day, hour, minute and second with no padding, so its
        /// length varies. Any failure is swallowed.
        /// </summary>
        public static void SaveXMLErrorLog()
        {
            try
            {
                SaveXMLLog(Properties.Settings.Default.LogFileDirectory +
                                              "\\SyncErrors" +
                                              System.DateTime.Now.Month.ToString() + System.DateTime.Now.Day.ToString() +
                                              System.DateTime.Now.Hour.ToString() + System.DateTime.Now.Minute.ToString() +
                                              System.DateTime.Now.Second.ToString() + ".xml", false);
            }
            catch
            {
                // Probably don't need to notify the user that we can't
                // write the error log.
            }
        }

        public static void SaveXMLLog()
        {
            SaveXMLLog(string.Empty, false);
        }

        /// <summary>
        /// Does nothing unless XML activity logging is enabled and a reporter exists.
        /// </summary>
        public static void SaveXMLLog(string filePath, bool reset)
        {
            if ((Properties.Settings.Default.LogActivityToXmlFile) &&
                (null != MMAppContext.Instance.XmlReporter))
            {
                // A blank path saves to the reporter's own location; otherwise to the given file.
                if (Utils.IsBlank(filePath))
                {
                    MMAppContext.Instance.XmlReporter.Save();
                }
                else
                {
                    MMAppContext.Instance.XmlReporter.Save(filePath);
                }
                // Reset runs only after a save, so the entries written are the ones cleared.
                if (reset)
                {
                    MMAppContext.Instance.XmlReporter.Reset();
                }
            }
        }

        #endregion

        #region Install Site Connections File
        // If there are no site connections file, then we need to copy the sample one over here.
        public static bool InstallSiteConnectionsFile()
        {
            // Returns true when nothing needed copying or the copy worked, and false after logging
            // when an exception is thrown. The destination folder is not created here.
            bool success = true;
            try
            {
                String connectionsFileSourcePathName = Path.Combine(MMUtils.GetPath(MMUtils.SPAIDirectory.SiteConnectionsSource), Properties.Settings.Default.SiteConnectionsFileName);
                String connectionsFileDestPathName = GetSiteConnectionsFilePath();
                // An existing connections file is never overwritten, so the user's connections
                // survive.
                if (!File.Exists(connectionsFileDestPathName))
                {
                    if (!File.Exists(connectionsFileSourcePathName))
                    {
                        connectionsFileSourcePathName = GetPath(SPAIDirectory.AppResources);
                    }
                    // If no source file is found, nothing is copied and the result is still true.
                    if (File.Exists(connectionsFileSourcePathName))
                    {
                        File.Copy(connectionsFileSourcePathName, connectionsFileDestPathName);
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error copying Site Connections file");
                success = false;
            }
            return success;
        }
        #endregion

        /// <summary>
        /// Spaces become underscores before the prefix is added, e.g. "Cmd Tasks" gives
        /// "SPC_Cmd_Tasks".
        /// </summary>
        public static string CreateCommandRegistryName(String cmdName)
        {
            cmdName = cmdName.Replace(" ", "_");
            return CmdRegistryPrefix + "_" + cmdName;
        }

        /// <summary>
        /// Strips accelerator ampersands. "&amp;File" gives "File", "A&amp;&amp;B" gives "A&amp;B",
        /// and a trailing '&amp;' is dropped. A name without '&amp;' comes back as the same string.
        /// </summary>
        internal static string CommandNameToCaption(string name)
        {
            if (name.IndexOf('&') == -1)
            {
                return name;
            }

            StringBuilder sb = new StringBuilder(name.Length - 1);

            // Each '&' is skipped and the character after it is copied literally; that is what
            // keeps the second '&' of a pair.
            for (int i = 0; i < name.Length; ++i)
			{
				if (name[i] != '&')
				{
					sb.Append(name[i]);
				}
				else
				{
					// The index moves past the '&'; if the '&' was the last character, nothing is
					// appended.
					++i;
					if (i <= name.Length - 1)
					{
						sb.Append(name[i]);
					}
				}
			}

			return sb.ToString();
        }

        /// <summary>
        /// Returns the selected topic's error details with leading whitespace removed. If those are
        /// blank and the topic shows the error variation, a generic message is used instead. The
        /// selected topic is released afterwards.
        /// </summary>
        public static string GetErrorDetailsForSelectedTopic()
        {
            string msg = string.Empty;
            Topic selectedTopic = null;

            try
            {
                selectedTopic = GetSelectedTopic();

                if (null != selectedTopic)
                {
                    msg = MMHelpers.MMTopic.GetErrorDetails(selectedTopic);
                }

                // The selected topic may be null here; GetTopicVariation receives it anyway when
                // msg is blank.
                if (( Utils.IsBlank( msg ) ) && ( SPMapPartVariation.Error == SPConnectorBusinessTopic.GetTopicVariation( selectedTopic ) ) )
                {
                    msg = Properties.Resources.ErrMsg_RetrieveTopicErrorInfo;
                }

                // Trim off the leading new lines.
                msg = msg.TrimStart();
            }
            finally
            {
                ComUtilities.Release(selectedTopic);
            }

            return msg;
        }

        /// <summary>
        /// Attribute names written under the add-in namespace on the map itself.
        /// </summary>
        public enum MapAttrs
        {
            ServerID,
            SPAIMapPartIDs
        }

        /// <summary>
        /// Bit flags for GetSPTopics: MapPart selects map parts, MapPartSub synchronized topics
        /// under a map part, Standalone synchronized topics outside one. Any has all four low bits
        /// set, so every flag test passes.
        /// </summary>
        [Flags]
        public enum MapSpTopicType : byte
        {
            MapPart = 1,
            MapPartSub = 2,
            Standalone = 4,
            AnyRoot = MapPart | Standalone,
            Any = 15
        }

        /// <summary>
        /// Folder kinds that GetPath resolves; its switch has a case for each of these values.
        /// </summary>
        public enum SPAIDirectory
        {
            AppResources,
            LocalUserDataPath,
            AppDataPath,
            GroupingFiles,
            GroupingFilesSource,
            Logging,
            SiteConnections,
            SiteConnectionsSource,
            FileTypeImages,
            ItemThumbnails
        }

        public enum SPControlStrip
        {
            Error
        }

        public enum SPMapPartVariation
        {
            None,
            Normal,
            Cancel,
            Error,
            Waiting,
            Busy,
            Deleted
        }

        /// <summary>
        /// Adds the GUID to the map's stored list if it is not already there, then rewrites the
        /// whole list.
        /// </summary>
        public static void AddSPAIMapPartGuid(Document map, String guid)
        {
            List<string> mapPartGuids = GetSPAIMapPartGuids(map);

            if (!mapPartGuids.Contains(guid))
            {
                mapPartGuids.Add(guid);
            }

            SetSPAIMapPartGuids(map, mapPartGuids);
        }

        /// <summary>
        /// Parses a qualified key and removes a GUID from the map's list. The first parsed part is
        /// used to look up the map, the second as the GUID to remove. Errors are logged, and the
        /// looked-up document is released.
        /// </summary>
        public static void RemoveMapPartFromSPAIList(string qualifiedTopicKey)
        {
            Document document = null;
            try
            {
                string strTopicKey   = string.Empty;
                string strMapGuid    = string.Empty;
                CommandErrors.SPOperation cmd = CommandErrors.SPOperation.Unknown;
                MMHelpers.MMTopic.ParseQualifiedTopicKey(qualifiedTopicKey, out strTopicKey, out strMapGuid, out cmd);

                document = GetMap(strTopicKey);
                RemoveMapPartFromSPAIList(document, strMapGuid);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error removing SPAI map part GUID from map.  qualifiedTopicKey = " + qualifiedTopicKey);
            }
            finally
            {
                ComUtilities.Release(document);
            }
        }

        /// <summary>
        /// Removing a GUID that is absent leaves the list unchanged but still rewrites it.
        /// </summary>
        public static void RemoveMapPartFromSPAIList(Document map, string guid)
        {
            List<string> mapPartGuids = GetSPAIMapPartGuids(map);
            if (mapPartGuids.Contains(guid))
            {
                mapPartGuids.Remove(guid);
            }
            SetSPAIMapPartGuids(map, mapPartGuids);
        }

        /// <summary>
        /// An empty removal list skips both the read and the write.
        /// </summary>
        public static void RemoveMapPartsFromSPAIList(Document map, List<string> guidsToRemove )
        {
            if (guidsToRemove.Count > 0)
            {
                List<string> mapPartGuids = GetSPAIMapPartGuids(map);
                foreach (string guid in guidsToRemove)
                {
                    if (mapPartGuids.Contains(guid))
                    {
                        mapPartGuids.Remove(guid);
                    }
                }
                SetSPAIMapPartGuids(map, mapPartGuids);
            }
        }

        /// <summary>
        /// The stored value uses newlines as separators. Splitting on each character of the newline
        /// with empty entries removed turns "g1\r\ng2\r\n" into g1 and g2. The map must be
        /// non-null.
        /// </summary>
        public static List<string> GetSPAIMapPartGuids(Document map)
        {
            String IDs = GetMapAttrVal(map, MapAttrs.SPAIMapPartIDs);
            string delim = Environment.NewLine.ToString();
            return new List<string>(IDs.Split(delim.ToCharArray(), StringSplitOptions.RemoveEmptyEntries));
        }

        /// <summary>
        /// Every GUID, including the last, is followed by a newline; an empty list stores an empty
        /// string, which SetMMAttrVal writes only to clear an existing value.
        /// </summary>
        public static void SetSPAIMapPartGuids(Document map, List<string> guids)
        {
            String IDs = string.Empty;
            string delim = Environment.NewLine.ToString();

            foreach (string guid in guids)
            {
                IDs += guid + delim;
            }
            SetMapAttrVal(map, MapAttrs.SPAIMapPartIDs, IDs);
        }

        /// <summary>
        /// Inserts the child topic as the first sub-topic of the parent topic.
        /// </summary>
        /// <param name="parentTopic"></param>
        /// <param name="childTopic"></param>
        public static void InsertTopicAsChild(Topic parentTopic, Topic childTopic)
        {
            // Index 0 places the child before any existing sub-topics; an invalid collection
            // leaves the tree unchanged.
            using (var allSubTopics = ComUtilities.CreateComObjectWrapper(parentTopic.AllSubTopics))
            {
                if (allSubTopics.Item.IsValid)
                {
                    allSubTopics.Item.Insert(childTopic, 0);
                }
            }
        }

        /// <summary>
        /// Adds a topic to the collection, passing the template path as the collection's Add
        /// argument.
        /// </summary>
        public static Topic AddTopic(ITopics topicCollection, string topicTemplatePath)
        {
            return topicCollection.Add(topicTemplatePath);
        }

        /// <summary>
        /// Floating topics with sub-topic-less growth are switched to right-map growth; other
        /// topics are left as they are.
        /// </summary>
        public static void EnsureNotFlowchart(Topic aTopic)
        {
            if ((aTopic.IsSubtopiclessGrowth) && (aTopic.IsFloatingTopic))
            {
                using (var subTopicsLayout = ComUtilities.CreateComObjectWrapper(aTopic.SubTopicsLayout))
                {
                    subTopicsLayout.Item.FloatingTopicGrowthDirection = MmFloatingTopicGrowthDirection.mmFloatingTopicGrowthDirectionRightMap;
                }
            }
        }

        public static void DeleteTopic(Topic aTopic)
        {
            aTopic.Delete();
        }

        /// <summary>
        /// Collects the children into a list first, so deleting does not change the live collection
        /// while it is being enumerated. Each child is then deleted and released.
        /// </summary>
        public static void DeleteTopicChildren(Topic aParentTopic)
        {
            var children = new List<Topic>();

            foreach (Topic aTopic in aParentTopic.AllSubTopics)
            {
                children.Add(aTopic);
            }

            foreach (Topic child in children)
            {
                DeleteTopic(child);
                ComUtilities.Release(child);
            }
        }

        /// <summary>
        /// Index 0 to 8 maps to priority 1 to 9, e.g. 2 gives priority 3. Any other index,
        /// including negatives, gives no priority.
        /// </summary>
        public static MmTaskPriority GetPriorityByIndex(int index)
        {
            MmTaskPriority priority = MmTaskPriority.mmTaskPriorityNone;
            switch (index)
            {
                case 0:
                    priority = MmTaskPriority.mmTaskPriority1;
                    break;

                case 1:
                    priority = MmTaskPriority.mmTaskPriority2;
                    break;

                case 2:
                    priority = MmTaskPriority.mmTaskPriority3;
                    break;

                case 3:
                    priority = MmTaskPriority.mmTaskPriority4;
                    break;

                case 4:
                    priority = MmTaskPriority.mmTaskPriority5;
                    break;

                case 5:
                    priority = MmTaskPriority.mmTaskPriority6;
                    break;

                case 6:
                    priority = MmTaskPriority.mmTaskPriority7;
                    break;

                case 7:
                    priority = MmTaskPriority.mmTaskPriority8;
                    break;

                case 8:
                    priority = MmTaskPriority.mmTaskPriority9;
                    break;
            }
            return priority;
        }

        /// <summary>
        /// The fixed value that the map treats as "no date"; IsMMDateNull compares against it
        /// exactly, time of day included.
        /// </summary>
        public static DateTime GetMMNullDate()
        {
            return new DateTime(1899, 12, 30, 0, 0, 0);
        }

        public static bool IsMMDateNull(DateTime dt)
        {
            return dt == GetMMNullDate();
        }

        public static int GetPriorityIndex(MmTaskPriority priority)
        {
            return (int)priority;
        }

        /// <summary>
        /// Failures are logged and not rethrown, so deleteGroupingFile keeps its success result.
        /// </summary>
        static private void deleteFile(string path)
        {
            try
            {
                File.Delete(path);
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Unable to delete '" + path + "'.");
            }
        }

        /// <summary>
        /// Checks each SyncDefinitionType in enum order and stops at the first failure.
        /// </summary>
        public static bool VerifyGroupingFiles()
        {
            bool success = true;

            Logging.Log("Verifying Grouping Files.");

            try
            {
                foreach (var mapPartType in Enum.GetValues(typeof(SyncDefinitionType)))
                {
                    if (!verifyGroupingFile((SyncDefinitionType)mapPartType))
                    {
                        success = false;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logging.LogException(ex);
            }

            return success;
        }

        /// <summary>
        /// Don't need the map part user directory since we're not giving users the option of
        /// changing them.
        /// </summary>
        /// <returns></returns>
        static private bool verifyGroupingFile(SyncDefinitionType mapPartType)
        {
            // None has no grouping file and counts as verified.
            if (SyncDefinitionType.None == mapPartType)
            {
                return true;
            }

            bool success = true;

            try
            {
                Logging.Log("Verifying grouping file '" + mapPartType.ToString() + "'.");

                String sourcePath = GetGroupingSourceFilePath(mapPartType);
                Logging.Log("Source path = '" + sourcePath + "'.");
                String destDir = MMUtils.GetPath(SPAIDirectory.GroupingFiles);
                String destPath = MMUtils.GetPreDefinedGroupingPath(mapPartType);
                Logging.Log("Desination path = '" + destPath + "'.");

                // An existing user copy is left in place, so edits to it are not overwritten; only
                // a missing file is copied.
                if (!File.Exists(destPath))
                {
                    if (! Directory.Exists(destDir))
                    {
                        Directory.CreateDirectory(destDir);
                    }

                    if (File.Exists(sourcePath))
                    {
                        // The copy is made writable, since a source file that is read-only would
                        // otherwise stay read-only in the user's folder.
                        Utils.CopyFile(sourcePath, destPath);
                        Utils.RemoveReadOnly(destPath);
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logging.LogException(ex, "Error verifying grouping file");
            }

            return success;
        }

        /// <summary>
        /// Removes the user's copy of each type's grouping file. Individual delete failures are
        /// only logged, so the result is false only if the loop itself throws.
        /// </summary>
        public static bool DeleteGroupingFiles()
        {
            bool success = true;

            Logging.Log("Verifying Grouping Files.");

            try
            {
                foreach (var mapPartType in Enum.GetValues(typeof(SyncDefinitionType)))
                {
                    deleteGroupingFile((SyncDefinitionType)mapPartType);
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logging.LogException(ex);
            }

            return success;
        }

        /// <summary>
        /// Deletes each file directly in the file-type images folder; subfolders and the folder
        /// itself remain. Any error is reported and a general message shown, and the result is
        /// false.
        /// </summary>
        public static bool DeleteFileTypeImagesDir()
        {
            Logging.Log("DeleteFileTypeImagesDir.");

            bool success = true;

            try
            {
                Logging.Log("Getting SharePoint map parts directory.");

                String installedMapPartsDir = MMUtils.GetPath(SPAIDirectory.FileTypeImages);

                Logging.Log("Map parts directory is " + installedMapPartsDir);

                // Delete the files in the Image directory.
                if (!Directory.Exists(installedMapPartsDir))
                {
                    Logging.Log("File Type images directory '" + installedMapPartsDir + "' does not exist.  No files to delete.");
                }
                else
                {
                    // Cached images are recreated on demand by GetFileTypeImagePath and
                    // GetFolderImagePath after this runs.
                    String[] filenames = Directory.GetFiles(installedMapPartsDir);
                    foreach (string filename in filenames)
                    {
                        File.Delete(filename);
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                ErrorHandling.HandleException(ex);
            }

            if (!success)
            {
                UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_UpdatingMapPartFilesGeneral, Utils.GetAppName()));
            }

            return success;
        }

        /// <summary>
        /// None is skipped. A missing file is not an error, and deletion failures are logged inside
        /// deleteFile.
        /// </summary>
        static private bool deleteGroupingFile(SyncDefinitionType mapPartType)
        {
            bool success = true;

            if (SyncDefinitionType.None != mapPartType)
            {
                try
                {
                    Logging.Log("Deleting grouping file '" + mapPartType.ToString() + "'.");

                    String destPath = MMUtils.GetPreDefinedGroupingPath(mapPartType);

                    if (File.Exists(destPath))
                    {
                        deleteFile(destPath);
                    }
                }
                catch (Exception ex)
                {
                    success = false;
                    Logging.LogException(ex, "Error deleting grouping file");
                }
            }

            return success;
        }

        /// <summary>
        /// The folder of the assembly holding this code, on which the resource and source paths are
        /// built.
        /// </summary>
        static private string getRunningAssemblyPath()
        {
            return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// Lowercase extensions without the leading dot; each call returns a new list.
        /// </summary>
        public static List<string> GetSupportedImageExtensions()
        {
            return new List<string> { "jpg", "jpeg", "gif", "bmp", "tif", "tiff", "png", "wmf", "emf" };
        }

        /// <summary>
        /// The long text comes first, then a newline, then the short text.
        /// </summary>
        public static void AssignCommandToolTips(Command aCommand, string shortTooltip, string longTooltip)
        {
            aCommand.ToolTip = longTooltip + "\n" + shortTooltip;
        }

        /// <summary>
        /// Two carriage returns separate the two long parts, then a newline precedes the short
        /// text.
        /// </summary>
        public static void AssignCommandToolTips(Command aCommand, string shortTooltip, string longTooltip1, string longTooltip2)
        {
            aCommand.ToolTip = longTooltip1 + "\r" + "\r" + longTooltip2 + "\n" + shortTooltip;
        }

        public static void AssignCommandCaption(Command aCommand, string name, string acceleratorKeys)
        {
            aCommand.Caption = name;
        }

        /// <summary>
        /// The caption and accelerator keys are split by a newline.
        /// </summary>
        public static void AssignRibbonCommandCaption(Command aCommand, string name, string acceleratorKeys)
        {
            aCommand.Caption = name + "\n" + acceleratorKeys;
        }

        /// <summary>
        /// Exact match against the four modification type names.
        /// </summary>
        public static bool IsBidirectionalModificationType(string modificationType)
        {
            return modificationType == MMUtils.TopicUpdateTypeTextProperty
                   ||
                   modificationType == MMUtils.TopicUpdateTypeTaskInfo
                   ||
                   modificationType == MMUtils.TopicTextLabels
                   ||
                   modificationType == MMUtils.TopicCustomProperty;
        }

        /// <summary>
        /// Based only on the map's stored GUID list, not on a scan of topics; a null map gives
        /// false.
        /// </summary>
        public static bool MapContainsSPMapParts(Document map)
        {
            bool spMapPartsExist = false;
            if (null == map)
            {
                spMapPartsExist = false;
            }
            else
            {
                // If Map part guids don't exist and no document info key exists the no parts.
                if ((GetSPAIMapPartGuids(map)).Count > 0)
                {
                    spMapPartsExist = true;
                }
            }

            return spMapPartsExist;
        }

        /// <summary>
        /// Returns all possible values for the provided markeer group.
        /// </summary>
        /// <param name="immGroup"></param>
        /// <returns></returns>
        public static HashSet<String> GetValuesForMapMarkerGroup( IMapMarkerGroup immGroup )
        {
            // Duplicate labels collapse into one entry in the set.
            HashSet<String> valueHashSet = new HashSet<String>() ;
 
            foreach (IMapMarker immMarker in immGroup)
            {
                valueHashSet.Add( immMarker.Label );
            }

            return valueHashSet;
        }

        #region Tags

        /// <summary>
        /// Creates or returns the identified map marker group.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="groupInfo"></param>
        /// <returns></returns>
        public static MapMarkerGroup GetTagGroup(Document document, MarkerGroupInfo groupInfo)
        {
            // Returns the matching group if one exists. Otherwise it creates a text-label group
            // with the display name and exclusivity, then tags it in the group's namespace so that
            // FindMarkerGroup can find it later.
            MapMarkerGroup markerGroup = FindMarkerGroup(document, groupInfo);

            if ( null == markerGroup )
            {
                using (var markerGroups = ComUtilities.CreateComObjectWrapper(document.MapMarkerGroups))
                {
                    markerGroup = document.MapMarkerGroups.AddTextLabelMarkerGroup(groupInfo.DisplayName);
                    markerGroup.MutuallyExclusive = groupInfo.MutuallyExclusive;
                }

                // Categories groups get the categories flag. Column groups get whichever of
                // internal name and column ID are non-empty.
                using (var mmAttributes = ComUtilities.CreateComObjectWrapper(markerGroup.GetAttributes(groupInfo.Uri)))
                {
                    if (groupInfo.IsCategories())
                    {
                        mmAttributes.Item.SetAttributeValue(c_categoriesAttribute, "true");
                    }
                    if (!string.IsNullOrEmpty(groupInfo.InternalName))
                    {
                        mmAttributes.Item.SetAttributeValue(AttributeInternalColumnName, groupInfo.InternalName);
                    }
                    if (!string.IsNullOrEmpty(groupInfo.ColumnId))
                    {
                        mmAttributes.Item.SetAttributeValue(AttributeColumnId, groupInfo.ColumnId);
                    }
                    // bool.ToString gives "True", so the stored value reads "True".
                    mmAttributes.Item.SetAttributeValue("Updatable", true.ToString());

                }
            }

            return markerGroup;
        }

        /// <summary>
        /// Gets the possible tag values for the SharePoint column and adds them to the tag group.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="column"></param>
        /// <param name="categories"></param>
        /// <returns></returns>
        public static IMapMarkerGroup BuildTagGroup( Document document, BaseColumn column, HashSet<String> categories )
        {
            // Returns null without touching the map when there are no categories; otherwise finds
            // or creates the group and adds the values.
            MapMarkerGroup markerGroup = null;

            if (categories.Any())
            {
                markerGroup = GetTagGroup(document, new MarkerGroupInfo(column, MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel));
                FillTags(markerGroup, categories);
            }

            return markerGroup ;
        }

        /// <summary>
        /// Null or empty input leaves the map unchanged; otherwise the categories group is found or
        /// created and filled.
        /// </summary>
        public static void BuildSPGeneralCategories(HashSet<String> categories, Document document)
        {
            if ( categories == null || !categories.Any() )
                return;

            using ( var category = ComUtilities.CreateComObjectWrapper( GetTagGroup( document, MarkerGroupInfo.CreateCategoriesGroupInfo() ) ) )
                FillTags( category.Item, categories );
        }

        /// <summary>
        /// Does nothing when the document is invalid or the map has no categories group.
        /// </summary>
        public static void ClearCategoryTags( Topic mmTopic )
        {
            using ( var document = ComUtilities.CreateComObjectWrapper( mmTopic.Document ) )
              if ( document.IsValid )
                using ( var categoryGroup = ComUtilities.CreateComObjectWrapper( FindCategoriesMarkerGroup( document.Item ) ) )
                    if ( categoryGroup.IsValid )
                        ClearTags( mmTopic, categoryGroup.Item );
        }

        /// <summary>
        /// Clears all tag objects in the identified tag group from the 
        /// provided topic.
        /// </summary>
        /// <param name="mmTopic"></param>
        /// <param name="column"></param>
        public static void ClearTags(Topic mmTopic, BaseColumn column)
        {
            using (var document = ComUtilities.CreateComObjectWrapper(mmTopic.Document))
              if (document.IsValid)
                using (var markerGroup = ComUtilities.CreateComObjectWrapper(FindMarkerGroup(document.Item, column)))
                    if ( markerGroup.IsValid )
                        ClearTags( mmTopic, markerGroup.Item );
        }

        /// <summary>
        /// For each marker in the group, the matching label is removed only if it came from this
        /// group, so a same-named label from another group stays.
        /// </summary>
        public static void ClearTags( Topic mmTopic, MapMarkerGroup mapMarkerGroup )
        {
            foreach ( MapMarker marker in mapMarkerGroup )
            { 
                // The text-label collection is fetched and released once per marker.
                using ( var metTextLabels = ComUtilities.CreateComObjectWrapper( mmTopic.TextLabels ) )
                  if ( metTextLabels.Item.ContainsTextLabelFromGroup( marker.Label, mapMarkerGroup.GroupId ) )
                    metTextLabels.Item.RemoveTextLabel( marker.Label );

                Elnerex.ComUtilities.Release(marker);
            }
        }

        /// <summary>
        /// Searches for an existing marker group of the specifed type in the selected document.
        /// </summary>
        /// <param name="map"></param>
        /// <param name="groupInfo"></param>
        /// <returns></returns>
        public static MapMarkerGroup FindMarkerGroup(IDocument map, MarkerGroupInfo groupInfo)
        {
            // Looks for a group of the right type that carries the info's namespace. Categories
            // need the categories attribute; columns need equal internal name and column ID. An
            // attribute match ends the search and replaces any earlier candidate.
            MapMarkerGroup marker = null;

            using ( var mapMarkerGroups = ComUtilities.CreateComObjectWrapper( map.MapMarkerGroups ) )
            {
                // Only groups with matching type and namespace are examined; the others are
                // neither kept nor released here.
                foreach ( MapMarkerGroup group in mapMarkerGroups.Item )
                    if ( group.Type == groupInfo.GroupType && group.ContainsAttributesNamespace( groupInfo.Uri ) )
                    {
                        using ( var mmAttributes = ComUtilities.CreateComObjectWrapper( group.GetAttributes( groupInfo.Uri ) ) )
                        {
                            // For a column, both values must match exactly; a group stored without
                            // a column ID matches only info whose column ID reads back the same.
                            if ( ( groupInfo.IsCategories() && mmAttributes.Item.HasAttribute( c_categoriesAttribute ) ) ||
                                ( !groupInfo.IsCategories() &&
                                    mmAttributes.Item.GetAttributeValue( AttributeInternalColumnName ) == groupInfo.InternalName &&
                                    mmAttributes.Item.GetAttributeValue( AttributeColumnId ) == groupInfo.ColumnId ) )
                            {
                                Elnerex.ComUtilities.Release( marker );
                                marker = group;
                                break;
                            }
                        }
                        // A categories group named with the localized categories title is kept as
                        // a fallback candidate, but the loop goes on and a later attribute match
                        // takes its place.
                        if ( groupInfo.IsCategories() && group.Name == Properties.Resources.Tag_Categories )
                        {
                            marker = group;
                        }
                        else
                        {
                            Elnerex.ComUtilities.Release( group );
                        }
                    }
            }

            return marker;
        }

        /// <summary>
        /// Searches for an existing marker group of the specified type in the selected document.
        /// </summary>
        /// <param name="map"></param>
        /// <param name="column"></param>
        /// <param name="groupType"></param>
        /// <returns></returns>
        public static MapMarkerGroup FindMarkerGroup(IDocument map, BaseColumn column, MmMapMarkerGroupType groupType = MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel)
        {
            // When the map marker group is created, we store away the
            // SharePoint column name and kind in the map marker group's custom attributes.
            // By doing so we can identify the target map marker group when the user is
            // updating a specific set of tags.

            MapMarkerGroup marker = null;

            // A null column or a blank column name returns null without enumerating groups.
            if (!string.IsNullOrEmpty(column?.Name))
            {
                var groupInfo = new MarkerGroupInfo(column, groupType);
                marker = FindMarkerGroup(map, groupInfo);
            }

            return marker;
        }

        public static MapMarkerGroup FindCategoriesMarkerGroup( IDocument map )
        {
            return FindMarkerGroup( map, MarkerGroupInfo.CreateCategoriesGroupInfo() );
        }

        /// <summary>
        /// Returns the first group with this exact ID; each group passed over is released.
        /// </summary>
        public static MapMarkerGroup FindMarkerGroup(IDocument map, string groupId)
        {
            using ( var mapMarkerGroups = ComUtilities.CreateComObjectWrapper( map.MapMarkerGroups ) )
                foreach ( MapMarkerGroup group in mapMarkerGroups.Item )
                {
                    if ( group.GroupId == groupId )
                        return group;

                    Elnerex.ComUtilities.Release( group );
                }

            return null;
        }

        /// <summary>
        /// Gets the MarkerGroupInfo associated with the given group id in the provided document.
        /// If spGrupOnly is setted to true the method will return null, if the given group id 
        /// corresponds to a non-SharePoint marker group in the document.
        /// </summary>
        /// <param name="map"></param>
        /// <param name="groupId"></param>
        /// <param name="spGroupOnly"></param>
        /// <returns></returns>
        public static MarkerGroupInfo FindMarkerGroupInfo(IDocument map, string groupId, bool spGroupOnly = false)
        {
            // When the map marker group is created, we store away the
            // SharePoint column name and kind in the map marker group's custom attributes.
            // By doing so we can identify the target map marker group when the user is
            // updating a specific set of tags.
            MarkerGroupInfo groupInfo = null;

            // Null when the ID is not found, or when spGroupOnly is set and the group fails
            // IsSpMarkerGroup.
            using (var mmGroup = ComUtilities.CreateComObjectWrapper(MMUtils.FindMarkerGroup(map, groupId)))
                if ( mmGroup.IsValid && (!spGroupOnly || IsSpMarkerGroup(mmGroup.Item) ) )
                    groupInfo = new MarkerGroupInfo(mmGroup.Item);

            return groupInfo;
        }

        /// <summary>
        /// True when the topic's map has a categories group.
        /// </summary>
        public static bool IsDocumentHasCategoriesTag(Topic topic )
        {
            bool result = false;
            using ( var document = ComUtilities.CreateComObjectWrapper( topic.Document ) )
                result = IsDocumentHasCategoriesTag( document.Item );
            return result;
        }

        /// <summary>
        /// A null search result leaves the wrapper invalid, which gives false.
        /// </summary>
        public static bool IsDocumentHasCategoriesTag( IDocument document )
        {
            bool result = false;
            using ( var mapMarkerGroup = ComUtilities.CreateComObjectWrapper( FindCategoriesMarkerGroup( document ) ) )
                result = mapMarkerGroup.IsValid;
            return result;
        }

        public static void EnsureCategoryTags( Item spItem, Topic mmTopic, BaseColumn categoriesColumn )
        {
            // Existing category labels are cleared first, so the item's labels fully replace them.
            ClearCategoryTags( mmTopic );

            var itemCategories = DataUtils.GetItemChoices( spItem, categoriesColumn ) ;
            var allCategories = DataUtils.GetColumnChoices( categoriesColumn );

            // The group receives every column choice plus the item's values, while the topic is
            // labeled only with the item's values. For example, choices Red and Blue with item
            // value Green give a group of three values and the label Green.
            allCategories.UnionWith( itemCategories );

            using ( var document = ComUtilities.CreateComObjectWrapper( mmTopic.Document ) )
            {
                BuildSPGeneralCategories( allCategories, document.Item );

                using ( var categoryGroup = ComUtilities.CreateComObjectWrapper( FindCategoriesMarkerGroup( document.Item ) ) )
                {
                    // Returns without labelling when there is no categories group or nothing to
                    // add.
                    if ( !categoryGroup.IsValid || !allCategories.Any() )
                        return;

                    using ( var mtTextLabels = ComUtilities.CreateComObjectWrapper( mmTopic.TextLabels ) )
                    {
                        // Labels are added by group ID, so a same-named value in another group is
                        // not used.
                        foreach ( string category in itemCategories )
                            mtTextLabels.Item.AddTextLabelFromGroup( category, categoryGroup.Item.GroupId );
                    }
                }
            }
        }
        /// <summary>
        /// Builds the tag group and sets the tags on the item topic.
        /// </summary>
        /// <param name="spItem"></param>
        /// <param name="mmTopic"></param>
        /// <param name="column"></param>
        public static void EnsureValidTags(Item spItem, Topic mmTopic, BaseColumn column)
        {
            // First delete existing tags.
            ClearTags(mmTopic, column);

            // Same flow as EnsureCategoryTags, but for one column's own group.
            var itemChoices = DataUtils.GetItemChoices( spItem, column );
            var columnChoices = DataUtils.GetColumnChoices( column );

            columnChoices.UnionWith( itemChoices );

            using ( var document = ComUtilities.CreateComObjectWrapper( mmTopic.Document ) )
            using ( var markerGroup = ComUtilities.CreateComObjectWrapper( BuildTagGroup( document.Item, column, columnChoices ) ) )
            {
                // The labels were already cleared above, so an item with no values ends up with no
                // tags from this column.
                if ( !markerGroup.IsValid || !itemChoices.Any() )
                    return;

                using ( var mtTextLabels = ComUtilities.CreateComObjectWrapper( mmTopic.TextLabels ) )
                {
                    foreach ( var itemValue in itemChoices )
                        mtTextLabels.Item.AddTextLabelFromGroup( itemValue, markerGroup.Item.GroupId );
                }
            }
        }

        #endregion
       
        /// <summary>
        /// Recursively scans all corners of the map at least once, or until the first
        /// SP map part or synchronized topic is found.
        /// </summary>
        public static bool HasSPTopics(Document map)
        {
            // Checks the central topic, then its main sub-topics and all floating topics,
            // recursively. Unlike HasSPTopics(Topic), only map parts and synchronized topics
            // count; grouping topics do not.
            bool foundSPTopic = false;

            if (null != map)
            {
                // The || chain stops at the first true term, so later subtrees are not walked.
                foundSPTopic = MMHelpers.MMTopic.IsSPAIMapPart(map.CentralTopic)
                                || MMHelpers.MMTopic.IsSynchronizedTopic(map.CentralTopic)
                                || HasSPTopics(map.CentralTopic.SubTopics[false])
                                || HasSPTopics(map.AllFloatingTopics);
            }

            return foundSPTopic;
        }

        /// <summary>
        /// Depth first over non-floating sub-topics, stopping at the first hit.
        /// </summary>
        private static bool HasSPTopics(Topics topics)
        {
            bool foundSPTopic = false;

            foreach (Topic topic in topics)
            {
                if (MMHelpers.MMTopic.IsSPAIMapPart(topic) || MMHelpers.MMTopic.IsSynchronizedTopic(topic) || HasSPTopics(topic.SubTopics[false]))
                {
                    foundSPTopic = true;
                    break;
                }
            }

            return foundSPTopic;
        }

        /// <summary>
        /// Primarily an external API call.  Gets the SharePoint Map parts in the specified map.
        /// </summary>
        public static List<Topic> GetSPTopics(Document map, MapSpTopicType spMapTopicType)
        {
            // Collects map parts and synchronized topics from the central topic's sub-topics,
            // floating topics and background objects, filtered by the flags. Topics are added
            // once, matched by GUID.
            List<Topic> spTopics = new List<Topic>();

            if (null != map)
            {
                getSPTopics(map.CentralTopic.SubTopics[false], spMapTopicType, ref spTopics);
                getSPTopics(map.UnfilteredFloatingTopics, spMapTopicType, ref spTopics);
                getSPTopics(map.UnfilteredBackgroundObjects, spMapTopicType, ref spTopics);

                // If the central topic is a synch or sp map part, then include it in the list.
                if (MMHelpers.MMTopic.IsSPAIMapPart(map.CentralTopic) || MMHelpers.MMTopic.IsSynchronizedTopic(map.CentralTopic))
                {
                    // The central topic is added whenever it is a map part or synchronized,
                    // whatever the flags.
                    if (!spTopics.Any( t => t.Guid == map.CentralTopic.Guid ))
                      spTopics.Add(map.CentralTopic);
                }
  
            }

            return spTopics;
        }

        /// <summary>
        /// Finds any SP map parts in the supplied topics and adds them to the provided list.
        /// </summary>
        /// <param name="mmTopics"></param>
        /// <param name="spTopics"></param>
        private static void getSPTopics(Topics mmTopics, MapSpTopicType spMapTopicType, ref List<Topic> spTopics)
        {
            // Each topic in the collection is searched with its own subtree.
            foreach (object topic in mmTopics)
            {
                getSPTopics((Topic)topic, spMapTopicType, ref spTopics);
            }
        }

        /// <summary>
        /// Finds any SP map parts in the supplied relationships (call-outs) and adds them to
        /// the provided list.
        /// </summary>
        /// <param name="mmRelationships"></param>
        /// <param name="spTopics"></param>
        private static void getSPTopics(Relationships mmRelationships, MapSpTopicType spMapTopicType, ref List<Topic> spTopics)
        {
            // Callout topics on each relationship are searched; the collection is released after
            // use.
            foreach (Elnerex.MindManager.Interop.Relationship relationship in mmRelationships)
            {
                Topics mmTopics = relationship.UnfilteredCalloutTopics;
                if ((null != mmTopics) && (mmTopics.Cast<Topic>().Any()))
                {
                    getSPTopics(mmTopics, spMapTopicType, ref spTopics);
                }

                ComUtilities.Release(mmTopics);
            }
        }

        private static void getSPTopics(BackgroundObjects mmBackgroundObjects, MapSpTopicType spMapTopicType, ref List<Topic> spTopics)
        {
            // Background objects contribute through their relationships' callouts.
            foreach (BackgroundObject backgroundObject in mmBackgroundObjects)
            {
                Relationships mmRelationships = backgroundObject.UnfilteredRelationships;
                if ((null != mmRelationships) && (mmRelationships.Cast<Relationship>().Any()))
                {
                    getSPTopics(mmRelationships, spMapTopicType, ref spTopics);
                }

                ComUtilities.Release(mmRelationships);
            }
        }

        /// <summary>
        /// Finds any SP map parts in the supplied boundary and adds them to the provided list.
        /// </summary>
        /// <param name="mmBoundary"></param>
        /// <param name="spTopics"></param>
        private static void getSPTopics(Boundary mmBoundary, MapSpTopicType spMapTopicType, ref List<Topic> spTopics)
        {
            // A boundary's summary topic and its relationships are searched.
            if (mmBoundary.HasSummaryTopic)
            {
                getSPTopics(mmBoundary.SummaryTopic, spMapTopicType, ref spTopics);
            }

            Relationships mmRelationships = mmBoundary.UnfilteredRelationships;
            if ((null != mmRelationships) && (mmRelationships.Cast<Relationship>().Any()))
            {
                getSPTopics(mmRelationships, spMapTopicType, ref spTopics);
            }

            ComUtilities.Release(mmRelationships);
        }

        /// <summary>
        /// Recursive call that looks for an SPAI map part, and adds it to the
        /// provided list if it finds one.  Also, it scans any sub-topics this topic
        /// has for SPAI map parts.
        /// </summary>
        /// <param name="aTopic"></param>
        /// <param name="spTopics"></param>
        private static void getSPTopics(Topic aTopic, MapSpTopicType spMapTopicType, ref List<Topic> spTopics)
        {
            #region Is this topic an SPAI map part topic?

            // A map part is added only when MapPart is requested. Otherwise it falls through to
            // the synchronized test below.
            if (MMHelpers.MMTopic.IsSPAIMapPart(aTopic) && ((spMapTopicType & MapSpTopicType.MapPart) != 0))
            {
                if (!(spTopics.Any(t => t.Guid == aTopic.Guid)))
                        spTopics.Add(aTopic);
            }

            #endregion
            #region Is this topic a synchronized topic?

            else if (MMHelpers.MMTopic.IsSynchronizedTopic(aTopic))
            {
                // A blank map part GUID attribute means standalone. With a GUID present, the topic
                // is standalone only if no map part is found above it, e.g. a synchronized topic
                // moved out of its map part.
                bool isStandAlone = ( Utils.IsBlank( MMHelpers.MMTopic.GetTopicAttrVal( aTopic, MMHelpers.MMTopic.TopicAttrs.SpaiMapPartGuid ) ) );

                if ( !isStandAlone )
                {
                    // This looks for any parent SP map part, even if only the sub-topic
                    // (MapPartSub) type is requested, including possibly not
                    // synchronized ones.
                    var spMapPart = GetParentSPAIMapPart(aTopic);
                    // The ancestor is used only for this test and is released at once.
                    isStandAlone = ( spMapPart == null );
                    ComUtilities.Release( spMapPart );
                }

                // Standalone topics need the Standalone flag; those under a map part need
                // MapPartSub.
                if (
                    (isStandAlone && ((spMapTopicType & MapSpTopicType.Standalone) != 0))
                    ||
                    (!isStandAlone && ((spMapTopicType & MapSpTopicType.MapPartSub) != 0))
                   )
                {
                    if ( ! ( spTopics.Any( t => t.Guid == aTopic.Guid ) ) )
                            spTopics.Add( aTopic);
                }
            }
            #endregion

            // The search continues below every topic, map parts included, through sub-topics,
            // callouts, relationships and the boundary.
            Topics subTopics = aTopic.SubTopics[false];
            Topics calloutTopics = aTopic.UnfilteredCalloutTopics;
            Relationships relationships = aTopic.UnfilteredRelationships;

            #region Check if there are sub-topics.

            if ((null != subTopics) && (subTopics.Cast<Topic>().Any()))
            {
                getSPTopics(subTopics, spMapTopicType, ref spTopics);
            }

            #endregion
            #region Check if there are callout topics

            if ((null != calloutTopics) && (calloutTopics.Cast<Topic>().Any()))
            {
                getSPTopics(calloutTopics, spMapTopicType, ref spTopics);
            }

            #endregion
            #region Check if there are relationships.

            if ((null != relationships) && (relationships.Cast<Relationship>().Any()))
            {
                getSPTopics(relationships, spMapTopicType, ref spTopics);
            }

            #endregion
            #region Check if there is a boundary around the topic.

            if (aTopic.HasBoundary)
            {
                getSPTopics(aTopic.Boundary, spMapTopicType, ref spTopics);
            }
            #endregion

            // The collections are released after recursion; the topic itself is not released here.
            Elnerex.ComUtilities.Release(subTopics);
            Elnerex.ComUtilities.Release(calloutTopics);
            Elnerex.ComUtilities.Release(relationships);

        }

        /// <summary>
        /// Returns true for any application edition.
        /// </summary>
        public static bool IsSPEnabledByEdition(Elnerex.MindManager.Interop.Application app)
        {
            return true;
        }

        /// <summary>
        /// Check to see if we can add a SharePoint Map Part.
        /// If a topic is currently selected or the central topic is
        /// a Flowchart we can add.
        /// </summary>
        /// <returns></returns>
        internal static bool CanAddMapPart(Document document)
        {
            // A selected topic allows adding. Without one, adding is allowed only when the central
            // topic is a flowchart. The topic examined is released.
            bool canAdd = false;
            Topic topic = null;
            try
            {
                topic = GetSelectedTopic(document);
                canAdd = (topic != null);
                if (!canAdd)
                {
                    topic = document.CentralTopic;
                    canAdd = topic.IsFlowchart;
                }
            }
            finally
            {
                Elnerex.ComUtilities.Release(topic);
            }

            return canAdd;
        }

        /// <summary>
        /// Creates
        /// </summary>
        /// <returns></returns>
        internal static Topic CreateSPAIMapPart(Document document, SyncDefinitionType syncDefType, bool selectResult)
        {
            // Adds a map part under the selected topic or, with no selection, as a floating topic
            // when the central topic is a flowchart. In all other cases it returns null. The
            // caller owns the new topic.
            Topic newTopic = null;
            Topic aTopic = null;
            try
            {
                aTopic = GetSelectedTopic(document);
                if (null == aTopic)
                {
                    aTopic = document.CentralTopic;
                    // A non-flowchart central topic with nothing selected creates nothing and
                    // returns null.
                    if (aTopic.IsFlowchart)
                    {
                        using (var allFloatingTopics = ComUtilities.CreateComObjectWrapper(document.AllFloatingTopics))
                        {
                            newTopic = allFloatingTopics.Item.Add("");
                        }
                    }
                }
                else
                {
                    EnsureNotFlowchart(aTopic);
                    using (var allSubTopics = ComUtilities.CreateComObjectWrapper(aTopic.AllSubTopics))
                    {
                        newTopic = allSubTopics.Item.Add("");
                    }
                }
                if (null != newTopic)
                {
                    // The business type, the image and the type attribute together mark the topic
                    // as a map part.
                    newTopic.BusinessTopic.BusinessTypeUri = SPConnectorBusinessTopic.GetSPAIBusinessTopicUri();
                    newTopic.CreateImage(GetMapPartImagePath(syncDefType, true));
                    MMHelpers.MMTopic.SetTopicAttrVal(newTopic, MMUtils.PropMapPartType, syncDefType.ToString());
                }

                // The new part is selected only on request.
                if (selectResult && (null != newTopic))
                {
                    using (var selection = ComUtilities.CreateComObjectWrapper(document.Selection))
                    {
                        selection.Item.Set(newTopic);
                    }
                }
            }
            finally
            {
                Elnerex.ComUtilities.Release(aTopic);
            }
            return newTopic;
        }

        /// <summary>
        /// Map parts report the list IDs of their stored views. Synchronized or standalone
        /// synchronized topics report their own non-empty list ID. Any other topic gives an empty
        /// list.
        /// </summary>
        internal static List<string> GetSpLists(Topic topic)
        {
            List<string> res = new List<string>();

            if (MMHelpers.MMTopic.IsSPAIMapPart(topic))
            {
                GetSyncDefinition(topic)?.SiteListViews?.ForEach(item => res.Add(item.ListID));
            }
            else if (MMHelpers.MMTopic.IsSynchronizedTopic(topic) || MMHelpers.MMTopic.IsStandaloneSynchronizedTopic(topic))
            {
                var spListId = MMHelpers.MMTopic.GetTopicAttrVal(topic, MMHelpers.MMTopic.TopicAttrs.ListID);
                if (!string.IsNullOrEmpty(spListId))
                    res.Add(spListId);
            }

            return res;
        }

        internal static void AddSpListsToRefreshSchemaList(Topic topic)
        {
            // Each list ID is offered to the sync manager's schema refresh set with a value of 0
            // through TryAdd.
            GetSpLists(topic).ForEach(listID => Commands.SyncManager.Instance.SpListsToRefreshSchema.TryAdd(listID, 0));
        }

        internal static bool IsSpMarkerGroup( MapMarkerGroup group )
        {
            // A valid group with a non-empty ID that carries either namespace passes this first
            // test.
            bool result = group != null && group.IsValid && !(string.IsNullOrEmpty( group.GroupId )) &&
                ( group.ContainsAttributesNamespace( SpaiAttrNameSpace ) || group.ContainsAttributesNamespace( c_categoriesUri ) );

            // A column group must also store both the internal name and the column ID; a group
            // carrying only the categories namespace passes on the first test.
            if ( result && group.ContainsAttributesNamespace( SpaiAttrNameSpace ) )
            {
                using ( var mtAttributes = ComUtilities.CreateComObjectWrapper( group.GetAttributes( SpaiAttrNameSpace ) ) )
                    result = mtAttributes.IsValid && mtAttributes.Item.HasAttribute( AttributeInternalColumnName ) && mtAttributes.Item.HasAttribute( AttributeColumnId );
            }

            return result;
         }

        /// <summary>
        /// Adds each tag in turn; a failure on one tag is swallowed, so the remaining tags are
        /// still added.
        /// </summary>
        private static void FillTags(IMapMarkerGroup group, IEnumerable<String> tags )
        {
            foreach (string tag in tags)
            {
                try
                {
                    group.AddTextLabelMarker(tag);
                }
                catch (Exception)
                {
                    // In case the tag already exists.
                }

            }
        }

        #endregion
    }
}
