/*
 * Converts an HTML stream into an RTF stream with Aspose.Words, which parses the HTML into a
 * document model and writes it back out as RTF. The caller sets Input and Output first, and
 * optionally InputEncoding, then calls Convert. Failures other than cancellation are logged before
 * being rethrown.
 */
using Aspose.Words;
using Aspose.Words.Saving;
using Elnerex.IO.Log;
using System;
using System.IO;
using System.Text;

namespace Elnerex.IO.Utilities.Converters
{
    public class HTMLToRTFFormatConverter : IFormatConverter
    {
        /// <summary>
        /// Passed to Aspose as the encoding used to read the HTML; defaults to UTF-8.
        /// </summary>
        public Encoding InputEncoding { get; set; } = Encoding.UTF8;

        public FormatConverter FormatConverter => FormatConverter.HTMLToRTF;

        public Stream Input { get; set; }

        public Stream Output { get; set; }

        /// <summary>
        /// Both streams must be set before the call; a missing one throws before any reading or
        /// writing starts.
        /// </summary>
        public void Convert()
        {
            if (Input == null)
            {
                throw new ArgumentNullException("Input");
            }

            if (Output == null)
            {
                throw new ArgumentNullException("Output");
            }

            try
            {
                LoadOptions loadOptions = new LoadOptions
                {
                    LoadFormat = LoadFormat.Html,
                    Encoding = InputEncoding
                };

                Document wordDocument = new Document(Input, loadOptions);

                // Asks for a smaller RTF and leaves out the extra image copies kept for old
                // readers.
                RtfSaveOptions saveOptions = new RtfSaveOptions
                {
                    ExportCompactSize = true,
                    ExportImagesForOldReaders = false
                };

                wordDocument.Save(Output, saveOptions);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                LogException(ex, "Convert");
                // A bare throw keeps the original stack trace after logging.
                throw;
            }
        }

        private void LogException(Exception e, string errorInfo)
        {
            ClientLogManager.LogExceptionAsError(e, "Exception", $"HTMLToRTFFormatConverter.{errorInfo}");
        }
    }
}
