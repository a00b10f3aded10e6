/*
 * Builds the option pane form as background work through the SPAIBackGroundWorker base. The result
 * is exposed through OptionPaneControl, which stays null until doWork has run.
 */
using MMSharePointConnector.UI_Components;

namespace MMSharePointConnector.Utilities
{
    public class MMOptionPaneCreator : SPAIBackGroundWorker
    {
        private frmOptionPane _optionPaneControl;
        public frmOptionPane OptionPaneControl { get { return _optionPaneControl; } }

        public MMOptionPaneCreator()
        {
            _logOperationDescription = "Creating option panel control";
        }

        protected override void doWork(System.ComponentModel.BackgroundWorker worker = null, System.ComponentModel.DoWorkEventArgs e = null)
        {
            Logging.Log("Adding Option Pane.");
            _optionPaneControl = new frmOptionPane();
        }

    }
}
