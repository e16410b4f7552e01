/*
 * Presents an existing array as a fixed-size, read-only list for code that expects the generic or
 * non-generic list and collection interfaces. The array reference is kept, not copied, so later
 * changes the owner makes to its elements show through. Every member is an explicit interface
 * implementation, so callers reach them only through an interface cast. Reads and searches forward
 * to the array, and every mutating member throws NotSupportedException.
 */
namespace PrintConductor.Structs
{
	using System;
	using System.Collections;
	using System.Collections.Generic;

	internal sealed class PoolWrapperStructBuilder<T> : IList<T>, ICollection<T>, IReadOnlyList<T>, IReadOnlyCollection<T>, IEnumerable<T>, IEnumerable, IList, ICollection
	{
		/// <summary>
		/// The wrapped array; its length is the fixed value reported by all three Count properties.
		/// </summary>
		private readonly T[] _ContainerImporter;

		public PoolWrapperStructBuilder(T[] items)
		{
			this._ContainerImporter = items;
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return _ContainerImporter.GetEnumerator();
		}

		#region ICollection members

		int ICollection.Count
		{
			get { return _ContainerImporter.Length; }
		}

		bool ICollection.IsSynchronized
		{
			get { return false; }
		}

		/// <summary>
		/// SyncRoot is the wrapper itself and IsSynchronized is false, so any locking is up to
		/// callers.
		/// </summary>
		object ICollection.SyncRoot
		{
			get { return this; }
		}

		void ICollection.CopyTo(Array array, int index)
		{
			_ContainerImporter.CopyTo(array, index);
		}

		#endregion ICollection members

		#region IList members

		/// <summary>
		/// The indexers read straight from the array, so an out-of-range index raises the array's
		/// IndexOutOfRangeException; the setters throw even though the array itself is writable.
		/// </summary>
		object IList.this[int index]
		{
			get { return _ContainerImporter[index]; }
			set { throw new NotSupportedException(); }
		}

		bool IList.IsFixedSize
		{
			get { return true; }
		}

		bool IList.IsReadOnly
		{
			get { return true; }
		}

		int IList.Add(object value)
		{
			throw new NotSupportedException();
		}

		void IList.Clear()
		{
			throw new NotSupportedException();
		}

		bool IList.Contains(object value)
		{
			return ((IList)_ContainerImporter).Contains(value);
		}

		/// <summary>
		/// Array.IndexOf returns -1 when no element equals the value.
		/// </summary>
		int IList.IndexOf(object value)
		{
			return Array.IndexOf(_ContainerImporter, value);
		}

		void IList.Insert(int index, object value)
		{
			throw new NotSupportedException();
		}

		void IList.Remove(object value)
		{
			throw new NotSupportedException();
		}

		void IList.RemoveAt(int index)
		{
			throw new NotSupportedException();
		}

		#endregion IList members

		#region IEnumerable<T> members

		IEnumerator<T> IEnumerable<T>.GetEnumerator()
		{
			return ((IEnumerable<T>)_ContainerImporter).GetEnumerator();
		}

		#endregion IEnumerable<T> members

		#region IReadOnlyCollection<T> members

		int IReadOnlyCollection<T>.Count
		{
			get { return _ContainerImporter.Length; }
		}

		#endregion IReadOnlyCollection<T> members

		#region IReadOnlyList<T> members

		T IReadOnlyList<T>.this[int index]
		{
			get { return _ContainerImporter[index]; }
		}

		#endregion IReadOnlyList<T> members

		#region ICollection<T> members

		int ICollection<T>.Count
		{
			get { return _ContainerImporter.Length; }
		}

		bool ICollection<T>.IsReadOnly
		{
			get { return true; }
		}

		void ICollection<T>.Add(T item)
		{
			throw new NotSupportedException();
		}

		void ICollection<T>.Clear()
		{
			throw new NotSupportedException();
		}

		bool ICollection<T>.Contains(T item)
		{
			// Contains and CopyTo go through the array's own IList<T> implementation, so matching
			// uses the element type's default equality and copying follows the array's bounds
			// checks.
			return ((IList<T>)_ContainerImporter).Contains(item);
		}

		void ICollection<T>.CopyTo(T[] array, int arrayIndex)
		{
			((IList<T>)_ContainerImporter).CopyTo(array, arrayIndex);
		}

		bool ICollection<T>.Remove(T item)
		{
			throw new NotSupportedException();
		}

		#endregion ICollection<T> members

		#region IList<T> members

		T IList<T>.this[int index]
		{
			get { return _ContainerImporter[index]; }
			set { throw new NotSupportedException(); }
		}

		int IList<T>.IndexOf(T item)
		{
			return Array.IndexOf(_ContainerImporter, item);
		}

		void IList<T>.Insert(int index, T item)
		{
			throw new NotSupportedException();
		}

		void IList<T>.RemoveAt(int index)
		{
			throw new NotSupportedException();
		}

		#endregion IList<T> members
	}
}
