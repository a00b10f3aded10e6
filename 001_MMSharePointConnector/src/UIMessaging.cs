/*
 * Shows message boxes for errors, questions and exceptions, and host notifications, through shared
 * private helpers. inShowMsg fills in a blank caption with the app name, joins the message with
 * any extra text, and shows the box on the thread of MMAppContext's synchronization context. From
 * any other thread it sends the call there and blocks until the user answers.
 * ShowInModelessMessage and ShowUniqueMsg show each distinct text only once, keeping it in a set
 * under its own lock until CleanInModelessMessagesHistory clears both sets.
 */
using System;
using System.Windows.Forms;
using Elnerex.MindManager.Interop;
using System.Collections.Generic;
using System.Threading;

namespace MMSharePointConnector
{
    #region Comments
    #endregion
    public sealed class UIMessaging
    {
        #region Attributes
        /// <summary>
        /// The texts already shown as notifications (modeless) or as unique boxes (modal). Each set
        /// has its own lock, since callers may run on worker threads.
        /// </summary>
        private static HashSet<string> _modelessMessages = new HashSet<string>();
        private static Object _modelessMessagesLock = new Object();
        private static HashSet<string> _modalMessages = new HashSet<string>();
        private static Object _modalMessagesLock = new Object();

        public const string GeneralExceptionMsgID = "~~GeneralExceptionMsgID";
        public const string NonFatalExceptionMsgID = "~~ExceptionMsgID";
        
        #endregion

        #region Class Functions

        /// <summary>
        /// Uses an exclamation icon. The empty caption is replaced with the app name inside
        /// inShowMsg.
        /// </summary>
        public static DialogResult ShowEx(Exception ex)
        {
            return inShow(ex, string.Empty, string.Empty, MessageBoxButtons.OK, 
                MessageBoxIcon.Exclamation, null);
        }

        public static DialogResult ShowEx(Exception ex, string addText)
        {
            return inShow(ex, addText, string.Empty, MessageBoxButtons.OK, 
                MessageBoxIcon.Exclamation, null);
        }

        public static DialogResult ShowErrorMsg(string message)
        {
            return inShowMsg(message, string.Empty, Utils.GetAppName(), MessageBoxButtons.OK,
                 MessageBoxIcon.Error, null);
        }

        /// <summary>
        /// Returns Yes or No, or Cancel if the box could not be shown.
        /// </summary>
        public static DialogResult AskYesNo(string message)
        {
            return inShowMsg(message, string.Empty, Utils.GetAppName(), MessageBoxButtons.YesNo,
                 MessageBoxIcon.Question, null);
        }

        public static DialogResult ShowMsg(string message)
        {
            return inShowMsg(message, string.Empty, string.Empty, MessageBoxButtons.OK,
                 MessageBoxIcon.Exclamation, null);
        }

        public static DialogResult ShowMsg(string message, IWin32Window owner)
        {
            return inShowMsg(message, string.Empty, string.Empty, MessageBoxButtons.OK,
                 MessageBoxIcon.Exclamation, owner);
        }

        public static DialogResult ShowMsg(string message, string caption,
            MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return inShowMsg(message, string.Empty, caption, buttons, icon, null);
        }

        /// <summary>
        /// The text is checked and recorded under the lock, but the notification is shown outside
        /// it, so the lock is never held while the dialog is up. A failure is only logged, and the
        /// text stays recorded.
        /// </summary>
        public static void ShowInModelessMessage(string message)
        {
            try
            {
                bool showMessage = false;
                lock (_modelessMessagesLock)
                {
                    if (!_modelessMessages.Contains(message))
                    {
                        _modelessMessages.Add(message);
                        showMessage = true;
                    }
                }

                if (showMessage)
                {
                    MMAppContext.Instance.MMApp.NotificationsDialog.ShowNotification(Properties.Resources.SPModeless_Caption, message,
                     MmNotificationsDialogOptions.mmNotificationsDialogOptionsDefault);
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error displaying modeless dialog");
            }
        }

        /// <summary>
        /// A repeated text returns OK without showing anything. Cancel is returned when showing
        /// throws.
        /// </summary>
        public static DialogResult ShowUniqueMsg(string message)
        {
            DialogResult returnVal = DialogResult.OK;
            try
            {
                bool showMessage = false;
                lock (_modalMessagesLock)
                {
                    if (!_modalMessages.Contains(message))
                    {
                        _modalMessages.Add(message);
                        showMessage = true;
                    }
                }

                if (showMessage)
                {
                    returnVal = inShowMsg(message, string.Empty, string.Empty, MessageBoxButtons.OK,
                    MessageBoxIcon.Exclamation, null);
                }
            }
            catch (Exception ex)
            {
                returnVal = DialogResult.Cancel;
                Logging.LogException(ex, "Error displaying modeless dialog");
            }

            return returnVal;
        }

        /// <summary>
        /// Modal dialog is remembered, so it won't appear again in the same session
        /// Modeless dialog history is cleaned upon refresh
        /// </summary>
        public static void CleanInModelessMessagesHistory()
        {
            lock(_modelessMessagesLock)
            { 
                _modelessMessages.Clear();
            }

            lock (_modalMessagesLock)
            {
                _modalMessages.Clear();
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Extra text goes in front of the exception message, separated by a space. For example,
        /// "Saving:" with "Denied" gives "Saving: Denied".
        /// </summary>
        private static DialogResult inShow(Exception ex, string addText, string caption,
            MessageBoxButtons buttons, MessageBoxIcon icon, IWin32Window owner)
        {
            return inShowMsg(String.IsNullOrEmpty(addText) ? ex.Message : addText + " " + ex.Message, 
                string.Empty, caption, buttons, icon, owner);
        }

        /// <summary>
        /// Returns Cancel when showing fails, because the exception is only logged.
        /// </summary>
        private static DialogResult inShowMsg(string msg, string addText, string caption,
            MessageBoxButtons buttons, MessageBoxIcon icon, IWin32Window owner)
        { 

            DialogResult returnVal = DialogResult.Cancel;
            try
            {
                if (string.IsNullOrEmpty(caption))
                    caption = Utils.GetAppName();


                string message;

                // The two texts are joined with a space only when both are non-empty. For example,
                // msg "A" with addText "" gives "A", and a null msg with "B" gives "B".
                if (string.IsNullOrEmpty(msg) || string.IsNullOrEmpty(addText))
                {
                    if (string.IsNullOrEmpty(msg))
                    {
                        message =  addText ?? string.Empty;
                    }
                    else
                    {
                        message = msg;
                    }
                }
                else
                {
                    message =  msg + " " + addText;
                }



                // it's called from Worker thread, probably not even STA 
                if (MMAppContext.Instance.SynchronizationContext == SynchronizationContext.Current)
                {
                    returnVal = Elnerex.UI.Controls.MessageBox.Show(owner, message,
                    caption, buttons, icon);
                }
                else
                {
                    // sync delegate through main thread - necessary for working dialogs
                    MMAppContext.Instance.SynchronizationContext.Send((_) =>
                    {
                        returnVal = Elnerex.UI.Controls.MessageBox.Show(owner, message,
                        caption, buttons, icon);
                    }, null);

                }

            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error showing message");
            }

            return returnVal;
        }
        #endregion
    }
}
