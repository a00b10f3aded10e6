/*
 * Holds the user's import choices: general flags plus a nested set of flags for levels. The Copy
 * methods overwrite fields in place, from another options object or from a layout level, and each
 * Clone builds a fresh object and copies into it, so a cloned ImportOptions gets its own
 * LevelOptions rather than sharing one.
 */
using Elnerex.AddInLibrary.Data;
using System;

namespace Elnerex.MmExcel.Core
{
    [Serializable]
    public class ImportOptions : ICloneable
    {
        public LevelOptions Level { get; set; } = new LevelOptions();
        /// <summary>
        /// Summing and adding numerical properties are on by default; the advanced options view is
        /// off.
        /// </summary>
        public bool AutoSumOnProperties { get; set; } = true;
        public bool AutoAddNumericalProperties { get; set; } = true;
        public bool ShowAdvancedOptions { get; set; }

        public void Copy(ImportOptions options)
        {
            // General and level flags have separate copy methods so a caller can take only one
            // part; this does both.
            CopyGeneralOptions(options);
            CopyLevelOptions(options);
        }

        public void CopyGeneralOptions(ImportOptions options)
        {
            this.AutoSumOnProperties = options.AutoSumOnProperties;
            this.AutoAddNumericalProperties = options.AutoAddNumericalProperties;
            this.ShowAdvancedOptions = options.ShowAdvancedOptions;
        }

        public void CopyLevelOptions(ImportOptions options)
        {
            // Copies into the existing Level object instead of replacing it, so any reference to
            // it held elsewhere sees the new values.
            this.Level.Copy(options.Level);
        }

        public void CopyLevelOptions(ImportLayout.Level level)
        {
            this.Level.Copy(level);
        }

        #region ICloneable Members

        object ICloneable.Clone()
        {
            var result = new ImportOptions();
            result.Copy(this);
            return result;
        }

        public ImportOptions Clone()
        {
            return (this as ICloneable).Clone() as ImportOptions;
        }

        #endregion

        [Serializable]
        public class LevelOptions : ICloneable
        {
            public bool AllowDuplicates { get; set; }
            public bool SkipEmptyCells { get; set; }

            public void Copy(LevelOptions options)
            {
                this.AllowDuplicates = options.AllowDuplicates;
                this.SkipEmptyCells = options.SkipEmptyCells;
            }

            public void Copy(ImportLayout.Level level)
            {
                this.AllowDuplicates = level.AllowDuplicates;
                this.SkipEmptyCells = level.SkipEmptyCells;
            }

            #region ICloneable Members

            object ICloneable.Clone()
            {
                var result = new LevelOptions();
                result.Copy(this);
                return result;
            }

            public LevelOptions Clone()
            {
                return (this as ICloneable).Clone() as LevelOptions;
            }

            #endregion
        }
    }
}
