/*
 * Shared settings for the task processor: a default timeout in milliseconds, custom window message
 * IDs numbered one after another from a single base, and the path of the PyScript folder beside
 * the running assembly.
 */
using System.IO;
using System.Runtime.Serialization.Json;
using System.Reflection;

namespace TaskProcessor
{
public static class Common
{
	public const int defaultTimeout = 300 * 1000;	// 5 minutes
	
	public const int HOW_ARE_YOU_REPLY = 2018;
	
	/// <summary>
	/// Custom message IDs sit above the Windows WM_USER base (0x400), and each later one is this
	/// value plus an offset.
	/// </summary>
	public const int WM_NOTIFY_OWNER_IAMREADY		= 0x400 + 100;
	public const int WM_NOTIFY_OWNER_IAMCLOSING		= WM_NOTIFY_OWNER_IAMREADY + 1;
	public const int WM_HOW_ARE_YOU					= WM_NOTIFY_OWNER_IAMREADY + 2;
	public const int WM_RELEASE_ALL					= WM_NOTIFY_OWNER_IAMREADY + 3;
	
	public static string GetPyScriptFolder()
	{
		return (Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
			+ "\\PyScript");
	}
}
}
