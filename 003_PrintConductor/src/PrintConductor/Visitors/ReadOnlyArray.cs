/*
 * Wraps an array as a read-only list that implements both the generic and the non-generic
 * collection interfaces. Every member is an explicit interface implementation, so it can only be
 * reached through one of those interfaces. Reads, searches, counts and copies are passed on to the
 * wrapped array. Each member that would add, remove, clear or replace an element throws
 * NotSupportedException instead. The constructor stores the array reference as it is, so changes
 * made to that array through another reference show through this view.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace PrintConductor.Visitors
{
	internal sealed class ReadOnlyArray<T> : ICollection, IList, IEnumerable<T>, IReadOnlyCollection<T>, IReadOnlyList<T>, ICollection<T>, IList<T>
	{
		private readonly T[] _FilterModel;

		public ReadOnlyArray(T[] items) {
			_FilterModel = items;
		}

		IEnumerator IEnumerable.GetEnumerator() => _FilterModel.GetEnumerator();

		int ICollection.Count => _FilterModel.Length;

		bool ICollection.IsSynchronized => false;
		/// <summary>
		/// The wrapper itself serves as SyncRoot. No member here takes a lock.
		/// </summary>
		object ICollection.SyncRoot => this;
		void ICollection.CopyTo(Array array, int index) => ((ICollection)_FilterModel).CopyTo(array, index);

		object IList.this[int index] {
			// An out-of-range index raises the array's own IndexOutOfRangeException, not an
			// ArgumentOutOfRangeException.
			get => _FilterModel[index];
			set => throw new NotSupportedException();
		}

		/// <summary>
		/// Both flags report true, so callers that check them before writing will keep to the read
		/// members.
		/// </summary>
		bool IList.IsFixedSize => true;
		bool IList.IsReadOnly => true;

		int IList.Add(object value) => throw new NotSupportedException();
		void IList.Clear() => throw new NotSupportedException();
		/// <summary>
		/// Contains and IndexOf use the array's IList implementation, so matching follows the
		/// elements' Equals, and IndexOf returns -1 when nothing matches.
		/// </summary>
		bool IList.Contains(object value) => ((IList)_FilterModel).Contains(value);
		int IList.IndexOf(object value) => ((IList)_FilterModel).IndexOf(value);
		void IList.Insert(int index, object value) => throw new NotSupportedException();
		void IList.Remove(object value) => throw new NotSupportedException();
		void IList.RemoveAt(int index) => throw new NotSupportedException();

		IEnumerator<T> IEnumerable<T>.GetEnumerator() => ((IEnumerable<T>)_FilterModel).GetEnumerator();

		int IReadOnlyCollection<T>.Count => _FilterModel.Length;

		T IReadOnlyList<T>.this[int index] => _FilterModel[index];

		int ICollection<T>.Count => _FilterModel.Length;

		bool ICollection<T>.IsReadOnly => true;

		void ICollection<T>.Add(T item) => throw new NotSupportedException();

		void ICollection<T>.Clear() => throw new NotSupportedException();

		bool ICollection<T>.Contains(T item) => ((ICollection<T>)_FilterModel).Contains(item);

		void ICollection<T>.CopyTo(T[] array, int arrayIndex) => ((ICollection<T>)_FilterModel).CopyTo(array, arrayIndex);

		bool ICollection<T>.Remove(T item) => throw new NotSupportedException();

		T IList<T>.this[int index] {
			get => _FilterModel[index];
			set => throw new NotSupportedException();
		}

		int IList<T>.IndexOf(T item) => ((IList<T>)_FilterModel).IndexOf(item);

		void IList<T>.Insert(int index, T item) => throw new NotSupportedException();

		void IList<T>.RemoveAt(int index) => throw new NotSupportedException();
	}
}
