namespace Utils
{
	/// <summary>
	/// Edition recorded in InstallInfoData (free, trial or commercial licence).
	/// </summary>
	public enum AppType
	{
		atFree,
		atTrial,
		atCommerc,
	}
}
