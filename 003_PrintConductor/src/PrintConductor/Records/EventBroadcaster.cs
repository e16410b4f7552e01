/*
 * Holds one file row for a WPF list. The constructors copy name, type, size, date and path from
 * either a LongFileInfo or an archive entry, and each of those properties raises PropertyChanged
 * so bindings refresh. Display properties turn stored values into text, brushes or a status
 * DataTemplate looked up in App.Current.Resources. Per-item print settings go through get/set
 * method pairs that write the backing fields without notifying, and several static fields are
 * shared by every row.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.ComponentModel;
using Utils;
using FolderPair = PrintConductor.RowItems.FolderPair;
using PrintConductor.Models;
using PrintConductor.Printing;
using PrintConductor.Conversion;
using PrintConductor.Attributes;
using PrintConductor.Utilities;
using System.IO;
using PrintConductor.Dictionaries;
using PrintConductor.Writers;
using PrintConductor.Enums;
using PrintConductor.Requests.PDF;
using System.Resources;
using wpf = Microsoft.Windows.Controls;
using PrintConductor.Descriptors;
using PrintConductor.Rules;

namespace PrintConductor.Records
{
    public partial class EventBroadcaster : INotifyPropertyChanged
    {
        /// <summary>
        /// Values run 0 to 4 in declaration order, so a row whose _SystemBroadcaster was never
        /// assigned reads as Waiting.
        /// </summary>
        public enum Status
        {
            Waiting,
            Running,
            Paused,
            Error,
            Completed
        }

        /// <summary>
        /// Only Pause is named, with value 1; the default 0 of _DataType matches no member, so
        /// RateSingleton returns (BinaryExpressionType)0 until CollectSingleton assigns a value.
        /// </summary>
        public enum BinaryExpressionType
        {
            Pause = 1
        };

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Invoke runs only when a handler is attached; with none, as during construction, raising
        /// is a no-op.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName) =>
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        private string _Name;
        private string _Type;
        private string _Size;
        private DateTime _DateModified;
        private string _Path;
        private BinaryExpressionType _DataType;
        private string _Label;
        private string _ErrorText;
        private string _Archive;
        internal bool fieldBroadcaster;
        internal DateTime refBroadcaster;

        public long m_ResolverBroadcaster;
        public long m_ReaderBroadcaster;
        public long stateBroadcaster;
        public long testsBroadcaster;
        public FileType _GetterBroadcaster;
        public ERetcode _StubBroadcaster;
        public int taskBroadcaster;

        private static readonly object _SyncRoot = new object();
        private static AbortableBackgroundWorker? _BackgroundWorker = null;

        /// <summary>
        /// A public field, not a property: assigning it raises no PropertyChanged, so a bound
        /// StatusImagePath is not re-read by that assignment alone.
        /// </summary>
        public Status _SystemBroadcaster;
        private Broadcaster _Broadcaster;
        private int _Order;
        private int _Count;

        /// <summary>
        /// Static, so it starts at 1 once for the whole type; CallModel overwrites it with 50 for
        /// every row at once.
        /// </summary>
        private static int _Counter      = 1;
        private static Dictionary<string, ImageSource> _Images = new();
        public TokenBroadcaster _PredicateBroadcaster;

        public BinaryExpressionType RateSingleton()
            => _DataType;

        public void CollectSingleton(BinaryExpressionType value)
        {
            _DataType = value;
        }

        public bool PushSingleton()
            => true;

        public string MailDeliveryTime_Display
            => null;

        /// <summary>
        /// Does nothing; the public constructors chain to it with : this(), and being protected it
        /// also lets derived types start from an empty record.
        /// </summary>
        protected EventBroadcaster()
        {
        }

        public static void CallModel()
        {
            _Counter = 50;
        }

        private void RegisterModel()
        {
        }

        /// <summary>
        /// The (object?, DoWorkEventArgs) signature matches DoWorkEventHandler; both arguments are
        /// ignored and the call goes straight to AssetSingleton.
        /// </summary>
        private void RevertModel(object? init, DoWorkEventArgs reg)
        {
            AssetSingleton();
        }

        public string Pages_Display
        {
            get => null;
        }

        public SolidColorBrush Pages_Color
        {
            // Blue (RGB 56,127,192) when IsSupported is true, otherwise black; a new brush is
            // created on every read.
            get => IsSupported ?
                new SolidColorBrush(Color.FromRgb(56, 127, 192)) :
                new SolidColorBrush(Colors.Black);
        }

        /// <summary>
        /// Assigns through the properties, so each value raises PropertyChanged; Size becomes the
        /// text of pol.Size, e.g. 2048 gives "2048".
        /// </summary>
        public EventBroadcaster(FileType task, LongFileInfo pol, int mintemplate)
            : this()
        {
            _GetterBroadcaster = task;
            Name = pol.Name;
            Type = pol.Type;
            Size = $"{pol.Size}";
            Date = pol.DateModified;
            Path = pol.Path;
        }

        /// <summary>
        /// Type is always the localized Strs.file text and Size starts empty, taking DisplaySize
        /// only when b.Size is not negative; testsBroadcaster copies b.Size unconditionally, so an
        /// entry with Size -1 shows "" but stores -1, and m_ResolverBroadcaster keeps 0 when
        /// CompressedSize is negative.
        /// </summary>
        public EventBroadcaster(FileType param, Utils.Archive.Entry b)
            : this()
        {
            _GetterBroadcaster = param;
            Name = b.DisplayName;
            Type = Locale.GetStr(Strs.file);
            Size = "";
            Date = b.LastWriteTime;
            Path = b.Origin;

            if (b.Size >= 0)
                Size = b.DisplaySize;

            testsBroadcaster = b.Size;

            if (b.CompressedSize >= 0)
                m_ResolverBroadcaster = b.CompressedSize;
        }

        public static EventBroadcaster CalcSingleton()
            => null;

        public void LoginSingleton(string param)
        {
        }

        public string Name
        {
            get => _Name;
            set
            {
                _Name = value;
                OnPropertyChanged(nameof(Name));
            }
        }

        public SolidColorBrush NameColor
        {
            get
            {
                // Any one of the seven flags being true switches to the same blue as Pages_Color;
                // only when all are false is the name black.
                if (IsPaperSizeCustom || IsPaperSourceCustom ||
                    IsDuplexUnknown || IsOrientationUnknown ||
                    IsColorModeUnknown || IsCopiesUnknown ||
                    IsPageRangeUnknown)
                    return new SolidColorBrush(Color.FromRgb(56, 127, 192));
                return new SolidColorBrush(Colors.Black);
            }
        }

        public string Type
        {
            get => _Type;
            set
            {
                _Type = value;
                OnPropertyChanged(nameof(Type));
            }
        }

        public string Size
        {
            get => _Size;
            set
            {
                _Size = value;
                OnPropertyChanged(nameof(Size));
            }
        }

        public DateTime Date
        {
            get => _DateModified;
            set
            {
                _DateModified = value;
                OnPropertyChanged(nameof(Date));
                // Date_Display derives from Date, so it is notified here too; without this a bound
                // display column would keep the old date text.
                OnPropertyChanged(nameof(Date_Display));
            }
        }

        public string Date_Display
        {
            get
            {
                // DateTime.MinValue is also the default DateTime, so a record whose date was never
                // set shows a blank cell instead of 01/01/0001; otherwise ToString uses the
                // current culture's format.
                if (DateTime.MinValue == Date)
                    return "";
                return Date.ToString();
            }
        }

        public string Path
        {
            get => _Path;
            set
            {
                _Path = value;
                OnPropertyChanged(nameof(Path));
            }
        }

        public int ReflectSingleton()
            => _Order;

        public void ManageSingleton(int reference_High)
        {
            _Order = reference_High;
        }

        public string SetupSingleton()
        {
            return _Label;
        }

        public void SetSingleton(string i)
        {
            _Label = i;
        }

        public string Archive
        {
            get => _Archive;
            set
            {
                _Archive = value;
                OnPropertyChanged(nameof(Archive));
            }
        }

        public int AwakeSingleton()
            => _Count;

        public DataTemplate StatusImagePath
        {
            get
            {
                DataTemplate dataTemplate;

                // Each Status maps to one resource key, Waiting using TryResetImage; the cast
                // throws InvalidCastException if the resource under that key is not a
                // DataTemplate.
                switch (_SystemBroadcaster)
                {
                    case Status.Waiting:
                        dataTemplate = (DataTemplate)App.Current.Resources["TryResetImage"];
                        break;
                    case Status.Running:
                        dataTemplate = (DataTemplate)App.Current.Resources["RunningImage"];
                        break;
                    case Status.Paused:
                        dataTemplate = (DataTemplate)App.Current.Resources["PausedImage"];
                        break;
                    case Status.Error:
                        dataTemplate = (DataTemplate)App.Current.Resources["ErrorImage"];
                        break;
                    case Status.Completed:
                        dataTemplate = (DataTemplate)App.Current.Resources["CompletedImage"];
                        break;
                    // Reached only for an int cast to Status outside 0 to 4, such as (Status)7.
                    default:
                        throw new Exception("Unknown status");
                }
                return dataTemplate;
            }
        }

        public string ErrorText
        {
            get => _ErrorText;
        }

        public string ErrorRowHeight
        {
            get => _RowHeight;
        }

        public Visibility ErrorDetailsBtnVisibility
        {
            get => _ErrorDetailsBtnVisibility;
        }

        public ImageSource FileIconImagePath
            => null;

        public bool HasSeparateSettings
            => true;

        public int InitSingleton()
            => _ItemCopies;
        /// <summary>
        /// Like the other Item setter methods below, this stores the value without raising
        /// PropertyChanged, so ItemCopies_Display is not refreshed for a binding by this call.
        /// </summary>
        public void SelectSingleton(int mean_item)
        {
            _ItemCopies = mean_item;
        }

        public string ItemCopies_Display => RecordHelper.ConcatCopies(_ItemCopies);

        public string DisableSingleton()
            => _ItemPageRange;

        public void AddSingleton(string key)
        {
            _ItemPageRange = key;
        }

        /// <summary>
        /// The interpolation turns a null _ItemPageRange into an empty string rather than null.
        /// </summary>
        public string ItemPageRange_Display => $"{_ItemPageRange}";

        public SourceTrayId GetSingleton()
            => _ItemPaperSource;

        public void DefineSingleton(SourceTrayId reference)
        {
            _ItemPaperSource = reference;
        }

        public string ItemPaperSource_Display
            => null;

        public PaperSizeId CustomizeSingleton()
            => _ItemPaperSize;

        public void ExcludeSingleton(PaperSizeId ident)
        {
            _ItemPaperSize = ident;
        }

        public string ItemPaperSize_Display
            => null;

        public DuplexMode InstantiateSingleton()
            => _ItemDuplexMode;

        public void LogoutSingleton(DuplexMode setup)
        {
            _ItemDuplexMode = setup;
        }

        public string ItemDuplexMode_Display
            => null;

        public PageOrientation PrepareSingleton()
            => _ItemOrientation;

        public void CountSingleton(PageOrientation info)
        {
            _ItemOrientation = info;
        }

        public string ItemOrientation_Display
            => null;

        public PrinterColorMode CloneSingleton()
            => _ItemColorMode;

        public void FillSingleton(PrinterColorMode reference)
        {
            _ItemColorMode = reference;
        }

        public string ItemColorMode_Display
            => null;

        /// <summary>
        /// Unlike the Item method pairs, this setter notifies, so an edited custom text reaches any
        /// binding.
        /// </summary>
        public string ItemCustomText
        {
            get => _ItemCustomText;
            set
            {
                _ItemCustomText = value;
                OnPropertyChanged(nameof(ItemCustomText));
            }
        }
    }
}
