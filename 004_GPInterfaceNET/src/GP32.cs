using System;
using System.Runtime.InteropServices;

namespace GPInterfaceNET
{
    /// <summary>
    /// Native methods from GP-x86.dll
    /// </summary>
    internal static class GP32
    {
        /// <summary>
        /// Create a new image and return a handle to this image. 
        /// </summary>
        [DllImport("GP-x86.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern IntPtr CreateImage();

        /// <summary>
        /// Perform actions on the current image object.
        /// </summary>
        /// <param name="image">The image handled returned by <see cref="CreateImage"/></param>
        /// <param name="taskid">Command to perform (load image, save image, do something...)</param>
        /// <param name="taskData">Parameters for the task you want to perform. Depends on taskid</param>
        [DllImport("GP-x86.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern int ProcessImage(IntPtr image, int taskid, IntPtr taskData);
    }

    /// <summary>
    /// Same two entry points as GP32, bound to the x64 library. The signatures must match GP32 so
    /// either class serves the same calls.
    /// </summary>
    internal static class GP64
    {
        [DllImport("GP-x64.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern IntPtr CreateImage();

        [DllImport("GP-x64.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern int ProcessImage(IntPtr image, int taskid, IntPtr taskData);
    }
}
