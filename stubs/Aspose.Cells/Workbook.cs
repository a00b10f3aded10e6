// Stand-in for Aspose.Cells (spreadsheet library): the workbook, its sheets and collections, kept
// in memory; xlsx goes through ClosedXML, CSV and HTML through own code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Aspose.Cells.Drawing;

namespace Aspose.Cells
{
    /// <summary>
    /// Keeps an Aspose.Cells-style workbook in memory as a list of sheets holding cells, links,
    /// comments and pictures. It loads xlsx, CSV, tab-separated or HTML data and saves as xlsx or
    /// text through the XlsxIO and TextIO helpers. MaxColumn and MaxRow are fixed at the xlsx
    /// limits here, while Aspose.Cells gives the limits of the workbook's file format, which are
    /// smaller for .xls.
    /// </summary>
    public class WorkbookSettings
    {
        /// <summary>Largest 0-based column and row index of a sheet (xlsx limits).</summary>
        public int MaxColumn => 16383;

        public int MaxRow => 1048575;
    }

    public class Workbook : IDisposable
    {
        public Workbook()
        {
            Worksheets = new WorksheetCollection(this);
            Worksheets.Add();
        }

        public Workbook(string path) : this(path, null) { }

        public Workbook(Stream stream) : this(stream, null) { }

        public Workbook(string path, LoadOptions options)
        {
            Worksheets = new WorksheetCollection(this);
            using (var stream = File.OpenRead(path))
            {
                Load(stream, options);
            }
        }

        public Workbook(Stream stream, LoadOptions options)
        {
            Worksheets = new WorksheetCollection(this);
            Load(stream, options);
        }

        public WorkbookSettings Settings { get; } = new WorkbookSettings();

        public WorksheetCollection Worksheets { get; }

        public Style CreateStyle() => new Style();

        /// <summary>
        /// Saves in the format of the extension: .xlsx/.xlsm, or .csv/.txt (comma) and .tsv (tab).
        /// </summary>
        public void Save(string path)
        {
            var extension = Path.GetExtension(path).ToLowerInvariant();
            switch (extension)
            {
                case ".xlsx":
                case ".xlsm":
                    XlsxIO.Save(this, path);
                    break;
                case ".csv":
                case ".txt":
                case ".tsv":
                    Save(path, new TxtSaveOptions { Separator = extension == ".tsv" ? '\t' : ',' });
                    break;
                default:
                    // Other extensions throw here, while Aspose.Cells also saves formats such as
                    // .xls and .pdf.
                    throw new NotSupportedException("Cannot save a workbook as " + extension);
            }
        }

        public void Save(string path, SaveOptions options)
        {
            if (options is TxtSaveOptions txt)
            {
                TextIO.SaveCsv(Worksheets[0], path, txt);
            }
            else
            {
                // In this stub, options other than TxtSaveOptions are ignored and the format comes
                // from the extension alone; Aspose.Cells saves in the format the options name.
                Save(path);
            }
        }

        /// <summary>
        /// Does nothing in this stub; in Aspose.Cells it frees the workbook's resources.
        /// </summary>
        public void Dispose()
        {
        }

        private void Load(Stream stream, LoadOptions options)
        {
            var buffer = new MemoryStream();
            stream.CopyTo(buffer);
            var data = buffer.ToArray();
            var format = options is TxtLoadOptions ? LoadFormat.CSV : options?.LoadFormat ?? FileFormatUtil.Detect(data);
            switch (format)
            {
                case LoadFormat.Xlsx:
                    XlsxIO.Load(this, new MemoryStream(data));
                    break;
                case LoadFormat.CSV:
                case LoadFormat.TabDelimited:
                    var txt = options as TxtLoadOptions ?? new TxtLoadOptions { Separator = format == LoadFormat.TabDelimited ? '\t' : ',' };
                    TextIO.LoadCsv(Worksheets.AddSheet("Sheet1"), data, txt);
                    break;
                case LoadFormat.Html:
                    TextIO.LoadHtml(Worksheets.AddSheet("Sheet1"), data, options?.Encoding);
                    break;
                default:
                    // Content of any other format throws here, while Aspose.Cells also reads
                    // formats such as .xls.
                    throw new NotSupportedException($"The content ({format}) cannot be read as a workbook.");
            }
        }
    }

    public class WorksheetCollection : IEnumerable<Worksheet>
    {
        private readonly List<Worksheet> m_sheets = new List<Worksheet>();

        internal WorksheetCollection(Workbook workbook)
        {
            Workbook = workbook;
        }

        internal Workbook Workbook { get; }

        public int Count => m_sheets.Count;

        public Worksheet this[int index] => m_sheets[index];

        /// <summary>The sheet of that name (ignoring case), or null.</summary>
        public Worksheet this[string name] => m_sheets.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>Adds a sheet named "SheetN" and returns its index.</summary>
        public int Add()
        {
            var n = m_sheets.Count + 1;
            while (this["Sheet" + n] != null) n++;
            AddSheet("Sheet" + n);
            return m_sheets.Count - 1;
        }

        internal Worksheet AddSheet(string name)
        {
            var sheet = new Worksheet(this) { Name = name };
            m_sheets.Add(sheet);
            return sheet;
        }

        public IEnumerator<Worksheet> GetEnumerator() => m_sheets.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Worksheet
    {
        internal Worksheet(WorksheetCollection owner)
        {
            Cells = new Cells(this);
        }

        public string Name { get; set; }

        public Cells Cells { get; }

        public HyperlinkCollection Hyperlinks { get; } = new HyperlinkCollection();

        public CommentCollection Comments { get; } = new CommentCollection();

        public PictureCollection Pictures { get; } = new PictureCollection();

        internal int FrozenRows { get; private set; }

        internal int FrozenColumns { get; private set; }

        /// <summary>
        /// The row and column arguments are ignored here and only the frozen counts are kept;
        /// Aspose.Cells uses them to place the split.
        /// </summary>
        public void FreezePanes(int row, int column, int freezedRows, int freezedColumns)
        {
            FrozenRows = freezedRows;
            FrozenColumns = freezedColumns;
        }

        /// <summary>Copies the cells, sizes, links, comments and pictures of another sheet.</summary>
        public void Copy(Worksheet source)
        {
            Cells.CopyFrom(source.Cells);
            foreach (var link in source.Hyperlinks) Hyperlinks.Add(link.Area.StartRow, link.Area.StartColumn, link.Area.EndRow - link.Area.StartRow + 1, link.Area.EndColumn - link.Area.StartColumn + 1, link.Address);
            foreach (var comment in source.Comments) Comments[Comments.Add(comment.Row, comment.Column)].HtmlNote = comment.HtmlNote;
            foreach (var picture in source.Pictures) Pictures.AddCopy(picture);
        }

        /// <summary>
        /// Sets each column's width (in characters) to its longest line of text; with OnlyAuto,
        /// columns whose width was set explicitly keep it.
        /// </summary>
        public void AutoFitColumns(AutoFitterOptions options)
        {
            foreach (var group in Cells.All.Where(c => c.Value != null).GroupBy(c => c.Column))
            {
                if (options?.OnlyAuto == true && Cells.IsColumnWidthExplicit(group.Key)) continue;
                var width = group.Max(c => c.TextWidthChars());
                Cells.SetAutoColumnWidth(group.Key, Math.Max(Cells.DefaultColumnWidth, width + 1));
            }
        }

        /// <summary>
        /// Sets each row's height to its tallest cell (its lines, wrapped text broken at the column
        /// width).
        /// </summary>
        public void AutoFitRows(AutoFitterOptions options)
        {
            foreach (var group in Cells.All.Where(c => c.Value != null).GroupBy(c => c.Row))
            {
                if (options?.OnlyAuto == true && Cells.IsRowHeightExplicit(group.Key)) continue;
                Cells.SetAutoRowHeight(group.Key, group.Max(c => c.TextHeightPoints()));
            }
        }
    }

    public class Hyperlink
    {
        public CellArea Area { get; internal set; }

        public string Address { get; set; }
    }

    public class HyperlinkCollection : IEnumerable<Hyperlink>
    {
        private readonly List<Hyperlink> m_links = new List<Hyperlink>();

        public int Count => m_links.Count;

        public Hyperlink this[int index] => m_links[index];

        public int Add(int firstRow, int firstColumn, int totalRows, int totalColumns, string address)
        {
            m_links.RemoveAll(l => l.Area.StartRow == firstRow && l.Area.StartColumn == firstColumn);
            m_links.Add(new Hyperlink
            {
                Area = new CellArea { StartRow = firstRow, StartColumn = firstColumn, EndRow = firstRow + totalRows - 1, EndColumn = firstColumn + totalColumns - 1 },
                Address = address
            });
            return m_links.Count - 1;
        }

        public IEnumerator<Hyperlink> GetEnumerator() => m_links.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Comment
    {
        public int Row { get; internal set; }

        public int Column { get; internal set; }

        public string HtmlNote { get; set; }

        public bool AutoSize { get; set; }
    }

    public class CommentCollection : IEnumerable<Comment>
    {
        private readonly List<Comment> m_comments = new List<Comment>();

        public Comment this[int index] => m_comments[index];

        public int Add(int row, int column)
        {
            m_comments.RemoveAll(c => c.Row == row && c.Column == column);
            m_comments.Add(new Comment { Row = row, Column = column });
            return m_comments.Count - 1;
        }

        public IEnumerator<Comment> GetEnumerator() => m_comments.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public struct CellArea
    {
        public int StartRow;
        public int StartColumn;
        public int EndRow;
        public int EndColumn;
    }
}

namespace Aspose.Cells.Drawing
{
    public enum AutoShapeType { Unknown, Picture }

    /// <summary>
    /// A picture anchored at a cell; Left/Top are its offset inside that cell.
    /// </summary>
    public class Picture
    {
        internal byte[] Data { get; set; }

        public AutoShapeType Type => AutoShapeType.Picture;

        public int UpperLeftRow { get; internal set; }

        public int UpperLeftColumn { get; internal set; }

        public double LeftInch { get; set; }

        public double TopInch { get; set; }

        public double WidthInch { get; set; }

        public double HeightInch { get; set; }

        public double LeftCM { get => LeftInch * 2.54; set => LeftInch = value / 2.54; }

        public double TopCM { get => TopInch * 2.54; set => TopInch = value / 2.54; }

        public double WidthCM { get => WidthInch * 2.54; set => WidthInch = value / 2.54; }

        public double HeightCM { get => HeightInch * 2.54; set => HeightInch = value / 2.54; }
    }

    public class PictureCollection : IEnumerable<Picture>
    {
        private readonly List<Picture> m_pictures = new List<Picture>();

        public Picture this[int index] => m_pictures[index];

        public int Count => m_pictures.Count;

        /// <summary>
        /// Adds the image at the cell, scaled by the percentages; returns its index.
        /// </summary>
        public int Add(int upperLeftRow, int upperLeftColumn, Stream stream, int widthScale, int heightScale)
        {
            var buffer = new MemoryStream();
            stream.CopyTo(buffer);
            var data = buffer.ToArray();
            using (var image = System.Drawing.Image.FromStream(new MemoryStream(data)))
            {
                m_pictures.Add(new Picture
                {
                    Data = data,
                    UpperLeftRow = upperLeftRow,
                    UpperLeftColumn = upperLeftColumn,
                    WidthInch = image.Width / 96.0 * widthScale / 100.0,
                    HeightInch = image.Height / 96.0 * heightScale / 100.0
                });
            }
            return m_pictures.Count - 1;
        }

        internal void AddCopy(Picture p)
        {
            m_pictures.Add(new Picture { Data = p.Data, UpperLeftRow = p.UpperLeftRow, UpperLeftColumn = p.UpperLeftColumn, LeftInch = p.LeftInch, TopInch = p.TopInch, WidthInch = p.WidthInch, HeightInch = p.HeightInch });
        }

        public IEnumerator<Picture> GetEnumerator() => m_pictures.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
