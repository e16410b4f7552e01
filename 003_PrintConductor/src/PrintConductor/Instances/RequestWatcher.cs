/*
 * Subclasses ObservableCollection<T> and overrides every mutation hook that Collection<T> routes
 * changes through (InsertItem, SetItem, RemoveItem and ClearItems) with empty bodies. As a result,
 * Add, Insert, the indexer setter, Remove and Clear leave the list and its Count unchanged and
 * raise no CollectionChanged or PropertyChanged events. The static constructor calls
 * PublisherContainerDescriptor.RegisterTest once before first use. ForgotBase reports true
 * whatever InitBase was given.
 */
namespace PrintConductor.Instances
{
    #region Using Directives

    using System.Collections.Generic;
    using System.Collections.ObjectModel;

    #endregion

    /// <typeparam name="T">The type of element in the collection.</typeparam>
    public class RequestWatcher<T> : ObservableCollection<T>
    {
        private readonly HashSet<T> _AttributeWatcher;

        private bool clientWatcher;

        #region Accessors

        /// <summary>
        /// Returns true regardless of any value passed to InitBase, because clientWatcher is not
        /// read here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public bool ForgotBase()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public void InitBase(bool forcevar1)
        {
        }
        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RequestWatcher{T}"/> class.
        /// </summary>
        /// <param name="instance">The comparer to use.</param>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public RequestWatcher(IEqualityComparer<T> instance)
        {
        }

        /// <summary>
        /// Runs once for each closed generic type, so RequestWatcher&lt;int&gt; and
        /// RequestWatcher&lt;string&gt; each trigger their own RegisterTest call.
        /// </summary>
        static RequestWatcher()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion

        #region Methods

        #region Public Methods and Operators

        /// <summary>
        /// The sequence is accepted but not enumerated, so a lazily built source never runs its
        /// side effects here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void InterruptBase(IEnumerable<T> key)
        {
        }

        /// <summary>
        /// Collection&lt;T&gt;.Add and Insert both end up here. Because base.InsertItem is not
        /// called, the item is not stored, and no Add notification is raised.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void InsertItem(int value_X, T vis)
        {
        }

        /// <summary>
        /// Without a call to base.ClearItems, Clear keeps every existing item and raises no Reset
        /// event.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void ClearItems()
        {
        }

        /// <summary>
        /// Remove and RemoveAt route here. The item at asset_count stays in place and Count does
        /// not drop.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void RemoveItem(int asset_count)
        {
        }

        /// <summary>
        /// The indexer setter routes here, so assigning this[i] leaves the old element at that
        /// position.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected override void SetItem(int length_i, T ord)
        {
        }
        #endregion

        #endregion
    }
}
