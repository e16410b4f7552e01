/*
 * A WPF binding converter whose Convert and ConvertBack both return null for every input. Its
 * static constructor calls PublisherContainerDescriptor.RegisterTest once, before the first
 * instance is created or any static member is used.
 */
namespace PrintConductor.Collections
{
    #region Using Directives

    using System;
    using System.Globalization;

    #endregion

    public class ObjectBaseCollection : System.Windows.Data.IValueConverter
    {
        #region IValueConverter Members

        #region Public Methods

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object System.Windows.Data.IValueConverter.Convert(object config, Type cust, object dic, CultureInfo instance2)
        {
            // Neither the source value, target type, parameter nor culture is read, so the binding
            // target receives null for every source.
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object System.Windows.Data.IValueConverter.ConvertBack(object reference, Type cust, object proc, CultureInfo cfg2)
        {
            // Returns null for any target value, so a two-way binding gets null as the value to
            // write back to its source.
            return null;
        }
        #endregion

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ObjectBaseCollection"/> class.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ObjectBaseCollection()
        {
        }

        static ObjectBaseCollection()
        {
            global::PrintConductor.Descriptors.PublisherContainerDescriptor.RegisterTest();
        }
        #endregion
    }
}
