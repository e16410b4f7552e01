/*
 * An internal holder of a string, a Utils.FileType and three integers, all visible across the
 * assembly. Its static constructor runs PrepareWatcher and then DeleteWatcher once.
 */
namespace PrintConductor.Watchers;

internal class StubPredicateWatcher
{
    internal string process;
    internal Utils.FileType _Code;
    /// <summary>
    /// The integer fields start at 0 and the string at null until they are assigned.
    /// </summary>
    internal int _State;
    internal int helper;
    internal int getter;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public StubPredicateWatcher() { }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static StubPredicateWatcher()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }
}
