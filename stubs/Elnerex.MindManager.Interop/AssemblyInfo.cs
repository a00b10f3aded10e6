// Stand-in for the host's interop assembly: assembly attributes.
using System.Runtime.CompilerServices;

// Application.ProductExpired (the expiry answer) may be set by the tests' own calls only.
[assembly: InternalsVisibleTo("MmOpml.Tests")]
[assembly: InternalsVisibleTo("MMSharePointConnector.Tests")]
[assembly: InternalsVisibleTo("Mm8Browser.Tests")]
[assembly: InternalsVisibleTo("MmExcel.Tests")]
[assembly: InternalsVisibleTo("ElnerexAddInLibrary.Tests")]
[assembly: InternalsVisibleTo("MmWordAddIn.Tests")]
