using System;

using Newtonsoft.Json;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Controllers;
using Elnerex.MindManager.Interop;
using Elnerex.MmExcel.Core;

namespace Elnerex.MmExcel.AddIn
{
    /// <summary>
    /// Stores the export settings as JSON in map attributes under a namespace URI, writing Format,
    /// Version and the settings value side by side.
    /// </summary>
    internal class MapSettingsSerializer : IDisposable
    {
        //--- Construction
        /// <param name="ignoreSettings">Deserialize gives the default settings, whatever the map holds.</param>
        internal MapSettingsSerializer(Document document, bool ignoreSettings)
        {
            m_map = new MapController(document, false);
            m_ignoreSettings = ignoreSettings;
        }


        //--- Properties
        internal ILogger Logger { get; set; }


        //--- Methods
        public void Dispose()
        {
            m_map?.Dispose();
            m_map = null;
            Logger = null;
        }

        public void Serialize(ExportSettings settings)
        {
            IAttributes attributes = null;
            try
            {
                string serializationData = JsonConvert.SerializeObject(settings);
                attributes = m_map.Attributes(c_serializationNamespaceUri);
                // Format, Version and the settings value are written together, so they stay in step.
                attributes.SetValue(c_serializationFormatAttributeName, c_serializationFormatValue);
                attributes.SetValue(c_serializationVersionAttributeName, c_serializationVersionValue);
                attributes.SetValue(c_serializationSettingsAttributeName, serializationData);
            }
            catch (Exception e)
            {
                Logger?.LogException(e, "Error of writing settings to the map. " + LoggerConsts.NonCritical);
            }
            finally
            {
                attributes?.Dispose();
            }
        }

        /// <summary>
        /// A map without settings, or one that can't be read, gives the default settings.
        /// </summary>
        public ExportSettings Deserialize()
        {
            ExportSettings settings = null;
            if (!m_ignoreSettings)
            {
                IAttributes attributes = null;
                try
                {
                    attributes = m_map.FindAttributes(c_serializationNamespaceUri);
                    string serializationData = attributes?.GetValue(c_serializationSettingsAttributeName);
                    if (!string.IsNullOrEmpty(serializationData))
                    {
                        settings = JsonConvert.DeserializeObject<ExportSettings>(serializationData);
                    }
                }
                catch (Exception e)
                {
                    Logger?.LogException(e, "Error of reading settings from the map. " + LoggerConsts.NonCritical);
                }
                finally
                {
                    attributes?.Dispose();
                }
            }
            return settings ?? new ExportSettings();
        }


        //--- Attributes
        private MapController m_map;
        private readonly bool m_ignoreSettings;

        internal const string c_serializationNamespaceUri = "http://schemas.elnerex.com/MindManager/MmExcel/2020/Export";
        private const string c_serializationFormatValue = "JSON";
        private const string c_serializationVersionValue = "1";

        internal const string c_serializationSettingsAttributeName = "Settings";
        private const string c_serializationFormatAttributeName = "Format";
        private const string c_serializationVersionAttributeName = "Version";
    }
}
