using System.Collections.Generic;
using System.Linq;

namespace Utils
{
    public static class EnumerableExtensions
    {
        /// <summary>
        ///     Determines whether the sequence is null or empty.
        /// </summary>
        /// <typeparam name="T">Type of the sequence.</typeparam>
        /// <returns>
        ///     <c>true</c> if the specified <see cref="IEnumerable{T}" />
        ///     is null or empty; otherwise, <c>false</c>.
        /// </returns>
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> c)
        {
            return c == null ? true : !c.Any();
        }

        public static bool IsEmpty<T>(this IEnumerable<T> c)
        {
            return !c.Any();
        }

        public static HashSet<T> ToHashSet<T>(this IEnumerable<T> source)
        {
            return source == null ? null : new HashSet<T>(source);
        }

        public static bool UnionWithCheckNull<T>(this HashSet<T> @this, IEnumerable<T> items)
        {
            if (items.IsNullOrEmpty())
                return false;

            bool res = true;
            foreach (T item in items)
                res &= @this.Add(item);

            return res;
        }
    }
}
