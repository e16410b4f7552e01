using System.Runtime.CompilerServices;

// The task process (assembly TaskProcessor) reads the section and key names of TaskProcessor.Common
// (sn_*, en_*), which are internal to this library.
[assembly: InternalsVisibleTo("TaskProcessor")]
