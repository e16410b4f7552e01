/*
 * Declares a DependencyObject that holds auto-implemented string, bool, double, enum and Window
 * properties and registers seventeen dependency properties. The static constructor first runs
 * RepositoryConfiguration and DatabaseReaderAdapter setup calls. It then registers each property
 * under a name that RepositoryConfiguration.InitWatcher returns for a numeric argument, and stores
 * each result in a static readonly field. Every method and handler shown either has an empty body
 * or returns null. Calling any of them therefore changes no state and hands back nothing usable.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Controls;
using Microsoft.Win32;
using PrintConductor.Adapter;
using PrintConductor.Common;
using PrintConductor.Roles;

namespace PrintConductor.Consumers
{
    public partial class ContextStubConsumer : DependencyObject
    {
        #region Initiators
        /// <summary>
        /// Runs once per AppDomain, before the first instance is created or a static field is read.
        /// The four setup calls run in the order written, and all of them run before any
        /// InitWatcher call below.
        /// </summary>
        static ContextStubConsumer()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
            RepositoryConfiguration.PopWatcher();
            DatabaseReaderAdapter.IncludeSystem();
            // DependencyProperty.Register throws ArgumentException when a name is already
            // registered for the same owner type. Each InitWatcher argument must therefore yield a
            // distinct name. An exception here surfaces as a TypeInitializationException the first
            // time the type is touched.
            mappingStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84092), typeof(IEnumerable), typeof(ContextStubConsumer), new PropertyMetadata(null));
            // The boxed default must match the declared type: int 0 matches typeof(int), so
            // registration passes its type check.
            m_ExporterStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84110), typeof(int), typeof(ContextStubConsumer), new PropertyMetadata(0));
            // The first three registrations use plain PropertyMetadata. The rest use
            // UIPropertyMetadata, which adds the option to forbid animation but leaves the
            // default-value handling the same.
            publisherStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84140), typeof(IValueConverter), typeof(ContextStubConsumer), new PropertyMetadata(null));
            // The string defaults are the empty string rather than null, so reading these values
            // through GetValue on a fresh instance gives "".
            _AttrStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84180), typeof(string), typeof(ContextStubConsumer), new UIPropertyMetadata(""));
            schemaStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84204), typeof(string), typeof(ContextStubConsumer), new UIPropertyMetadata(""));
            m_ProcStatus = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84238), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            m_EventAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84266), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            stubAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84286), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            m_StatusAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84316), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            _AdvisorAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84336), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            predicateAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84358), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata(false));
            // Default is the Left member of ErrorIconAlignment, the same enum type as SearchIn.
            m_ReaderAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84388), typeof(ErrorIconAlignment), typeof(ContextStubConsumer), new UIPropertyMetadata(ErrorIconAlignment.Left));
            // The cast is required: a boxed int 100 would fail the type check for a double
            // property and make Register throw. With the cast, GetValue on a new instance returns
            // 100.0.
            configurationAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84408), typeof(double), typeof(ContextStubConsumer), new UIPropertyMetadata((double)100));
            _AttributeAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84432), typeof(double), typeof(ContextStubConsumer), new UIPropertyMetadata((double)100));
            // The literal true is already a bool, so this cast changes nothing about the stored
            // default.
            valueAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84454), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata((bool)true));
            dicAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84482), typeof(bool), typeof(ContextStubConsumer), new UIPropertyMetadata((bool)true));
            // A Style-typed property defaulting to null, so no style applies until a value is set.
            refAdvisor = DependencyProperty.Register(RepositoryConfiguration.InitWatcher(84510), typeof(Style), typeof(ContextStubConsumer), new UIPropertyMetadata(null));
        }
        #endregion
        #region Properties
        /// <summary>
        /// An auto-property with its own backing storage. Setting it does not go through SetValue,
        /// so it raises no dependency-property change notification and is not a binding target
        /// through the registered properties.
        /// </summary>
        public string TextToFind
        {
            get;
            set;
        }

        public string ReplacementText
        {
            get;
            set;
        }

        public bool UseWildcards
        {
            get;
            set;
        }

        public bool SearchUp
        {
            get;
            set;
        }

        public bool CaseSensitive
        {
            get;
            set;
        }

        public bool UseRegEx
        {
            get;
            set;
        }

        public bool WholeWord
        {
            get;
            set;
        }

        public bool AcceptsReturn
        {
            get;
            set;
        }

        public ErrorIconAlignment SearchIn
        {
            get;
            set;
        }

        /// <summary>
        /// As auto-properties, WindowLeft and WindowTop start at 0.0 on a new instance. The 100
        /// defaults given at registration apply only to values read with GetValue.
        /// </summary>
        public double WindowLeft
        {
            get;
            set;
        }

        public double WindowTop
        {
            get;
            set;
        }

        public bool ShowSearchIn
        {
            get;
            set;
        }

        public bool AllowReplace
        {
            get;
            set;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Null until a caller assigns it. Nothing shown reads it.
        /// </summary>
        public Window OwnerWindow
        {
            get;
            set;
        }

        /// <summary>
        /// Returns null. Any caller that dereferences the result must check for null first.
        /// </summary>
        private ErrorAdvisorRole ForgotRef()
        {
            return null;
        }

        private ErrorAdvisorRole SetRef(bool isinfo = false)
        {
            return null;
        }

        /// <summary>
        /// Returns null for both values of isvalue. Code that calls Match or IsMatch on the result
        /// needs a null check.
        /// </summary>
        public Regex RestartRef(bool isvalue = false)
        {
            return null;
        }

        /// <summary>
        /// The optional argument defaults to true, unlike the false defaults on most other optional
        /// flags here. Either way the body does nothing.
        /// </summary>
        public void MapRef(bool isv = true)
        {
            
        }

        public void DeleteRef()
        {
            
        }

        public void CountRef()
        {
            
        }

        public void AssetRef(object param)
        {
            
        }

        public void ComputeRef(object info, bool addvisitor = false)
        {
            
        }

        public void FlushRef(bool containsfirst = false)
        {
            
        }

        public void PopRef()
        {
            
        }

        public void Replace()
        {
            
        }

        public void InitRef()
        {
            
        }
        #endregion

        #region Members
        /// <summary>
        /// A public mutable field that is null until assigned from outside. Nothing shown reads or
        /// writes it.
        /// </summary>
        public StrategyAdvisorRole observerStatus;
        #endregion

        #region Dependencies
        #region mappingStatus

        /// <summary>
        /// Each static readonly field can be assigned only in the static constructor. All of them
        /// are non-null once that constructor finishes without an exception.
        /// </summary>
        public static readonly DependencyProperty mappingStatus;

        #endregion

        #region m_ExporterStatus

        public static readonly DependencyProperty m_ExporterStatus;

        #endregion

        #region publisherStatus

        public static readonly DependencyProperty publisherStatus;

        /// <summary>
        /// The getter always returns null and the setter discards its value. For example, assigning
        /// a list and then reading Editors back yields null.
        /// </summary>
        public IEnumerable Editors
        {
            get { return null; }
            set { }
        }

        /// <summary>
        /// Behaves like Editors: any value assigned is dropped and reads return null.
        /// </summary>
        public object CurrentEditor
        {
            get { return null; }
            set { }
        }

        /// <summary>
        /// Stores whatever converter is assigned, including null, with no validation.
        /// </summary>
        public IValueConverter InterfaceConverter
        {
            get;
            set;
        }
        #endregion

        #region _AttrStatus

        public static readonly DependencyProperty _AttrStatus;
        #endregion

        #region schemaStatus

        public static readonly DependencyProperty schemaStatus;
        private PrintConductor.Stubs.PrinterStatusStub _MerchantStatus;

        #endregion

        #region m_ProcStatus

        public static readonly DependencyProperty m_ProcStatus;
        #endregion

        #region m_EventAdvisor

        public static readonly DependencyProperty m_EventAdvisor;
        #endregion

        #region stubAdvisor

        public static readonly DependencyProperty stubAdvisor;
        #endregion

        #region m_StatusAdvisor

        public static readonly DependencyProperty m_StatusAdvisor;
        #endregion

        #region _AdvisorAdvisor

        public static readonly DependencyProperty _AdvisorAdvisor;
        #endregion

        #region predicateAdvisor

        public static readonly DependencyProperty predicateAdvisor;
        #endregion

        #region m_ReaderAdvisor

        public static readonly DependencyProperty m_ReaderAdvisor;
        #endregion

        #region configurationAdvisor

        public static readonly DependencyProperty configurationAdvisor;
        #endregion

        #region _AttributeAdvisor

        public static readonly DependencyProperty _AttributeAdvisor;
        #endregion

        #region valueAdvisor

        public static readonly DependencyProperty valueAdvisor;
        #endregion

        #region dicAdvisor

        public static readonly DependencyProperty dicAdvisor;
        /// <summary>
        /// Returns null whatever the instance state is.
        /// </summary>
        public PrintConductor.Stubs.PrinterStatusStub RunRef()
        {
            return null;
        }

        /// <summary>
        /// InterruptRef, ReflectRef and LogoutRef each return null in place of a CommandBinding, so
        /// none of them gives a binding that can be registered.
        /// </summary>
        public CommandBinding InterruptRef()
        {
            return null;
        }

        public CommandBinding ReflectRef()
        {
            return null;
        }

        public CommandBinding LogoutRef()
        {
            return null;
        }
        #endregion

        #region refAdvisor

        public static readonly DependencyProperty refAdvisor;
        #endregion
        #endregion

        #region Handlers
        /// <summary>
        /// Matches the EventHandler signature, so it can be attached to any plain .NET event. The
        /// body does nothing with its arguments.
        /// </summary>
        private void TestRef(object last, EventArgs counter)
        {

        }

        /// <summary>
        /// Matches ExecutedRoutedEventHandler, so it fits a CommandBinding's Executed event. The
        /// body ignores the routed event arguments and leaves Handled unchanged.
        /// </summary>
        private void InsertRef(object instance, ExecutedRoutedEventArgs ord)
        {

        }

        private void SelectRef(object asset, ExecutedRoutedEventArgs second)
        {

        }

        private void PublishRef(object init, ExecutedRoutedEventArgs pred)
        {
            
        }
        #endregion
    }
}
