using System.Runtime.CompilerServices;

// MmUtils (host value conversions, shared with the Excel add-in) and the library's internals.
[assembly: InternalsVisibleTo("Elnerex.MmExcel")]
[assembly: InternalsVisibleTo("ElnerexAddInLibrary.Tests")]
