/*
 * Holds one document's print settings, seeded from the defaults held by the main window. Settings
 * can be written to an INI section, filtered by the application's list of allowed parameters, and
 * copied deeply. IsDefault compares them against the same defaults. Because the constructor and
 * IsDefault both read Application.Current.MainWindow, the main window must exist first.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using PrintConductor.Properties;
using Utils;
using PrintConductor.Visitors;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Messages;
using System.Linq;
using System.Windows;
using TaskProcessor.Communicator;

namespace PrintConductor.Dictionaries
{
	/// <summary>
	/// Contains print settings
	/// </summary>
	public class CustomerContainerDic
	{
		public int copies;
		public string pageRange;
		public Utils.SourceTrayId paperSourceForDocument;
		public Dictionary<string, int> trayIdForPages;
		public Utils.PaperSizeId paperSizeID;
		public Utils.ScaleMode scaleMode;
		public int zoomPercent;
		public Utils.DuplexMode duplexMode;
		public Utils.PageOrientation pageOrientation;
		public Utils.PrinterColorMode colorMode;
		public string CustomText;
		public Dictionary<int, string> CustomText_Positioned;
		public Tp_PagesCollage pagesCollage;
		public Tp_PrinterProfile printerProfile;
		
		/// <summary>
		/// Starts from the default settings in the main window's object. The custom texts, collage
		/// and printer profile start as null, meaning none is set.
		/// </summary>
		public CustomerContainerDic()
		{
			ErrorComparator ps = (Application.Current.MainWindow as TaskMessage).m_Object;
			copies = ps.ps.copies;
			pageRange = ((TaskInvoker)ps).pageRange;
			paperSourceForDocument = ps.ps.paperSourceForDocument;
			// Copied into a new dictionary so that later per-page tray changes do not alter the
			// defaults.
			trayIdForPages = new Dictionary<string, int>(ps.ps.trayIdForPages);
			paperSizeID = ps.ps.paperSizeID;
			scaleMode = ps.ps.scaleMode;
			zoomPercent = ps.ps.zoomPercent;
			duplexMode = ps.ps.duplexMode;
			pageOrientation = ps.ps.pageOrientation;
			colorMode = ps.ps.colorMode;
			CustomText = null;
			CustomText_Positioned = null;
			pagesCollage = null;
			printerProfile = null;
		}
		
		public void SerializaToIniFile(string sec, IniFile ini)
		{
			// A null parameter list means no filter, and every setting is written. Otherwise a
			// setting is written only if its OLEROLE value is in the list.
			List<int> vecprms = (Application.Current as RequestModelVisitor).m_RoleComparator.paramsComparator;
			bool CheckVecParameters(HelperComparator.OLEROLE res)
			{
				if (vecprms == null) return true;
				return vecprms.Contains((int)res);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.Copies))
			{
				ini.SetInt(sec, "Copies", this.copies, 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.DuplexMode))
			{
				ini.SetInt(sec, "DuplexMode", (int)(this.duplexMode), 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PageOrientation))
			{
				ini.SetInt(sec, "PageOrientation", (int)(this.pageOrientation), 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PageRange))
			{
				ini.SetString(sec, "PageRange", this.pageRange, 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PaperSource))
			{
				ini.SetInt(sec, "SourceTrayID", (int)(this.paperSourceForDocument), 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PaperSourcesPerPage))
			{
				ini.Set_StringIntPairsDict(sec, "TrayIdForPages", this.trayIdForPages);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PaperSize))
			{
				ini.SetInt(sec, "PaperSizeID", (int)(this.paperSizeID), 0);
			}
			
			// Scale mode and zoom level are written or skipped together.
			if (CheckVecParameters(HelperComparator.OLEROLE.ScaleMode))
			{
				ini.SetInt(sec, "ScaleMode", (int)(this.scaleMode), 0);
				ini.SetInt(sec, "ZoomLevel", this.zoomPercent, 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.ColorMode))
			{
				ini.SetInt(sec, "ColorMode", (int)(this.colorMode), 0);
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.CustomHeaderAndFooterText))
			{
				if (this.CustomText != null)
					ini.SetString(sec, "CustomText", this.CustomText, 0);
			}
			
			// Positioned texts are not checked against the parameter filter. Key 2 is written as
			// "CustomText_2".
			if (!this.CustomText_Positioned.IsNullOrEmpty())
			{
				foreach (int kl in this.CustomText_Positioned.Keys)
				{
					ini.SetString(sec, "CustomText" + string.Format("_{0}", kl), this.CustomText_Positioned[kl], 0);
				}
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PagesCollage))
			{
				if (pagesCollage != null) pagesCollage.Set(ini, "PagesCollage", "");
			}
			
			if (CheckVecParameters(HelperComparator.OLEROLE.PrinterProfile))
			{
				if (printerProfile != null) printerProfile.Set(ini, "PrinterProfile", null);
			}
		}
		/// <summary>
		/// Writes the settings into a new, empty IniFile under the given section.
		/// </summary>
		public IniFile ToIniFile(string sec)
		{
			IniFile ini = new IniFile();
			SerializaToIniFile(sec, ini);
			return ini;
		}
		
		internal CustomerContainerDic Clone()
		{
			// The constructor first loads the defaults, and CloneFrom then overwrites all of them.
			CustomerContainerDic p2 = new CustomerContainerDic();
			p2.CloneFrom(this);
			return p2;
		}
		
		internal void CloneFrom(CustomerContainerDic p2)
		{
			copies = p2.copies;
			pageRange = p2.pageRange;
			paperSourceForDocument = p2.paperSourceForDocument;
			// p2.trayIdForPages must not be null, because the Dictionary copy constructor throws
			// on null.
			trayIdForPages = new Dictionary<string, int>(p2.trayIdForPages);
			paperSizeID = p2.paperSizeID;
			scaleMode = p2.scaleMode;
			zoomPercent = p2.zoomPercent;
			duplexMode = p2.duplexMode;
			pageOrientation = p2.pageOrientation;
			colorMode = p2.colorMode;
			CustomText = p2.CustomText;
			// An empty positioned dictionary is stored as null, so a clone never holds an empty
			// one.
			CustomText_Positioned = p2.CustomText_Positioned.IsNullOrEmpty() ? null : new Dictionary<int, string>(p2.CustomText_Positioned);
			if (p2.pagesCollage != null)
			{
				// Reuses an existing collage object and copies into it with Assign, so the two
				// instances never share the source object.
				if (pagesCollage == null) pagesCollage = new Tp_PagesCollage();
				pagesCollage.Assign(p2.pagesCollage);
			}
			else
				pagesCollage = null;
			if (p2.printerProfile != null)
			{
				if (printerProfile == null) printerProfile = new Tp_PrinterProfile();
				printerProfile.Assign(p2.printerProfile);
			}
			else
				printerProfile = null;
		}
		
		internal bool IsDefault()
		{
			// Returns false at the first field that differs from the main window's defaults. Any
			// non-empty custom text also makes the settings non-default.
			TaskMessage xxx = (Application.Current.MainWindow as TaskMessage);
			ErrorComparator ps = xxx.m_Object;
			if (this.copies != ps.ps.copies) return false;
			if (this.pageRange != ((TaskInvoker)ps).pageRange) return false;
			if (this.paperSourceForDocument != ps.ps.paperSourceForDocument) return false;
			if (!DictionaryExtensions.Equals<string, int>(this.trayIdForPages, ps.ps.trayIdForPages)) return false;
			if (this.paperSizeID != ps.ps.paperSizeID) return false;
			if (this.scaleMode != ps.ps.scaleMode) return false;
			if (this.zoomPercent != ps.ps.zoomPercent) return false;
			if (this.duplexMode != ps.ps.duplexMode) return false;
			if (this.pageOrientation != ps.ps.pageOrientation) return false;
			if (this.colorMode != ps.ps.colorMode) return false;
			if (!this.CustomText.IsNullOrEmpty()) return false;
			if (!this.CustomText_Positioned.IsNullOrEmpty()) return false;
			// A null collage counts as matching the defaults.
			if (!(this.pagesCollage?.Equals(ref ps.ps.pagesCollage) ?? true)) return false;
			// A null profile means none is set, so the settings are default. Otherwise the profile
			// is compared with the profile returned by StartProperty.
			if (this.printerProfile == null) return true;
			Tp_PrinterProfile profile = ps.StartProperty();
			return this.printerProfile.Equals(ref profile);
		}
	}
}
