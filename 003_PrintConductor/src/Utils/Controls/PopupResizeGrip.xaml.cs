/*
 * Lets a thumb placed inside a Popup resize that popup by dragging. When the thumb loads, its
 * nearest logical Popup ancestor is found and kept in a field. Each drag step then changes the
 * popup's width, height or both, chosen by the thumb's cursor, and clamps the result to the
 * popup's min and max sizes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Utils.Controls {
    public partial class PopupResizeGrip : UserControl {
        public PopupResizeGrip() {
            InitializeComponent();
        }

        private Popup Popup;

        /// <summary>
        /// If no Popup ancestor is found, the field stays null and every later drag does nothing.
        /// </summary>
        private void Thumb_Loaded(object sender, RoutedEventArgs e) {
            Popup = Func.FindLogicalAncestor(this, x => x is Popup) as Popup;
        }

        private void Thumb_DragDelta(object sender, DragDeltaEventArgs e) {
            // Replaces this: ResizeMode="CanResizeWithGrip" which doesn't work in Popup controls - https://stackoverflow.com/questions/2387329/wpf-statusbar-in-popup-resize-thumb-not-shown.
            if (Popup != null) {
                if (sender is Thumb thumb) {
                    if (thumb.Cursor == Cursors.SizeWE || thumb.Cursor == Cursors.SizeNWSE) {
                        // A NaN width means the popup sizes itself, and NaN plus any change stays
                        // NaN. Seeding 200 gives the clamp below a real number to work from.
                        if (double.IsNaN(Popup.Width)) {
                            Popup.Width = 200;
                        }

                        // With Width 300, a change of -250 and MinWidth 100, Max gives 100, so the
                        // width stops at the minimum.
                        Popup.Width = Math.Min(Popup.MaxWidth, Math.Max(Popup.Width + e.HorizontalChange, Popup.MinWidth));
                    }

                    if (thumb.Cursor == Cursors.SizeNS || thumb.Cursor == Cursors.SizeNWSE) {
                        Popup.Height = Math.Min(Popup.MaxHeight, Math.Max(Popup.Height + e.VerticalChange, Popup.MinHeight));
                    }
                }
            }
        }
    }
}
