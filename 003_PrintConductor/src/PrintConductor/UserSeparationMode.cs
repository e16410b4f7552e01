namespace PrintConductor
{
    /// <summary>
    /// Where the installer keeps per-user resources (settings): two of these are packed in two
    /// bits each into the install info's appEdition (InstallationHelper). Auto is 0, so an edition
    /// that sets nothing means autodetect.
    /// </summary>
    public enum UserSeparationMode
    {
        Auto                    = 0,
        SeparateForEachUser     = 1,
        CommonForAllUsers       = 2,
    }
}
