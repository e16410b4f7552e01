using System;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using Microsoft.Win32;
using Utils;
using static Utils.Archive;
using TaskProcessor;
using TaskProcessor.Communicator;
using Point = System.Windows.Point;
using System.Windows.Documents;
using System.Windows.Media;
using Size = System.Windows.Size;
namespace PrintConductor {
	public partial class MainWindow : Window, INotifyPropertyChanged{
		private partial class ColumnComparer : IComparer
		{
			/// <summary>
			/// Orders two FileEntry items by the column named in propertyName. Returns 0 when either
			/// argument is not a FileEntry or the column name matches no case, so such items keep
			/// no defined order.
			/// </summary>
			int IComparer.Compare(object a, object b)
			{
				int rc=0;
				FileEntry fea, feb;
				if((fea=a as FileEntry) != null)
				{
					if((feb=b as FileEntry) != null)
					{
						switch(this.propertyName)
						{
							case "status": case "SECTION1": rc=(int)fea.status - (int)feb.status; break;
							// StrCmpLogicalW orders digits by numeric value, so "file2" sorts
							// before "file10".
							case "Name": case "SECTION2": rc=NativeMethods.StrCmpLogicalW(fea.Name,feb.Name);break;
							case "Date": rc=DateTime.Compare(fea.Date,feb.Date);break;
							// Subtracting the sizes as long and reducing to the sign avoids the
							// overflow a cast of the difference to int could give.
							case "Size": long comp=fea._fsize-feb._fsize; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "Fullpath": rc=NativeMethods.StrCmpLogicalW(fea.Fullpath,feb.Fullpath);break;
							case "PostDate": case "MailDeliveryTime": rc=DateTime.Compare(fea.mailingDeliverytime,feb.mailingDeliverytime);break;
							case "Pages": comp=fea.pages-feb.pages; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "ItemCopies": case "Copies": comp=fea.ItemCopies-feb.ItemCopies; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "ItemPageRange": case "PageRange": rc=string.Compare(fea.ItemPageRange,feb.ItemPageRange,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemPaperSource_Display": case "PaperSource": rc=string.Compare(fea.ItemPaperSource_Display,feb.ItemPaperSource_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemPaperSize_Display": case "PaperSize": rc=string.Compare(fea.ItemPaperSize_Display,feb.ItemPaperSize_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemDuplexMode_Display": case "Duplex": rc=string.Compare(fea.ItemDuplexMode_Display,feb.ItemDuplexMode_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemOrientation_Display": case "Orientation": rc=string.Compare(fea.ItemOrientation_Display,feb.ItemOrientation_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemColorMode_Display": case "Color": rc=string.Compare(fea.ItemColorMode_Display,feb.ItemColorMode_Display,StringComparison.InvariantCultureIgnoreCase); break;
							// Unlike the columns above, this compares case-sensitively under the
							// current culture.
							case "ItemCustomText": case "CustomText": rc=string.Compare(fea.ItemCustomText,feb.ItemCustomText); break;
						}
						// Negating the result reverses the order; a 0 stays 0, so ties stay ties.
						if(direction==ListSortDirection.Descending) rc = -rc;
					}
				}
				return rc;
			}
		}
		public enum GlobalStatus { Preparing, Idle, Processing, LoadingFiles, Cancelling, Paused, Terminating }

		internal enum SkippedFilesReportMode:int {Summary,SummaryWithoutPages,PerFolder}

		/// <summary>What a load was started from; the loader treats all kinds alike.</summary>
		internal enum FilesOrFoldersToLoad { Auto, Files, Folder, FileList, Dummy1 }

		/// <summary>Drag state of the file list: none, or a press on a row that may become a drag.</summary>
		internal enum DragState { None, Pressed }

		public enum StartWhen { Auto, StartAtLoginOnce, RemoveFromAutostart }

		public enum ViewMode { Full, Short }

		internal static string StartWhenToString(StartWhen v)
		{
			switch (v)
			{
				case StartWhen.Auto: return Utils.Localization.T._("Auto", "StartWhen");
				case StartWhen.StartAtLoginOnce: return Utils.Localization.T._("Start at login once", "StartWhen");
				case StartWhen.RemoveFromAutostart: return Utils.Localization.T._("Remove from autostart", "StartWhen");
			}
			return v.ToString();
		}

		internal static string GetNameOf_ViewMode(ViewMode v)
		{
			switch (v)
			{
				case ViewMode.Full: return Utils.Localization.T._("Full", "ViewMode");
				case ViewMode.Short: return Utils.Localization.T._("Short", "ViewMode");
			}
			return v.ToString();
		}

		/// <summary>
		/// A featured product of the ad panel: its name, the key of its logo in the panel's
		/// resources and its link (a format string for App.GetFeaturedProductLink).
		/// </summary>
		internal class FeaturedProduct
		{
			public string Name, LogoKey, Link;
			public string Text;           // text shown in the panel
			public string Description;           // description
			public bool Hidden;             // left out of the rotation

			public FeaturedProduct(string name, string logoKey, string link)
			{
				Name = name;
				LogoKey = logoKey;
				Link = link;
			}
		}

		/// <summary>
		/// Ghost of a dragged row: paints the row's picture at an offset that follows the pointer.
		/// </summary>
		internal class DragAdorner : Adorner
		{
			private readonly System.Windows.Shapes.Rectangle child;
			private double left, top;

			public DragAdorner(UIElement adornedElement, Size size, Brush brush) : base(adornedElement)
			{
				child = new System.Windows.Shapes.Rectangle { Width = size.Width, Height = size.Height, Fill = brush, IsHitTestVisible = false };
				IsHitTestVisible = false;
				AddVisualChild(child);
			}

			/// <summary>Horizontal offset.</summary>
			public void SetLeft(double value) { left = value; (Parent as AdornerLayer)?.Update(AdornedElement); }

			/// <summary>Vertical offset.</summary>
			public void SetTop(double value) { top = value; (Parent as AdornerLayer)?.Update(AdornedElement); }

			protected override Size MeasureOverride(Size constraint) { child.Measure(constraint); return child.DesiredSize; }

			protected override Size ArrangeOverride(Size finalSize) { child.Arrange(new Rect(finalSize)); return finalSize; }

			protected override Visual GetVisualChild(int index) { return child; }

			protected override int VisualChildrenCount { get { return 1; } }

			public override GeneralTransform GetDesiredTransform(GeneralTransform transform)
			{
				GeneralTransformGroup result = new GeneralTransformGroup();
				result.Children.Add(base.GetDesiredTransform(transform));
				result.Children.Add(new TranslateTransform(left, top));
				return result;
			}
		}
	}
}
