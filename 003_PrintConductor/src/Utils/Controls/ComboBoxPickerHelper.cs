/*
 * Finds a control's drop-down parts by template name and adjusts how its popup behaves. Attach
 * looks up the popup and an optional toggle button, retrying once on Loaded when the popup is
 * absent, and hooks the button's preview mouse press so that a press far enough, vertically, from
 * one made while the drop-down was open reopens it. Setup is a separate path: it finds a named
 * popup and grid, sizes the popup to the grid's desired height on the first open, and then keeps
 * it at the grid's actual height on every later resize.
 */
namespace Utils.Controls
{
	using System;
	using System.CodeDom.Compiler;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Controls.Primitives;
	using System.Windows.Input;
	using System.Windows.Media;

	public class ComboBoxPickerHelper
	{
		/// <summary>
		/// Set by whichever lookup first finds the popup; once set, later Attach calls do nothing.
		/// </summary>
		private DependencyObject popup;

		/// <summary>
		/// Window-relative point of the last press made while the toggle button was checked; it is
		/// never cleared.
		/// </summary>
		private Point? mouseDownPosition;

		private string popupTemplateName;

		private string toggleButtonTemplateName;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void Attach(Control element, string popupTemplateName, string toggleButtonTemplateName)
		{
			if (element == null)
			{
				throw new ArgumentNullException("element");
			}
			if (popupTemplateName == null)
			{
				throw new ArgumentNullException("popupTemplateName");
			}
			if (this.popup == null)
			{
				DependencyObject dependencyObject = element.Template.FindName(popupTemplateName, element) as DependencyObject;
				ToggleButton toggleButton = string.IsNullOrEmpty(toggleButtonTemplateName) ? null : (element.Template.FindName(toggleButtonTemplateName, element) as ToggleButton);
				if (dependencyObject != null)
				{
					this.popup = dependencyObject;
					((FrameworkElement)this.popup).ApplyTemplate();
					// The toggle button is hooked here only when the popup is found at once;
					// otherwise the Loaded retry hooks it.
					if (toggleButton != null)
					{
						toggleButton.PreviewMouseLeftButtonDown += this.OnToggleButtonPreviewMouseLeftButtonDown;
						return;
					}
				}
				else
				{
					// The template may not be expanded yet, so lookup is retried once on Loaded
					// with the same template names.
					this.popupTemplateName = popupTemplateName;
					this.toggleButtonTemplateName = toggleButtonTemplateName;
					element.Loaded += this.OnElementLoaded;
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnElementLoaded(object sender, RoutedEventArgs e)
		{
			Control frameworkElement = (Control)sender;
			if ((frameworkElement = (frameworkElement as Control)) != null)
			{
				// Unsubscribing first makes the retry run at most once per Attach.
				frameworkElement.Loaded -= this.OnElementLoaded;
				// A name the template lacks falls back to the standard popup part, which the retry
				// searched before, so callers passing such a name still find their popup.
				DependencyObject dependencyObject = (frameworkElement.Template.FindName(this.popupTemplateName, frameworkElement) as DependencyObject) ?? (frameworkElement.Template.FindName("PART_Popup", frameworkElement) as Popup);
				if (dependencyObject != null)
				{
					this.popup = dependencyObject;
					((FrameworkElement)this.popup).ApplyTemplate();
					ToggleButton toggleButton = string.IsNullOrEmpty(this.toggleButtonTemplateName) ? null : (frameworkElement.Template.FindName(this.toggleButtonTemplateName, frameworkElement) as ToggleButton);
					if (toggleButton != null)
					{
						toggleButton.PreviewMouseLeftButtonDown += this.OnToggleButtonPreviewMouseLeftButtonDown;
					}
					return;
				}
			}
			// Reached when neither the given name nor the standard popup part exists in the
			// template.
			throw new SystemException(this.popupTemplateName + " not found in the template");
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnToggleButtonPreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			ToggleButton toggleButton = (ToggleButton)sender;
			// A checked button means the drop-down is open, so the press position is recorded for
			// comparison with the next unchecked press.
			if (toggleButton.IsChecked.GetValueOrDefault())
			{
				this.mouseDownPosition = new Point?(e.GetPosition(null));
				return;
			}
			if (this.mouseDownPosition.HasValue)
			{
				UIElement element = toggleButton;
				double buttonOffsetY = VisualTreeHelper.GetOffset(element).Y;
				// Summing each ancestor's Y offset gives the button's approximate vertical
				// position within the root.
				while (element != null)
				{
					element = (VisualTreeHelper.GetParent(element) as UIElement);
					if (element != null)
					{
						buttonOffsetY += VisualTreeHelper.GetOffset(element).Y;
					}
				}
				double pressDistanceY = this.mouseDownPosition.Value.Y - e.GetPosition(null).Y;
				double distanceBeyondHover = Math.Abs(pressDistanceY) - SystemParameters.MouseHoverHeight;
				// For example, a press at Y=300 while open and one at Y=100 now give
				// pressDistanceY 200; with buttonOffsetY 150 and a hover height of 4, 200 > 154,
				// so the button is re-checked and the press is consumed.
				if (pressDistanceY > buttonOffsetY + SystemParameters.MouseHoverHeight || -distanceBeyondHover > buttonOffsetY + SystemParameters.MouseHoverHeight)
				{
					toggleButton.IsChecked = new bool?(true);
					e.Handled = true;
				}
			}
		}

		internal Popup gridPopup;
		internal Grid grid;
		bool isFirstTimeOpen = true;

		internal void Setup(ComboBox comboBox, string popupName, string gridName)
		{
			gridPopup = comboBox.Template.FindName(popupName, comboBox) as Popup;
			grid = comboBox.Template.FindName(gridName, comboBox) as Grid;
			// Handlers are attached only when both parts exist; otherwise the popup keeps its own
			// sizing.
			if (gridPopup != null && grid != null)
			{
				grid.SizeChanged += new SizeChangedEventHandler(grid_SizeChanged);
				gridPopup.Opened += new EventHandler(popup_Opened);
			}
		}

		void popup_Opened(object sender, EventArgs e)
		{
			if (isFirstTimeOpen)
			{
				// Only on the first open, the grid's desired height sizes the popup, and this
				// handler then removes itself.
				gridPopup.Height = grid.DesiredSize.Height;
				gridPopup.Opened -= new EventHandler(popup_Opened);
				isFirstTimeOpen = false;
			}
		}

		void grid_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Resizes before the first open are ignored; after it, the popup follows the grid's
			// actual height.
			if (!isFirstTimeOpen)
			{
				gridPopup.Height = grid.ActualHeight;
			}
		}
	}
}
