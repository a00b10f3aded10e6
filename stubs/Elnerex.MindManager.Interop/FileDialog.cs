// Stand-in for the host's file dialog: its filters, title and file name; Show() takes its answer from the
// Application's FileDialogHandler (the runner or a test), and Execute() does the host's own work: it opens
// or saves the chosen file in the format of the chosen filter (the stand-in's map XML, or OPML).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    public class FileDialogFilter
    {
        internal FileDialogFilter(string description, string extensions) { Description = description; Extensions = extensions; }
        public string Description { get; }
        /// <summary>The filter's file patterns, e.g. "*.opml".</summary>
        public string Extensions { get; }

        internal bool Matches(string fileName)
        {
            string extension = System.IO.Path.GetExtension(fileName ?? string.Empty);
            return extension.Length > 0 && Extensions.Split(';').Any(p => p.Trim().EndsWith(extension, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class FileDialogFilters : IEnumerable
    {
        internal readonly List<FileDialogFilter> Items = new List<FileDialogFilter>();
        public int Count { get { return Items.Count; } }
        public FileDialogFilter this[int index] { get { return Items[index - 1]; } }
        public void Add(string description, string extensions) { Items.Add(new FileDialogFilter(description, extensions)); }
        public void Delete(int index) { Items.RemoveAt(index - 1); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class FileDialog
    {
        private readonly Application _application;

        internal FileDialog(Application application, MmFileDialogType type)
        {
            _application = application;
            Type = type;
            Filters.Add("Map (*" + MapXml.MapExtension + ")", "*" + MapXml.MapExtension);
            Filters.Add("OPML (*.opml)", "*.opml");
        }

        public MmFileDialogType Type { get; }
        public FileDialogFilters Filters { get; } = new FileDialogFilters();
        public string Title { get; set; } = string.Empty;
        public string InitialFileName { get; set; } = string.Empty;
        public bool EnablePlaces { get; set; } = true;
        /// <summary>The chosen file.</summary>
        public string Item { get; set; } = string.Empty;
        /// <summary>The chosen filter: the one that matches the chosen file, else the first one left.</summary>
        public FileDialogFilter SelectedFilter
        {
            get { return Filters.Items.FirstOrDefault(f => f.Matches(Item)) ?? Filters.Items.FirstOrDefault(); }
        }

        /// <summary>Shows the dialog: answers 1 when a file was chosen, 0 when cancelled.</summary>
        public int Show()
        {
            string answer = _application.FileDialogHandler?.Invoke(this);
            if (string.IsNullOrEmpty(answer)) return 0;
            Item = answer;
            return 1;
        }

        /// <summary>Opens (or saves) the chosen file with the chosen filter's format.</summary>
        public void Execute()
        {
            bool opml = SelectedFilter != null && SelectedFilter.Extensions.IndexOf(".opml", StringComparison.OrdinalIgnoreCase) >= 0;
            if (Type == MmFileDialogType.mmFileDialogOpen)
            {
                if (opml) _application.Documents.ImportOpml(Item);
                else _application.Documents.Open(Item);
            }
            else
            {
                Document document = _application.ActiveDocument;
                if (document == null) throw new InvalidOperationException("No map is open.");
                if (opml) MapXml.SaveOpml(document, Item);
                else document.SaveAs(Item);
            }
        }
    }
}
