using System.Runtime.CompilerServices;

// The tests read the print settings (WorkerCfg), which the app keeps internal.
[assembly: InternalsVisibleTo("PrintConductor.Tests")]
