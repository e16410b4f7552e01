using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Base of the settings objects that a picker edits (CustomDialogPickerBase.TpObj): each reads
	/// itself from and writes itself to an INI section, under an optional key prefix.
	/// </summary>
	public abstract class Tp_Base
	{
		public abstract void Get(IniFile ini, string section, string entryNamePrefix = null);

		public abstract void Set(IniFile ini, string section, string entryNamePrefix = null);
	}
}
