/*
 * A DependencyObject that declares seventeen static DependencyProperty fields and registers them
 * in its static constructor, but only when BroadcasterStruct.CreateError(384) returns true;
 * otherwise all seventeen stay null. In order, the registered property types match the types of
 * the seventeen CLR properties declared below. Those CLR getters return fixed constants rather
 * than calling GetValue, and their setters have empty bodies. The instance methods return null or
 * 0, or do nothing. Three private handlers take ExecutedRoutedEventArgs and one takes EventArgs,
 * so they match the delegates that CommandBinding.Executed and plain .NET events expect.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using Microsoft.Win32;
using PrintConductor.Database;
using Utils.Threading;
using MessageBox = System.Windows.MessageBox;
using System.Runtime.CompilerServices;
using PrintConductor.Importers;
using PrintConductor.Serialization;

namespace PrintConductor.Items
{
    public partial class CustomerStructItem : DependencyObject
    {
        /// <summary>
        /// Public, mutable field of the nested RecordMerchantProperty type; no member of this class
        /// assigns or reads it, so any value it holds is set by outside code.
        /// </summary>
        public CustomerStructItem.RecordMerchantProperty _ListenerClient;
        /// <summary>
        /// No member shown here reads or writes this field, so it keeps its default of null.
        /// </summary>
        private MapperEntry m_ReaderClient;

        /// <summary>
        /// These identifiers are assigned only inside the guarded block of the static constructor,
        /// so each one is null when that guard fails; passing a null property to GetValue or
        /// SetValue throws ArgumentNullException.
        /// </summary>
        public static readonly DependencyProperty _DecoratorClient;
        public static readonly DependencyProperty m_ObjectClient;
        public static readonly DependencyProperty m_RegClient;
        public static readonly DependencyProperty _WorkerClient;
        public static readonly DependencyProperty _DatabaseClient;
        public static readonly DependencyProperty m_TokenizerClient;
        public static readonly DependencyProperty m_WrapperClient;
        public static readonly DependencyProperty interceptorClient;
        public static readonly DependencyProperty paramsClient;
        public static readonly DependencyProperty m_PrototypeClient;
        public static readonly DependencyProperty m_SetterClient;
        public static readonly DependencyProperty _ImporterClient;
        public static readonly DependencyProperty _IteratorClient;
        public static readonly DependencyProperty m_SpecificationClient;
        public static readonly DependencyProperty mappingClient;
        public static readonly DependencyProperty m_SystemClient;
        public static readonly DependencyProperty m_MethodClient;

        /// <summary>
        /// Returns null on every call, not the m_ReaderClient field, so callers must handle a null
        /// MapperEntry.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public MapperEntry ValidateStatus()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public CustomerStructItem()
        {
        }
        
        /// <summary>
        /// This method and the next two each return null, so any caller that registers or inspects
        /// the returned CommandBinding must check for null first.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public CommandBinding RemoveStatus() =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public CommandBinding DeleteStatus() =>
            null;
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public CommandBinding PatchStatus() =>
            null;
        /// <summary>
        /// Typed as the non-generic IEnumerable, like the first registration; the getter returns
        /// null and the setter body is empty, so an assigned value is not kept.
        /// </summary>
        public System.Collections.IEnumerable Editors
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        /// <summary>
        /// Typed as object; its registration uses a boxed int 0 as default, while this getter
        /// returns null.
        /// </summary>
        public object CurrentEditor
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public IValueConverter InterfaceConverter
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// The string registrations in the static constructor default to the empty string, but this
        /// getter returns null, so callers should treat null and empty alike.
        /// </summary>
        public string TextToFind
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public string ReplacementText
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// This getter and the other bool getters return true, whereas six bool registrations
        /// default to false and only the last two default to true.
        /// </summary>
        public bool UseWildcards
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool SearchUp
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool CaseSensitive
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool UseRegEx
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool WholeWord
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool AcceptsReturn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        /// <summary>
        /// Returns the type's default value, the same value given as the default of its
        /// registration.
        /// </summary>
        public CustomerStructItem.OleMessageBoxResult SearchIn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                default(CustomerStructItem.OleMessageBoxResult);
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        /// <summary>
        /// This getter and WindowTop return 0.0, while both double registrations default to 100.0.
        /// </summary>
        public double WindowLeft
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                0.0;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public double WindowTop
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                0.0;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool ShowSearchIn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        public bool AllowReplace
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                true;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }
        /// <summary>
        /// Returns null, the same as the default of the Window registration.
        /// </summary>
        public Window OwnerWindow
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get =>
                null;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// Returns null each time, so callers need a null check before using the
        /// SetterProducerImporter.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private SetterProducerImporter RestartInstance() =>
            null;

        /// <summary>
        /// The optional flag defaults to false; the result is null for either value of the flag.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private SetterProducerImporter SearchInstance(bool evaluatei = false) =>
            null;

        /// <summary>
        /// Returns null for both flag values, so calling a Regex member such as IsMatch on the
        /// result throws NullReferenceException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public System.Text.RegularExpressions.Regex QueryInstance(bool checkvalue = false) =>
            null;
        /// <summary>
        /// This flag defaults to true, unlike the other optional flags in this class, which default
        /// to false; the body is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AssetInstance(bool rejectinfo = true)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void StartInstance()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetupInstance()
        {
        }

        /// <summary>
        /// Accepts any object, including null, and has no effect.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void InsertInstance(object item)
        {
        }

        /// <summary>
        /// The optional flag defaults to false; the body ignores both arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ChangeInstance(object instance, bool ispol = false)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PushInstance(bool islast = false)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void UpdateInstance()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AddInstance()
        {
        }

        /// <summary>
        /// Runs once, before the type is first used, and its steps run in a fixed order:
        /// InterruptError, then the CreateError(384) guard, then RateError and
        /// FieldStruct.ChangeTests before any property is registered.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static CustomerStructItem()
        {
            BroadcasterStruct.InterruptError();
            // When this returns false, none of the seventeen registrations run, and every
            // DependencyProperty field stays null for the rest of the process.
            if (BroadcasterStruct.CreateError(384))
            {
                BroadcasterStruct.RateError();
                PrintConductor.Composer.FieldStruct.ChangeTests();
                // Each name comes from PostError with its own integer; Register throws when two
                // registrations on the same owner type use one name, so these arguments must yield
                // distinct strings.
                _DecoratorClient = DependencyProperty.Register(BroadcasterStruct.PostError(55724), typeof(System.Collections.IEnumerable), typeof(CustomerStructItem), new PropertyMetadata(null));
                // A boxed int 0 is a valid default only because the property type is object; for a
                // typed property, Register needs a default of exactly that type.
                m_ObjectClient = DependencyProperty.Register(BroadcasterStruct.PostError(55742), typeof(object), typeof(CustomerStructItem), new PropertyMetadata(0));
                m_RegClient = DependencyProperty.Register(BroadcasterStruct.PostError(55772), typeof(IValueConverter), typeof(CustomerStructItem), new PropertyMetadata(null));
                // From here on the registrations use UIPropertyMetadata; both string defaults are
                // the empty string, not null.
                _WorkerClient = DependencyProperty.Register(BroadcasterStruct.PostError(55812), typeof(string), typeof(CustomerStructItem), new UIPropertyMetadata(""));
                _DatabaseClient = DependencyProperty.Register(BroadcasterStruct.PostError(55836), typeof(string), typeof(CustomerStructItem), new UIPropertyMetadata(""));
                // First of six consecutive bool registrations, all defaulting to false.
                m_TokenizerClient = DependencyProperty.Register(BroadcasterStruct.PostError(55870), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(false));
                m_WrapperClient = DependencyProperty.Register(BroadcasterStruct.PostError(55898), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(false));
                interceptorClient = DependencyProperty.Register(BroadcasterStruct.PostError(55918), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(false));
                paramsClient = DependencyProperty.Register(BroadcasterStruct.PostError(55948), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(false));
                m_PrototypeClient = DependencyProperty.Register(BroadcasterStruct.PostError(55968),typeof(bool),typeof(CustomerStructItem),new UIPropertyMetadata(false));
                m_SetterClient = DependencyProperty.Register(BroadcasterStruct.PostError(55990), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(false));
                // Defaults to default(OleMessageBoxResult), the same value the SearchIn getter
                // returns.
                _ImporterClient = DependencyProperty.Register(BroadcasterStruct.PostError(56020), typeof(CustomerStructItem.OleMessageBoxResult), typeof(CustomerStructItem), new UIPropertyMetadata(default(CustomerStructItem.OleMessageBoxResult)));
                // The default is written as 100.0 so that it boxes as a double; a literal 100
                // would box as int, and Register would throw ArgumentException for the type
                // mismatch.
                _IteratorClient = DependencyProperty.Register(BroadcasterStruct.PostError(56040), typeof(double), typeof(CustomerStructItem), new UIPropertyMetadata(100.0));
                m_SpecificationClient = DependencyProperty.Register(BroadcasterStruct.PostError(56064), typeof(double), typeof(CustomerStructItem), new UIPropertyMetadata(100.0));
                // This registration and the next are the only bool registrations that default to
                // true.
                mappingClient = DependencyProperty.Register(BroadcasterStruct.PostError(56086), typeof(bool), typeof(CustomerStructItem), new UIPropertyMetadata(true));
                m_SystemClient = DependencyProperty.Register(BroadcasterStruct.PostError(56114), typeof(bool),typeof(CustomerStructItem),new UIPropertyMetadata(true));
                // A null default is valid here because Window is a reference type.
                m_MethodClient = DependencyProperty.Register(BroadcasterStruct.PostError(56142), typeof(Window), typeof(CustomerStructItem), new UIPropertyMetadata(null));
            }
        }

        /// <summary>
        /// Its signature matches EventHandler, so it can be subscribed to any plain event; the body
        /// is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InitInstance(object value, EventArgs visitor)
        {
        }

        /// <summary>
        /// This handler and the next two match ExecutedRoutedEventHandler, the delegate that
        /// CommandBinding.Executed expects; each has an empty body, so a command bound to them runs
        /// no code of its own.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CountInstance(object param, ExecutedRoutedEventArgs b)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SetInstance(object task, ExecutedRoutedEventArgs col)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RevertInstance(object key, ExecutedRoutedEventArgs connection)
        {
        }
    }
}
