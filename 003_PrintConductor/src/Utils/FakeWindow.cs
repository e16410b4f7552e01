using System;
using System.Windows.Interop;

namespace Utils
{
	/// <summary>
	/// A hidden message-only window (an HwndSource under HWND_MESSAGE). Its handle is the host
	/// window of the task-process exchange; every message it gets is handed to Hook.
	/// </summary>
	public class FakeWindow : IDisposable
	{
		/// <summary>The shape of HwndSourceHook.</summary>
		public delegate IntPtr MessageHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled);

		// Held as IDisposable, so that only Create needs the WPF assemblies.
		IDisposable source;

		public MessageHook Hook { get; set; }

		/// <summary>Makes a new window, dropping the one made before, and returns its handle.</summary>
		public IntPtr Create()
		{
			Clear();
			var parameters = new HwndSourceParameters("FakeWindow")
			{
				ParentWindow = new IntPtr(-3), // HWND_MESSAGE
				WindowStyle = 0,
			};
			var window = new HwndSource(parameters);
			window.AddHook(OnMessage);
			source = window;
			return window.Handle;
		}

		IntPtr OnMessage(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			var hook = Hook;
			return hook == null ? IntPtr.Zero : hook(hwnd, msg, wParam, lParam, ref handled);
		}

		/// <summary>Destroys the window; its hooks go with it.</summary>
		public void Clear()
		{
			source?.Dispose();
			source = null;
		}

		public void Dispose()
		{
			Clear();
		}
	}
}
