/*
 * A WPF user control that puts a property grid inside a combo box drop-down, fills the grid from
 * ItemList and exposes its contents as an IniFile through Result. On load it finds the grid in the
 * combo template, fills it and sets an initial Result. Each time the drop-down opens it saves a
 * snapshot of the grid. When it closes, it either commits the grid to Result or restores the
 * snapshot. The OK and Cancel handlers only set isApply and close the drop-down, so Popup_Closed
 * makes that choice.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;
using Utils.Extensions;
using Utils.Helpers;

namespace Utils.Controls {
    public partial class PropertyGridComboBox : UserControl {

        #region Private fields
        /// <summary>
        /// The grid inside the combo box template, found by name in UserControl_Loaded; the popup
        /// handlers use it without a null check, so they rely on Loaded having run first.
        /// </summary>
        private PropertyGrid Pg_pg;
        #endregion

        #region Constructors
        public PropertyGridComboBox() :base() {
            InitializeComponent();
        }
        #endregion

        #region UserControl
        public override void OnApplyTemplate() {
            // Each brush is copied into Resources once, under its Props key, so the template can
            // look it up; setting one of these properties to a different brush later does not
            // replace the entry stored here.
            Resources[Props.ComboBox_Static_Border]     = ComboBox_Static_Border;
            Resources[Props.ComboBox_Static_Background] = ComboBox_Static_Background;
            Resources[Props.ComboBox_Static_Glyph]      = ComboBox_Static_Glyph;
        }
        #endregion

        #region Handlers
        private void UserControl_Loaded(object a, RoutedEventArgs b) {
            // The "as" cast gives null if the named template part is missing or is not a
            // PropertyGrid.
            Pg_pg = PropertyGridCombo.Template.FindName(Props.Pg_pg, PropertyGridCombo) as PropertyGrid;

            if (ItemList != null) {
                // Result is filled only when FromList reports success, so a failed load leaves
                // Result as it was (null by default).
                if (Pg_pg.FromList(ItemList))
                    Result = Pg_pg.ToIni(  );
            }
        }
        #endregion

        #region Property
        #region ItemList
        public PropertyItemList ItemList {
            get { return (PropertyItemList) GetValue(ItemListProperty);  }
            set { SetValue(ItemListProperty, value); } }

        public static readonly DependencyProperty ItemListProperty =
            DependencyProperty.Register(Props.ItemList, typeof(PropertyItemList), typeof(PropertyGridComboBox), new PropertyMetadata(null));
        #endregion ItemList

        #region Result
        public IniFile Result {
            get { return (IniFile) GetValue(ResultProperty);  }
            set { SetValue(ResultProperty, value); } }

        public static readonly DependencyProperty ResultProperty =
            DependencyProperty.Register(Props.Result, typeof(IniFile), typeof(PropertyGridComboBox), new PropertyMetadata(null));
        #endregion Result

        #region MakeTitle
        public Func<IniFile, string> MakeTitle {
            get { return (Func<IniFile, string>) GetValue(MakeTitleProperty); }
            set { SetValue(MakeTitleProperty, value); } }

        public static readonly DependencyProperty MakeTitleProperty =
            DependencyProperty.Register(Props.MakeTitle, typeof(Func<IniFile, string>), typeof(PropertyGridComboBox), new PropertyMetadata(null));
        #endregion MakeTitle
        #endregion

        #region Combo

        // Флаг, показывает, отменили или сохранили результат,
        // если отменили, то Pg возвращается к исходному состоянию
        private bool isApply = false;

        // Объект, хранит состояние, полученное при открытии
        private object InitialState = null;

        #region Handlers
        private void Popup_Opened(object a, EventArgs b) {
            // Reset on every opening so that an OK from an earlier opening does not commit this
            // one.
            isApply = false;

            if ( ItemList != null ) {
                // The grid is filled only when it is empty, so edits committed in earlier openings
                // stay and are not reloaded from ItemList.
                if ( Pg_pg.IsEmpty )
                    Pg_pg.FromList(ItemList);

                // The snapshot taken here is what Popup_Closed restores when the drop-down closes
                // without OK.
                InitialState = Pg_pg.ToList(  );
                Result       = Pg_pg.ToIni(  );
            }
        }

        private void Popup_Closed(object a, EventArgs b) {
            // Closing by any route other than OK, such as Cancel or a click outside, leaves
            // isApply false and so discards the edits.
            if (isApply) {
                // Сохраняем результат, кнопка ОК была нажата в Popup.Closed
                Result = Pg_pg.ToIni(  );
            }
            else {
                // Отменяем результат, кнопка ОК не была нажата в Popup.Closed
                Pg_pg.FromListObj( InitialState );
                // Cleared so that a stale snapshot is not kept after it has been restored.
                InitialState = null;
            }
        }

        private void Button_OK(object a, RoutedEventArgs b) {
            // The flag must be set before the drop-down closes, because closing raises
            // Popup_Closed, which reads it.
            isApply = true;

            PropertyGridCombo.IsDropDownOpen = false;
        }

        private void Button_Cancel(object a, RoutedEventArgs b) {
            // isApply stays false, so Popup_Closed restores the snapshot taken at opening.
            PropertyGridCombo.IsDropDownOpen = false;
        }
        #endregion Handlers

        #region ComboBox_Static_Border
        public SolidColorBrush ComboBox_Static_Border {
            get { return (SolidColorBrush) GetValue(ComboBox_Static_BorderProperty); }
            set { SetValue(ComboBox_Static_BorderProperty, value); }
        }

        /// <summary>
        /// A metadata default is a single instance shared by every instance of this control that
        /// does not set the property.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
            DependencyProperty.Register(Props.ComboBox_Static_Border, typeof(SolidColorBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xffacacac))));
        #endregion ComboBox_Static_Border

        #region ComboBox_Static_Glyph
        public SolidColorBrush ComboBox_Static_Glyph {
            get { return (SolidColorBrush) GetValue(ComboBox_Static_GlyphProperty); }
            set { SetValue(ComboBox_Static_GlyphProperty, value); }
        }

        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
            DependencyProperty.Register(Props.ComboBox_Static_Glyph, typeof(SolidColorBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xff606060))));
        #endregion ComboBox_Static_Glyph

        #region ComboBox_Static_Background
        public LinearGradientBrush ComboBox_Static_Background {
            get { return (LinearGradientBrush) GetValue(ComboBox_Static_BackgroundProperty); }
            set { SetValue(ComboBox_Static_BackgroundProperty, value); }
        }

        /// <summary>
        /// The start point (0,1) and end point (0,0) run the gradient from bottom to top, with the
        /// first colour at the bottom.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
            DependencyProperty.Register(Props.ComboBox_Static_Background, typeof(LinearGradientBrush), typeof(PropertyGridComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xffF0F0F0), Func.ToColor(0xffE5E5E5), new Point(0, 1), new Point(0, 0))));
        #endregion ComboBox_Static_Background

        #endregion Combo
    }
}
