/*
 * Wraps objects in normal GCHandles and turns handles into IntPtr values for native code. Each
 * allocation keeps the object alive until its handle is freed.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Xml.Serialization;

namespace Utils
{
 public static class ObjectHandleExtensions
 {
  public static IntPtr ToIntPtr(this object target)
  {
   return ToIntPtr(GCHandle.Alloc(target));
  }
  public static GCHandle ToGcHandle(this object target)
  {
   return GCHandle.Alloc(target);
  }
  public static IntPtr ToIntPtr(this GCHandle target)
  {
   return GCHandle.ToIntPtr(target);
  }
 }
}
