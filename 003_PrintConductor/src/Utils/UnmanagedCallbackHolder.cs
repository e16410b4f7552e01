/*
 * Holds a delegate together with a GCHandle to a companion object, to be handed to native code as
 * a callback and its context pointer. Set releases any earlier pair before storing the new one.
 * Pointer exposes the handle as an IntPtr, or zero when none is allocated. Dispose or the
 * finalizer frees the handle and clears the delegate.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security;

namespace Utils
{
    public class UnmanagedCallbackHolder<T> : IDisposable where T : Delegate
    {
        /// <summary>
        /// This field is the only reference the class keeps to the delegate, and Release clears it.
        /// </summary>
        private T _callback;
        private GCHandle _handle;

        public T Callback
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return _callback;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                _callback = value;
            }
        }

        public IntPtr Pointer
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                if (Handle.IsAllocated)
                    return Handle.ToIntPtr();
                else
                    return IntPtr.Zero;
            }
        }

        public GCHandle Handle
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return _handle;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            private set
            {
                _handle = value;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public UnmanagedCallbackHolder()
        {
            
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public UnmanagedCallbackHolder(T clbFun, object clbObjectParam)
        {
            Set(clbFun, clbObjectParam);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void Release()
        {
            Callback = null;
            if (Handle.IsAllocated)
            {
                // Free is called on the field, not on the Handle copy: GCHandle is a struct, and
                // freeing a copy would leave _handle still reporting IsAllocated.
                _handle.Free();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Dispose()
        {
            Release();
            GC.SuppressFinalize(this);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        ~UnmanagedCallbackHolder()
        {
            Release();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Set(T clbFun, object clbObjectParam)
        {
            Release();
            this.Callback = clbFun;
            // A null object leaves no handle, so Pointer returns IntPtr.Zero.
            if (clbObjectParam != null)
            {
                this.Handle = clbObjectParam.ToGcHandle();
            }
        }
    }
}
