/*
 * Converts a SharePoint item's description to RTF as an asynchronous command. startExecution
 * subscribes to the item's DescriptionRtfUpdated event and starts the conversion. The handler then
 * either ends the command as Successful or passes the item's Message to handleError. With a null
 * item, the constructor skips all setup and startExecution ends the command at once as Successful.
 * disconnectTwss unhooks the handler and releases the item.
 */
using System;

using DraraVan.Connectors;

using MMSharepointConnector = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Commands
{
    class SPRTFConverter : SPCommand
    {
        private Item _spItem;
        private BaseConnector.DraraVanSharePointCallback _rtfConversionCompleted;

        public SPRTFConverter(Item spItem, string reporterKeyPath, ref CommandErrors errors) : base(reporterKeyPath, ref errors)
        {
            // Returns after the base constructor has run, leaving the name, operation and handler
            // unset.
            if (spItem == null) return;

            _logCmdNamd = "RTFCNV";
            _spItem = spItem;
            // Routes the item's activity to this command's sub-reporter only when the base class
            // supplied one.
            if (_twssSubReporter != null) _spItem.ActivityReporter = _twssSubReporter;
            // Stored so that disconnectTwss can remove this exact delegate.
            _rtfConversionCompleted = _spItem_DescriptionRtfUpdated;
            _commandName = Utils.StringFormat(MMSharepointConnector.Operation_ConvertDescrToRTF, _spItem.DisplayName);
            _operation = CommandErrors.SPOperation.GetItemRTF;
        }

        public Item SPItem
        {
            get { return _spItem; }
        }
        
        protected override void disconnectTwss()
        {
            try
            {
                if (_spItem != null && _rtfConversionCompleted != null) _spItem.DescriptionRtfUpdated -= _rtfConversionCompleted;
                _rtfConversionCompleted = null;
                _spItem = null;
            }
            catch (Exception ex)
            {
                // A failure while unhooking is reported as a message and not rethrown.
                reportMessage("Error disconnecting TWSS for RTFRetriever.  " + ex.Message);
            }
        }

        private void _spItem_DescriptionRtfUpdated(object sender)
        {
            // Reads the outcome from the stored item, not from sender.
            if (!_spItem.Success)
            {
                handleError(_spItem.Message);
                return;
            }

            endExecution(CommandResult.Successful);
        }

        protected override bool startExecution()
        {
            try
            {
                base.startExecution();

                if (_spItem != null)
                {
                    _spItem.DescriptionRtfUpdated += _rtfConversionCompleted;

                    _spItem.ConvertDescriptionToDescriptionRtf();
                }
                else
                {
                    endExecution(CommandResult.Successful);
                }

                return true;
            }
            catch (Exception ex)
            {
                // handleError receives only the exception text, and false tells the caller the
                // start failed.
                handleError(ex.Message);
                return false;
            }
        }
    }
}
