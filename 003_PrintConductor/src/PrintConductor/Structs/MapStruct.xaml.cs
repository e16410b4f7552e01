/*
 * A WPF window that also implements INotifyPropertyChanged. It holds stage, step and count
 * counters, two GridLength values, a busy flag, and static tables of titles, subtitles and
 * four-part entries. The type initializer fills the static tables once, and only when
 * StubCandidateLicense.SearchStrategy(456) returns false: six titles, six subtitles and 21
 * entries, each text fetched through CompareStrategy with an integer key. The PropertyChanged
 * accessors store nothing and OnPropertyChanged does nothing, so bindings get no change notices
 * from this window. On the instance side there are five routed-event handlers, Show, Refresh and
 * GetText; FaceSource and GetText both return null.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Licensing;
using PrintConductor.Records;
using PrintConductor.Stubs;
using PrintConductor.Times;
using Common.Attributes;
using Utils.Localization;

namespace PrintConductor.Structs
{
    public partial class MapStruct : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// NoInlining on a type initializer keeps it as a separate frame. The runtime still calls
        /// it exactly once, before the first MapStruct is created or any static field is read.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static MapStruct() {
            // ViewStrategy runs first and unconditionally, before the SearchStrategy check.
            StubCandidateLicense.ViewStrategy();
            // When SearchStrategy(456) returns true, the whole block is skipped and s_titles,
            // s_subtitles and s_entries keep their default of null.
            if (!StubCandidateLicense.SearchStrategy(456))
            {
                // FlushStrategy and then FactoryMethod.AddGlobal run, in that order, before any
                // text is fetched.
                StubCandidateLicense.FlushStrategy();
                Common.FactoryMethod.AddGlobal();
                // Six titles. Each CompareStrategy result is passed to T._ together with an empty
                // string as the second argument.
                s_titles = new string[] { T._(StubCandidateLicense.CompareStrategy(53150), ""), T._(StubCandidateLicense.CompareStrategy(53372), ""), T._(StubCandidateLicense.CompareStrategy(53700), ""), T._(StubCandidateLicense.CompareStrategy(54050), ""), T._(StubCandidateLicense.CompareStrategy(54394), ""), T._(StubCandidateLicense.CompareStrategy(54586), "") };
                // Six subtitles are built the same way, so s_titles and s_subtitles both end up
                // with length 6.
                s_subtitles = new string[] { T._(StubCandidateLicense.CompareStrategy(54794), ""), T._(StubCandidateLicense.CompareStrategy(55014), ""), T._(StubCandidateLicense.CompareStrategy(55190), ""), T._(StubCandidateLicense.CompareStrategy(55446), ""), T._(StubCandidateLicense.CompareStrategy(55610), ""), T._(StubCandidateLicense.CompareStrategy(55798), "") };
                // 21 entries whose four fields each come straight from CompareStrategy, without
                // the T._ wrapping used for titles and subtitles. The keys rise from one field to
                // the next and from one entry to the next.
                s_entries = new IteratorQueue[]
                            {
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(55928), Message=StubCandidateLicense.CompareStrategy(55978), Advice=StubCandidateLicense.CompareStrategy(56034),Detail=StubCandidateLicense.CompareStrategy(56040) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(56076), Message=StubCandidateLicense.CompareStrategy(56122), Advice=StubCandidateLicense.CompareStrategy(56180),Detail=StubCandidateLicense.CompareStrategy(56186) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(56222), Message=StubCandidateLicense.CompareStrategy(56294), Advice=StubCandidateLicense.CompareStrategy(56410),Detail=StubCandidateLicense.CompareStrategy(56694) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(56730), Message=StubCandidateLicense.CompareStrategy(56790), Advice=StubCandidateLicense.CompareStrategy(56862),Detail=StubCandidateLicense.CompareStrategy(57236) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(57272), Message=StubCandidateLicense.CompareStrategy(57328), Advice=StubCandidateLicense.CompareStrategy(57406),Detail=StubCandidateLicense.CompareStrategy(57772) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(57808), Message=StubCandidateLicense.CompareStrategy(57876), Advice=StubCandidateLicense.CompareStrategy(57924),Detail=StubCandidateLicense.CompareStrategy(58294) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(58330), Message=StubCandidateLicense.CompareStrategy(58406), Advice=StubCandidateLicense.CompareStrategy(58530),Detail=StubCandidateLicense.CompareStrategy(58780) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(58816), Message=StubCandidateLicense.CompareStrategy(58882), Advice=StubCandidateLicense.CompareStrategy(58936),Detail=StubCandidateLicense.CompareStrategy(59214) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(59250), Message=StubCandidateLicense.CompareStrategy(59308), Advice=StubCandidateLicense.CompareStrategy(59374),Detail=StubCandidateLicense.CompareStrategy(59686) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(59722), Message=StubCandidateLicense.CompareStrategy(59778), Advice=StubCandidateLicense.CompareStrategy(59852),Detail=StubCandidateLicense.CompareStrategy(60108) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(60144), Message=StubCandidateLicense.CompareStrategy(60206), Advice=StubCandidateLicense.CompareStrategy(60282),Detail=StubCandidateLicense.CompareStrategy(60402) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(60438), Message=StubCandidateLicense.CompareStrategy(60502), Advice=StubCandidateLicense.CompareStrategy(60574),Detail=StubCandidateLicense.CompareStrategy(60688) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(60724), Message=StubCandidateLicense.CompareStrategy(60784), Advice=StubCandidateLicense.CompareStrategy(60868),Detail=StubCandidateLicense.CompareStrategy(61016) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(61052), Message=StubCandidateLicense.CompareStrategy(61118), Advice=StubCandidateLicense.CompareStrategy(61210),Detail=StubCandidateLicense.CompareStrategy(61410) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(61446), Message=StubCandidateLicense.CompareStrategy(61506), Advice=StubCandidateLicense.CompareStrategy(61542),Detail=StubCandidateLicense.CompareStrategy(62402) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(62438), Message=StubCandidateLicense.CompareStrategy(62494), Advice=StubCandidateLicense.CompareStrategy(62540),Detail=StubCandidateLicense.CompareStrategy(62924) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(62960), Message=StubCandidateLicense.CompareStrategy(63012), Advice=StubCandidateLicense.CompareStrategy(63112),Detail=StubCandidateLicense.CompareStrategy(63422) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(63458), Message=StubCandidateLicense.CompareStrategy(63500), Advice=StubCandidateLicense.CompareStrategy(63620),Detail=StubCandidateLicense.CompareStrategy(63836) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(63872), Message=StubCandidateLicense.CompareStrategy(63928), Advice=StubCandidateLicense.CompareStrategy(63974),Detail=StubCandidateLicense.CompareStrategy(64180) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(64216), Message=StubCandidateLicense.CompareStrategy(64260), Advice=StubCandidateLicense.CompareStrategy(64294),Detail=StubCandidateLicense.CompareStrategy(64532) } ,
                    new IteratorQueue(){Caption = StubCandidateLicense.CompareStrategy(64568), Message=StubCandidateLicense.CompareStrategy(64626), Advice=StubCandidateLicense.CompareStrategy(64726),Detail=StubCandidateLicense.CompareStrategy(64900) }
                            };
            }
        }

        /// <summary>
        /// Backing field for PropertyChanged. The add and remove accessors below do not write to
        /// it.
        /// </summary>
        private PropertyChangedEventHandler _propertyChanged;

        /// <summary>
        /// The accessors have empty bodies: a handler passed to add is discarded and remove has
        /// nothing to take away, so subscribing has no lasting effect.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            add{}
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            remove{}
        }
        /// <summary>
        /// Virtual, so a subclass can override it. This body ignores propertyName and raises
        /// nothing.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected virtual void OnPropertyChanged(string propertyName)
        {
        }

        /// <summary>
        /// Stage, step and count are kept per window instance, and each starts at 0.
        /// </summary>
        int _stage;
        int _step;
        int _count;
        /// <summary>
        /// Two GridLength values kept per window; a GridLength can express a pixel, star or auto
        /// size.
        /// </summary>
        GridLength _leftWidth;
        GridLength _rightWidth;
        /// <summary>
        /// Busy flag, false until it is set.
        /// </summary>
        private bool _isBusy;
        /// <summary>
        /// Shared by every MapStruct window; the type initializer either fills these once or leaves
        /// them null.
        /// </summary>
        private static string[] s_titles;
        private static string[] s_subtitles;
        private static IteratorQueue[] s_entries;

        /// <summary>
        /// A plain record of four strings, one record per element of s_entries. The fields are
        /// public so the object initializers in the type initializer can set them.
        /// </summary>
        private class IteratorQueue
        {
            public string Caption, Message, Advice, Detail;

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public IteratorQueue()
            {
            }

            /// <summary>
            /// Runs ViewStrategy once, before the first IteratorQueue is built, which happens when
            /// the outer type initializer fills s_entries.
            /// </summary>
            static IteratorQueue()
            {
                StubCandidateLicense.ViewStrategy();
            }
        }

        /// <summary>
        /// A read-only property with no setter; its getter returns null on every read.
        /// </summary>
        public string FaceSource
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get {
                return null;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public MapStruct()
        {
        }

        /// <summary>
        /// ConcatPredicate, PopPredicate, ChangePredicate, CollectPredicate and ValidatePredicate
        /// share the routed-event handler signature, so each can be attached to a WPF routed event
        /// such as a button Click.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ConcatPredicate(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PopPredicate(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ChangePredicate(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CollectPredicate(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ValidatePredicate(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Takes a minimum value and returns nothing; the body leaves every field as it is.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Show(int minimum)
        {
        }

        /// <summary>
        /// Returns nothing and changes no field.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void Refresh()
        {
        }

        /// <summary>
        /// Returns null on every call, so a caller that formats or measures the result must check
        /// for null first.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string GetText()
        {
            return null;
        }
    }

}
