namespace PrintConductor
{
    /// <summary>
    /// Stand-in for the app's obfuscated tag-name holder, which the tree lacks. Nothing is decoded:
    /// each token is the member's own name, as in TaskProcessor.Communicator.Tags.
    /// </summary>
    internal static class Tags
    {
        internal const string A = "A";
    }
}
