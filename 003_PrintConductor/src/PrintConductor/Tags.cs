namespace PrintConductor
{
    /// <summary>
    /// The app's tag-name holder. Nothing is decoded: each token is the member's own name, as in
    /// TaskProcessor.Communicator.Tags.
    /// </summary>
    internal static class Tags
    {
        internal const string A = "A";
    }
}
