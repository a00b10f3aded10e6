using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("MmWordAddIn.Tests")]
