/*
 * Bundles the source, layout and options of one import and derives read-only views of the source
 * from them. Derived members carry JsonIgnore, so only Source, Layout and Options are serialized,
 * and they answer a null Source with an empty string, zero or false. A source counts as local when
 * it has no place id; a local source exists only if its path is a file on disk, while any other
 * needs just a non-empty path. Clone makes a deep copy through a JSON round trip.
 */
using Newtonsoft.Json;
using System;
using System.IO;

namespace Elnerex.MmExcel.Core
{
    [Serializable]
    public class ImportSettings : ICloneable
    {
        public ImportSource Source { get; set; } = new ImportSource();
        public ImportLayout Layout { get; set; } = new ImportLayout();
        public ImportOptions Options { get; set; } = new ImportOptions();

        [JsonIgnore]
        internal string SourceInitialFolder
        {
            get
            {
                // Remote sources and empty paths have no starting folder; a local
                // "C:\Data\plan.xlsx" gives "C:\Data".
                if (!IsSourceLocal || string.IsNullOrEmpty(this.Source?.SourcePath))
                {
                    return string.Empty;
                }

                return Path.GetDirectoryName(this.Source.SourcePath);
            }
        }

        [JsonIgnore]
        internal bool IsSourceLocal
        {
            get
            {
                return string.IsNullOrEmpty(this.SourcePlaceId);
            }
        }

        [JsonIgnore]
        internal string SourcePlaceId
        {
            get
            {
                return this.Source?.SourcePlaceId ?? string.Empty;
            }
        }

        [JsonIgnore]
        internal string SourcePath
        {
            get
            {
                if (string.IsNullOrEmpty(this.Source?.SourcePath))
                {
                    return string.Empty;
                }

                return this.Source.SourcePath;
            }
        }

        [JsonIgnore]
        internal string SourceName
        {
            get
            {
                // A stored name wins; otherwise a local source falls back to the file name,
                // "plan.xlsx" for the path above, and a remote one gets an empty string.
                if (string.IsNullOrEmpty(this.Source?.SourceName))
                {
                    return this.IsSourceLocal ? Path.GetFileName(this.SourcePath) : string.Empty;
                }

                return this.Source.SourceName;
            }
        }

        [JsonIgnore]
        internal int SourceSheetIndex
        {
            get
            {
                return this.Source?.SheetIndex ?? 0;
            }
        }

        [JsonIgnore]
        internal string SourceRange
        {
            get
            {
                return this.Source?.Range?.Range ?? string.Empty;
            }
        }

        [JsonIgnore]
        internal bool SourceWholeRange
        {
            get
            {
                // True also when Source or its Range is null, since SourceRange then returns an
                // empty string.
                return string.IsNullOrEmpty(this.SourceRange);
            }
        }

        [JsonIgnore]
        internal bool IsLayoutValid
        {
            get
            {
                return this.Layout?.IsValid ?? false;
            }
        }

        [JsonIgnore]
        internal bool IsSourceExists
        {
            get
            {
                if (this.IsSourceLocal)
                {
                    // File.Exists returns false for an empty path, so a local source without a
                    // path counts as missing.
                    return File.Exists(this.SourcePath);
                }

                return !string.IsNullOrEmpty(this.SourcePath);
            }
        }

        [JsonIgnore]
        internal int HeaderGridIndex
        {
            get
            {
                return Layout?.Header?.GridIndex ?? 0;
            }
        }

        internal void EnusureLayout()
        {
            // Only a null Layout is replaced; an existing one is kept untouched.
            if (Layout == null)
            {
                Layout = new ImportLayout();
            }
        }

        #region ICloneable Members

        public object Clone()
        {
            // Reading needs the preset converters because levels hold abstract DataColumn items
            // that the default deserializer cannot create; the result is returned as object and
            // must be cast.
            var settings = new JsonSerializerSettings();
            settings.Converters.Add(new ImportPresetSerializer.DataColumnReadConverter());
            settings.Converters.Add(new ImportPresetSerializer.LevelReadConverter());
            return JsonConvert.DeserializeObject(JsonConvert.SerializeObject(this), this.GetType(), settings);
        }

        #endregion
    }
}
