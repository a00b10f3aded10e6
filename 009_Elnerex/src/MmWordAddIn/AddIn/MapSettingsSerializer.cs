/*
 * Stores export and print settings as JSON text inside a map, each kind in its own attribute
 * namespace, with format and version markers written next to the payload. The public Serialize and
 * Deserialize methods only choose the attribute name and namespace, then call two private workers
 * that go through the reader held in m_mapReader. Read and write failures are logged through the
 * optional Logger and swallowed, so callers keep running, and reads fall back to
 * default-constructed settings. Dispose releases the reader only when the constructor was told the
 * serializer owns it.
 */
using System;
using System.Linq;

using Newtonsoft.Json;

using Elnerex.IO.Log;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.MmWordAddIn.Core;
using Elnerex.MmWordAddIn.Data;

namespace Elnerex.MmWordAddIn.AddIn
{
    internal class MapSettingsSerializer : IExportSettingsSerializer, IDisposable
    {
        //--- Construction
        internal MapSettingsSerializer(IMapReader mapReader, bool ownReader = false)
        {
            // ownReader decides whether Dispose releases mapReader; pass true only when no other
            // code will still use or release that reader.
            m_mapReader = mapReader;
            m_ownReader = ownReader;
        }


        //--- Properties
        internal Elnerex.AddInLibrary.ILogger Logger { get; set; }
        /// <summary>
        /// These static properties expose the private constants that name where the settings live
        /// and how they are marked.
        /// </summary>
        internal static string NamespaceExportUri => c_serializationExportNamespaceBaseUri;
        internal static string NamespacePrintUri => c_serializationPrintNamespaceBaseUri;
        internal static string FormatValue => c_serializationFormatValue;
        internal static string VersionValue => c_serializationVersionValue;
        internal static string SettingsAttributeName => c_serializationSettingsAttributeName;
        internal static string PrintSettingsAttributeName => c_serializationPrintSettingsAttributeName;
        internal static string FormatAttributeName => c_serializationFormatAttributeName;
        internal static string VersionAttributeName => c_serializationVersionAttributeName;


        //--- Methods
        public void Dispose()
        {
            Dispose(true);
        }

        public void Serialize(ExportSettings settings)
        {
            Serialize(settings, SettingsAttributeName, NamespaceExportUri);
        }

        public void Serialize(PrintSettings settings)
        {
            Serialize(settings, PrintSettingsAttributeName, NamespacePrintUri);
        }

        public ExportSettings DeserializeExportSettings()
        {
            // The null fallback covers a stored JSON value of null, which makes the deserialized
            // result null after the as-cast.
            ExportSettings settings = Deserialize<ExportSettings>(SettingsAttributeName, NamespaceExportUri) ?? new ExportSettings();

            return settings;
        }

        public PrintSettings DeserializePrintSettings()
        {
            PrintSettings settings = Deserialize<PrintSettings>(PrintSettingsAttributeName, NamespacePrintUri) ?? new PrintSettings();

            return settings;
        }


        //--- Implementation
        private void Serialize(object settings, 
                               string  settingsName,
                               string  namespaceUri)
        {
            // Declared outside the try so that the finally block can release the COM attribute
            // object from either lookup, even after an exception.
            IAttributes attributes = null;

            try
            {
                string serializationData = string.Empty;
                JsonSerializer serializer = new JsonSerializer();

                using (var writer = new System.IO.StringWriter())
                {
                    serializer.Serialize(writer, settings);

                    serializationData = writer.ToString();
                }

                // Empty output takes the lookup path and the delete branch below, which clears
                // Format, Version and the settings entry. Non-empty output asks the reader, viewed
                // as an IMapWriter, for the namespace and then sets all three entries.
                if (string.IsNullOrEmpty(serializationData))
                {
                   attributes = m_mapReader.FindAttributes(namespaceUri);
                }
                else
                {
                    attributes = (m_mapReader as IMapWriter).Attributes(namespaceUri);
                }

                if (attributes != null)
                {
                    if (string.IsNullOrEmpty(serializationData))
                    {
                        attributes.Delete(FormatAttributeName);
                        attributes.Delete(VersionAttributeName);
                        attributes.Delete(settingsName);
                    }
                    else
                    {
                        // Format and Version go with every payload, so a later reader can tell how
                        // the settings value is encoded.
                        attributes.SetValue(FormatAttributeName, FormatValue);
                        attributes.SetValue(VersionAttributeName, VersionValue);
                        attributes.SetValue(settingsName, serializationData);
                    }
                }
            }
            catch (Exception e)
            {
                string msg = "Error of writing settings to the map.";

                // Any failure, including a failing COM call, is only logged; entries set before
                // the failure stay in the map.
                Logger?.LogException(e, msg + " Non critical error, execution continues.");
            }
            finally
            {
                ComUtilities.Release(attributes);
                attributes = null;
            }
        }

        private T Deserialize<T>(string settingsName, 
                                 string namespaceUri) where T : class, new()
        {
            IAttributes attributes = null;
            // res starts as a fresh T, so a missing namespace or any exception returns a default
            // instance; only a successful deserialize replaces it, possibly with null.
            T res = new T();

            try
            {
               attributes = m_mapReader.FindAttributes(namespaceUri);

                if (attributes != null)
                {
                    // A null value here makes the StringReader constructor throw, which lands in
                    // the catch and leaves the default res in place.
                    string serializationData = attributes.GetValue(settingsName);
                    JsonSerializer serializer = new JsonSerializer();

                    using (var reader = new System.IO.StringReader(serializationData))
                    {
                        // res was just built with new T(), so res.GetType() is exactly typeof(T).
                        res = serializer.Deserialize(reader, res.GetType()) as T;
                    }
                }
            }
            catch (Exception e)
            {
                string msg = "Error of reading settings from the map.";

                Logger?.LogException(e, msg + " Non critical error, execution continues.");
            }
            finally
            {
                ComUtilities.Release(attributes);
                attributes = null;
            }

            return res;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only an owned reader is released; a borrowed one is just dropped, and its
                // lifetime stays with the caller.
                if (m_ownReader)
                {
                    ComUtilities.Release(m_mapReader);
                }

                m_mapReader = null;

                this.Logger = null;
            }
        }


        //--- Attributes
        private IMapReader m_mapReader;
        private readonly bool m_ownReader;

        private const string c_serializationExportNamespaceBaseUri = "http://schemas.elnerex.com/MindManager/MmWord/2020/Export";
        private const string c_serializationPrintNamespaceBaseUri = "http://schemas.elnerex.com/MindManager/MmWord/2020/Print";
        private const string c_serializationFormatValue = "JSON";
        private const string c_serializationVersionValue = "1";

        private const string c_serializationSettingsAttributeName = "Settings";
        private const string c_serializationPrintSettingsAttributeName = "PrintSettings";
        private const string c_serializationFormatAttributeName = "Format";
        private const string c_serializationVersionAttributeName = "Version";
    }
}
