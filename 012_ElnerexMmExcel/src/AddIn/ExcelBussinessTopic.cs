/*
 * Wraps a topic and reads or sets its business type and variation URIs, comparing them with the
 * URIs from ImportBusinessTypeManager. Reads go through the stored ITopicReader, and writes cast
 * it to ITopicWriter. Every member catches any exception, logs it through Logger when one is
 * present, and returns false instead of throwing. So a missing reader, a non-writable topic or a
 * null URI all come back as false.
 */
using Elnerex.AddInLibrary;
using Elnerex.MmExcel.Core;
using System;

namespace Elnerex.MmExcel.AddIn
{
    internal class ExcelBussinessTopic : IExcelBusinessTopic
    {
        #region Fields
        /// <summary>
        /// The wrapped topic. It stays null when the writer constructor receives a writer that is
        /// not also an ITopicReader.
        /// </summary>
        private ITopicReader m_reader = null;
        #endregion Fields

        #region Constructors
        internal ExcelBussinessTopic(ITopicReader topicReader)
        {
            m_reader = topicReader;
        }

        internal ExcelBussinessTopic(ITopicWriter topicWriter)
        {
            // as yields null for a writer without reading support. Every member then fails inside
            // its try and returns false.
            m_reader = topicWriter as ITopicReader;
        }
        #endregion Constructors

        #region Properties

        private ILogger Logger { get; set; }
        #endregion Properties

        #region IExcelBusinessTopic implementation

        public bool BusinessType
        {
            get
            {
                var type = false;
                try
                {
                    // A null BusinessTypeUri makes Equals throw, and the catch turns that into
                    // false.
                    type = m_reader.BusinessTypeUri.Equals(ImportBusinessTypeManager.BusinessTopicUri);
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                    type = false;
                }
                return type;
            }
        }

        public bool HasOtherBusinessType
        {
            get
            {
                var type = false;
                try
                {
                    // True only for a non-empty URI that differs from the import URI. An empty URI
                    // therefore makes both this and BusinessType false.
                    type = !string.IsNullOrEmpty(m_reader.BusinessTypeUri) && !m_reader.BusinessTypeUri.Equals(ImportBusinessTypeManager.BusinessTopicUri);
                }
                catch (Exception e)
                {
                    Logger?.LogException(e);
                    type = false;
                }
                return type;
            }
        }

        /// <summary>
        /// Clears the type by writing an empty string, after which HasOtherBusinessType reads
        /// false. A topic that is not an ITopicWriter makes the cast yield null and the method
        /// return false.
        /// </summary>
        public bool RemoveBusinessType()
        {
            var setup = true;
            try
            {
                (m_reader as ITopicWriter).BusinessTypeUri = string.Empty;
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
                setup = false;
            }
            return setup;
        }

        /// <summary>
        /// Writes the import URI, after which BusinessType reads true.
        /// </summary>
        public bool SetupImportBusinessType()
        {
            var setup = true;
            try
            {
                (m_reader as ITopicWriter).BusinessTypeUri = ImportBusinessTypeManager.BusinessTopicUri;
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
                setup = false;
            }
            return setup;
        }

        public bool SetupImportBusinessVariation(BusinessVariations variation)
        {
            var setup = true;
            try
            {
                // The variation changes only when the topic already carries the import type.
                // Otherwise nothing is written and true is still returned.
                if (m_reader.BusinessTypeUri == ImportBusinessTypeManager.BusinessTopicUri)
                {
                    // Variations other than Error and None match no case, so the URI is left as is
                    // and the method returns true.
                    switch (variation)
                    {
                        case BusinessVariations.Error:
                            (m_reader as ITopicWriter).BusinessTypeVariationUri = ImportBusinessTypeManager.BusinessTopicErrorStateUri;
                            break;
                        case BusinessVariations.None:
                            (m_reader as ITopicWriter).BusinessTypeVariationUri = string.Empty;
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                Logger?.LogException(e);
                setup = false;
            }
            return setup;
        }
        #endregion IExcelBusinessTopic implementation
    }
}
