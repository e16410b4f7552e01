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
using Utils.Archive;
using TaskProcessor;
using TaskProcessor.Communicator;
using Point = System.Windows.Point;
namespace PrintConductor {
	public partial class MainWindow : Window, INotifyPropertyChanged{
		private partial class VbygQ0AwnBdlFmcOqq : IComparer
		{
			/// <summary>
			/// Orders two FileEntry items by the column named in JdZQyrSaTY. Returns 0 when either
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
						switch(this.JdZQyrSaTY)
						{
							case "status": rc=(int)fea.status - (int)feb.status; break;
							// StrCmpLogicalW orders digits by numeric value, so "file2" sorts
							// before "file10".
							case "Name": rc=NativeMethods.StrCmpLogicalW(fea.Name,feb.Name);break;
							case "Date": rc=DateTime.Compare(fea.Date,feb.Date);break;
							// Subtracting the sizes as long and reducing to the sign avoids the
							// overflow a cast of the difference to int could give.
							case "Size": long comp=fea._fsize-feb._fsize; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "Fullpath": rc=NativeMethods.StrCmpLogicalW(fea.Fullpath,feb.Fullpath);break;
							case "PostDate": rc=DateTime.Compare(fea.W2DRbdBrJx,feb.W2DRbdBrJx);break;
							case "Pages": comp=fea.pages-feb.pages; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "ItemCopies": comp=fea.ItemCopies-feb.ItemCopies; rc=comp<0 ? -1 : (comp>0?1:0); break;
							case "ItemPageRange": rc=string.Compare(fea.ItemPageRange,feb.ItemPageRange,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemPaperSource_Display": rc=string.Compare(fea.ItemPaperSource_Display,feb.ItemPaperSource_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemPaperSize_Display": rc=string.Compare(fea.ItemPaperSize_Display,feb.ItemPaperSize_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemDuplexMode_Display": rc=string.Compare(fea.ItemDuplexMode_Display,feb.ItemDuplexMode_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemOrientation_Display": rc=string.Compare(fea.ItemOrientation_Display,feb.ItemOrientation_Display,StringComparison.InvariantCultureIgnoreCase); break;
							case "ItemColorMode_Display": rc=string.Compare(fea.ItemColorMode_Display,feb.ItemColorMode_Display,StringComparison.InvariantCultureIgnoreCase); break;
							// Unlike the columns above, this compares case-sensitively under the
							// current culture.
							case "ItemCustomText": rc=string.Compare(fea.ItemCustomText,feb.ItemCustomText); break;
						}
						// Negating the result reverses the order; a 0 stays 0, so ties stay ties.
						if(zQbQetH2nc==ListSortDirection.Descending) rc = -rc;
					}
				}
				return rc;
			}
		}
		public enum GlobalStatus { Preparing, Idle, Processing, LoadingFiles, Cancelling, Paused, Terminating }

		internal enum SkippedFilesReportMode:int {Summary,SummaryWithoutPages,PerFolder}
	}
}
