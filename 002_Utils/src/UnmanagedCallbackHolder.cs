/*
 * Holds a delegate together with a GCHandle for an optional state object, so native code can
 * receive Pointer as context while the object stays alive. Set, Dispose and the finalizer each
 * free any earlier handle. Without a state object, Pointer is IntPtr.Zero.
 */
using System;
using System.Runtime.InteropServices;

namespace Utils
{
    public class UnmanagedCallbackHolder<T> : IDisposable where T : Delegate
    {
        public T Callback { get; set; }

        public IntPtr Pointer
        {
            get { return Handle.IsAllocated ? Handle.ToIntPtr() : IntPtr.Zero; }
        }

        public GCHandle Handle { get; private set; }

        public UnmanagedCallbackHolder()
        {
        }

        public UnmanagedCallbackHolder(T clbFun, object clbObjectParam)
        {
            Set(clbFun, clbObjectParam);
        }

        private void Clear()
        {
            Callback = default(T);
            if (Handle.IsAllocated)
            {
                Handle.Free();
                // Handle is a struct property, so freeing it does not change the stored value.
                // Storing a default handle makes IsAllocated false, so a later Clear does not free
                // it again.
                Handle = new GCHandle();
            }
        }

        public void Dispose()
        {
            Clear();
            GC.SuppressFinalize(this);
        }

        ~UnmanagedCallbackHolder()
        {
            Clear();
        }

        public void Set(T clbFun, object clbObjectParam)
        {
            Clear();
            Callback = clbFun;
            if (clbObjectParam != null)
                Handle = clbObjectParam.ToGcHandle();
        }
    }
}
