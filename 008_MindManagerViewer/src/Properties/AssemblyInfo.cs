using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Mm8Browser.Tests")]
