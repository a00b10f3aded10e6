/*
 * Registers a custom SharePoint control strip type with the host application and attaches two
 * commands to it: one opens a topic's item view URL and one opens its item edit URL. Connect must
 * run first, because registration uses the registry it stores and the strip's friendly name is set
 * only after registration succeeded. Clicking a command reads the URL from the selected topic's
 * attributes and opens it in the embedded browser when that add-in is enabled, or else in an
 * external browser. Disconnect unregisters the strip and deletes and releases every COM object
 * held here.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using System;
using System.Drawing;
using System.IO;

namespace MMSharePointConnector.MMHelpers
{
    public class SPAIControlStrips
    {
        /// <summary>
        /// Appended to the add-in's base URI to form the strip type URI used by registration,
        /// unregistration and both commands.
        /// </summary>
        public const string SPExternalStripQualifier = "//ControlStrips//SPExternalStrip";

        private ControlStripType _spControlStripType;
        private ControlStripTypeRegistry _controlStripRegistry;

        private Command _cmdGotoViewLink;
        private Command _cmdGotoEditLink;

        /// <summary>
        /// The order matters: the registry field must be set before registerExternalSPControlStrip
        /// reads it. That method throws on failure, so Connect stops before the friendly name and
        /// the commands are created.
        /// </summary>
        public void Connect(Application app)
        {
            Logging.Log("Connecting SP Control Strip");
            _controlStripRegistry = app.ControlStripTypeRegistry;
            registerExternalSPControlStrip();
            Logging.Log("Setting control strip friendly name.");
            _spControlStripType.FriendlyName = Properties.Resources.ControlStripIcon_ToolTip;
            _cmdGotoViewLink = SPConnectorBusinessTopic.CreateCommand(app, Properties.Resources.OptionPane_OpenModeView, _cmdGotoViewLink_Click, _cmdGotoViewLink_UpdateState, _cmdGotoViewLink_UpdateCommand, SPExternalStripQualifier);
            _cmdGotoEditLink = SPConnectorBusinessTopic.CreateCommand(app, Properties.Resources.OptionPane_OpenModeEdit, _cmdGotoEditLink_Click, _cmdGotoEditLink_UpdateState, _cmdGotoEditLink_UpdateCommand, SPExternalStripQualifier);
        }

        public void UpdateTooltip(Topic aTopic)
        {
            
        }

        private void _cmdGotoEditLink_Click()
        {
            gotoTopicLink(true);
        }

        /// <summary>
        /// Both commands are always enabled, even without a selected topic; gotoTopicLink then does
        /// nothing.
        /// </summary>
        private void _cmdGotoEditLink_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            pEnabled = true;
        }

        /// <summary>
        /// Refreshes the edit command's tooltip with the selected topic's edit URL each time the
        /// host updates the command.
        /// </summary>
        private void _cmdGotoEditLink_UpdateCommand()
        {
            Topic aTopic = null;
            try
            {
                aTopic = MMUtils.GetSelectedTopic();
                string url = getItemUrl(aTopic, true);
                _cmdGotoEditLink.ToolTip = "The item's SharePoint URL:  " + url;
            }
            finally
            {
                ComUtilities.Release(aTopic);
            }
        }

        private void _cmdGotoViewLink_Click()
        {
            gotoTopicLink(false);
        }

        private void _cmdGotoViewLink_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            pEnabled = true;
        }

        private void _cmdGotoViewLink_UpdateCommand()
        {
            Topic aTopic = null;
            try
            {
                aTopic = MMUtils.GetSelectedTopic();
                string url = getItemUrl(aTopic, false);
                _cmdGotoViewLink.ToolTip = "The item's SharePoint URL:  " + url;
            }
            finally
            {
                ComUtilities.Release(aTopic);
            }
        }

        /// <summary>
        /// Unregistration errors are only logged, and the finally block deletes and releases the
        /// commands, the strip type and the registry either way. The fields are nulled so a later
        /// Disconnect skips the deletes.
        /// </summary>
        public void Disconnect(Application app)
        {
            try
            {
                unregisterExternalControlStrip(app);
            }
            finally
            {
                _cmdGotoViewLink?.Delete();
                _cmdGotoEditLink?.Delete();
                ComUtilities.Release(_spControlStripType);
                _spControlStripType = null;

                ComUtilities.Release(_cmdGotoViewLink);
                _cmdGotoViewLink = null;

                ComUtilities.Release(_cmdGotoEditLink);
                _cmdGotoEditLink = null;

                ComUtilities.Release(_controlStripRegistry);
                _controlStripRegistry = null;
            }
        }

        #region Helper Methods

        /// <summary>
        /// Collects any failure (blank icon path, missing icon file or an exception from
        /// registering) into one message. The throw sits outside the try, so that exception reaches
        /// the caller.
        /// </summary>
        private void registerExternalSPControlStrip()
        {
            bool success = true;
            string errMsg = "";
            try
            {
                Logging.Log("Registering Control Strip");
                // Get the SharePoint Control Strip icon. 
                string iconPath = MMUtils.GetSpaiControlStripIcon();
                Logging.Log("Icon Path is " + iconPath);
                if (Utils.IsBlank(iconPath))
                {
                    Logging.Log("icon path is blank!");
                    errMsg = "SharePoint control strip icon path is blank.";
                    success = false;
                }
                else if (!File.Exists(iconPath))
                {
                    Logging.Log("icon path not found!");
                    errMsg = Utils.StringFormat(Properties.Resources.ErrMsg_CantFindControlStipIcon, iconPath);
                    success = false;
                }
                else
                {                    
                    // Register the External SharePoint Control Strip.
                    _spControlStripType = _controlStripRegistry.RegisterControlStripType(
                        GetExternalSPControlStripUri(),
                        iconPath,
                        false);
                }
            }
            catch (Exception e)
            {
                errMsg = e.Message;
                success = false;
            }

            // Throw an exception if the initialization steps failed.
            if (!success)
                throw new Exception(errMsg);
        }

        /// <summary>
        /// Uses the application's registry rather than the stored field, with the same URI that was
        /// registered.
        /// </summary>
        private void unregisterExternalControlStrip(Application app)
        {
            try
            {
                app.ControlStripTypeRegistry.UnRegisterControlStripType(
                    GetExternalSPControlStripUri());
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Unregistering SharePoint External Control strip.");
            }
        }

        /// <summary>
        /// Built from the base add-in URI and the qualifier, so the value registered and the value
        /// unregistered always match.
        /// </summary>
        public static string GetExternalSPControlStripUri()
        {
            return MMUtils.BaseAddInUri + SPExternalStripQualifier;
        }

        /// <summary>
        /// gotoEdit chooses the edit URL over the view URL. With no selected topic nothing opens,
        /// and the topic reference is released in every case.
        /// </summary>
        private void gotoTopicLink(bool gotoEdit)
        {
            Topic aTopic = null;
            try
            {
                aTopic = MMUtils.GetSelectedTopic();
                if (aTopic != null)
                {
                    string url = getItemUrl(aTopic, gotoEdit);
                    if (MMAppContext.Instance.EmbeddedBrowser.IsBrowserAddInEnabled)
                    {
                        MMAppContext.Instance.EmbeddedBrowser.InvokeMMBrowser(url);
                    }
                    else
                    {
                        Utils.OpenInExternalBrowser(url);
                    }
                }
            }
            finally
            {
                ComUtilities.Release(aTopic);
            }
        }

        /// <summary>
        /// Reads the item's edit URL or view URL from the topic's stored attributes.
        /// </summary>
        private string getItemUrl(Topic aTopic, bool useEdit)
        {
            string url = "";
            if (useEdit)
            {
                url = MMTopic.GetTopicAttrVal(aTopic, MMTopic.TopicAttrs.ItemEditUrl);
            }
            else
            {
                url = MMTopic.GetTopicAttrVal(aTopic, MMTopic.TopicAttrs.ItemViewUrl);
            }
            return url;
        }

        #endregion
    }
}
