/*
 * A WPF window whose constructor only loads its XAML-defined content, and whose routed-event and
 * hyperlink-navigation handlers all have empty bodies, so raising any of them has no effect. Three
 * nested types sit beside it: a serializable singleton with a slot for a navigation handler, a
 * list-item class whose four properties each return null, and a class whose one method returns a
 * default RC. The window and each nested class call TestThreadConsumer.ConnectImporter from a
 * static constructor, so that call runs once per type before the type is first used.
 */
using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Managers;
using PrintConductor.Specifications;
using RC = Utils.RC;
using Utils.Consumers;

using System.Windows.Controls;
using System.Windows.Media;
using Utils.AppsInfo;

namespace PrintConductor.Annotations
{
    public partial class InitializerValueAnnotation : Window
    {
        #region Fields (3) 

        /// <summary>
        /// Holds FactoryFilter items. Because it is readonly it can only be set during
        /// construction, and the constructor here does not set it.
        /// </summary>
        private readonly ObservableCollection<FactoryFilter>  m_TagTag;

        /// <summary>
        /// Also readonly, so like the collection above it can only be set during construction.
        /// </summary>
        private readonly AdapterTokenizerManager m_ThreadTag;

        private bool m_ModelTag;

        #endregion Fields 

        #region Constructors (1) 

        public InitializerValueAnnotation()
        {
            // Builds the element tree declared in the paired XAML. Named elements stay null until
            // this runs, so any code touching them has to come after it.
            this.InitializeComponent();
        }

        #endregion Constructors 

        #region Methods (8) 

        // Private Methods (8) 

        private void SearchProxy(object instance, RoutedEventArgs result)
        {
        }

        private void CreateProxy(object config, RoutedEventArgs pred)
        {
        }

        
        /// <summary>
        /// The handler is async void because event-handler signatures require void, and the
        /// attribute suppresses the rule about that. With no await in the body, it finishes
        /// synchronously as soon as it is called.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.MSInternal", "CA908:AvoidTypesThatRequireJitCompilationInPrecompiledAssemblies", Justification = "async void is not a problem for this scenario")]
        private async void InstantiateProxy(object i, System.Windows.Navigation.RequestNavigateEventArgs second)
        {
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.MSInternal", "CA908:AvoidTypesThatRequireJitCompilationInPrecompiledAssemblies", Justification = "async void is not a problem for this scenario")]
        private async void TestProxy(object ident, RoutedEventArgs ord)
        {
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.MSInternal", "CA908:AvoidTypesThatRequireJitCompilationInPrecompiledAssemblies", Justification = "async void is not a problem for this scenario")]
        private async void RateProxy(object sender, RoutedEventArgs attr)
        {
        }

        private void SelectProxy(object def, RoutedEventArgs token)
        {
        }

        
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.MSInternal", "CA908:AvoidTypesThatRequireJitCompilationInPrecompiledAssemblies", Justification = "async void is not a problem for this scenario")]
        private async void DeleteProxy(object setup, RoutedEventArgs counter)
        {
        }

        private void InsertProxy(object instance, RoutedEventArgs attr)
        {
        }

        #endregion Methods 

        #region Nested Types (3) 

        /// <summary>
        /// Serializable singleton. The static constructor fills m_RepositoryFilter exactly once, so
        /// every read of that field gives the same instance.
        /// </summary>
        [Serializable]
        private sealed class ParamFilter
        {
            #region Fields (2) 

            public static readonly ParamFilter m_RepositoryFilter;
            /// <summary>
            /// Public, mutable static slot for a navigation handler. Nothing in this class assigns
            /// it, so it is null until code elsewhere sets it.
            /// </summary>
            public static System.Windows.Navigation.RequestNavigateEventHandler serviceFilter;

            #endregion Fields 

            #region Constructors (1) 


            /// <summary>
            /// The three setup calls run in order before the singleton is created. If any of them
            /// throws, the type fails to initialize, and every later access to ParamFilter throws
            /// TypeInitializationException.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            static ParamFilter()
            {
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
                Utils.Consumers.TestThreadConsumer.PopConnection();
                PrintConductor.Specifications.MessageTokenizer.PatchMessage();
                m_RepositoryFilter = new ParamFilter();
            }

            #endregion Constructors 

            #region Methods (1) 

            // Internal Methods (1) 

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void CheckConnection(object s, System.Windows.Navigation.RequestNavigateEventArgs e)
            {
                
            }
            #endregion Methods 
        }

        /// <summary>
        /// Item type for the window's collection. Both constructors ignore their argument, and the
        /// four private fields are never written. As a result, Name, Exts, ForeColor and
        /// FileIconImagePath return null for every instance.
        /// </summary>
        public class FactoryFilter
        {
            #region Constructors (2) 

            [MethodImpl(MethodImplOptions.NoInlining)]
            public FactoryFilter(string key)
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public FactoryFilter(Utils.AppsInfo.AppItemInfo ident)
            {
            }

            #endregion Constructors 

            #region Properties (4) 

            public string Name
            {
                get
                {
                    string margin = null;
                    return margin;
                }
            }

            public string Exts
            {
                get
                {
                    string control =  null;
                    return control;
                }
            }

            public System.Windows.Media.SolidColorBrush ForeColor
            {
                get
                {
                    System.Windows.Media.SolidColorBrush major = null;
                    return major;
                }
            }

            public System.Windows.Media.ImageSource FileIconImagePath
            {
                get
                {
                    System.Windows.Media.ImageSource any = null;
                    return any;
                }
            }

            #endregion Properties 
            #region Fields (4) 

            private bool m_ConsumerFilter;
            private string pageFilter;
            private string templateFilter;
            private string _PredicateFilter;

            #endregion Fields 

            /// <summary>
            /// Runs once, before the first FactoryFilter is constructed or any static member is
            /// accessed.
            /// </summary>
            static FactoryFilter()
            {
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
            }
        }

        /// <summary>
        /// ViewConnection returns default(RC). That value is null if RC is a class and a zeroed
        /// value if RC is a struct.
        /// </summary>
        private sealed class ExceptionRulesSpec
        {
            #region Constructors (1) 

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ExceptionRulesSpec()
            {
                
            }

            #endregion Constructors 

            #region Methods (1) 

            // Internal Methods (1) 

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal RC ViewConnection()
            {
                var res = default(RC);
                return res;
            }

            #endregion Methods 

            static ExceptionRulesSpec()
            {
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
            }
        }

        #endregion Nested Types

        static InitializerValueAnnotation()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }
    }
}
