using System.Runtime.CompilerServices;

// The tests drive the add-in's internal view models and queues as its windows do (WPF does not run under Mono).
[assembly: InternalsVisibleTo("MMSharePointConnector.Tests")]
