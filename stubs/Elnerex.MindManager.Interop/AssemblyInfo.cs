// Stand-in for the host's interop assembly: assembly attributes.
using System.Runtime.CompilerServices;

// Application.ProductExpired (the expiry answer) may be set by the tests' own calls only; the library's tests
// read a map's undo steps (Document.TransactionLog).
[assembly: InternalsVisibleTo("MmOpml.Tests")]
[assembly: InternalsVisibleTo("MMSharePointConnector.Tests")]
[assembly: InternalsVisibleTo("ElnerexAddInLibrary.Tests")]
