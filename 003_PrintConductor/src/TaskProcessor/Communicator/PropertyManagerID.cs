namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Display formats that the settings grid's up-down editors take for their value.
	/// </summary>
	public static class PropertyManagerID
	{
		public const string FORMAT_DURATION_MIN = "{0} min";
		public const string FORMAT_DATA_KB = "{0} KB";
	}
}
