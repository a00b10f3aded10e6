using System.Runtime.CompilerServices;

// The Excel add-in uses the grid helpers (ExcelUtils, the readers and writers) that stay internal.
[assembly: InternalsVisibleTo("Elnerex.MmExcel")]
[assembly: InternalsVisibleTo("ElnerexIO.Tests")]
