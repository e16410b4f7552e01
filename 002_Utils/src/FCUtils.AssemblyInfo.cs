using System.Runtime.CompilerServices;

// The app (assembly PrintConductor) reads members this library keeps internal: T.Enabled (the settings
// dialog turns translation off while it fills its pages) and InstallInfo.Serial (InstallationHelper).
[assembly: InternalsVisibleTo("PrintConductor")]
