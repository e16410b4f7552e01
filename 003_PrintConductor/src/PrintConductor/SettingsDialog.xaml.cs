/*
 * Shows a four-tab settings window that edits a private copy of the main window's INI settings and
 * writes the copy back only when OK is pressed. When the window loads, a background worker
 * refreshes the current printer's info, reloads and clones the settings and reads the install-time
 * defaults, then queues the filling of the selected tab onto the UI thread. Tab 0 uses fixed WPF
 * controls filled by import_common and read back by export_common. Tabs 1 to 3 are property grids
 * filled from the PropertyItemList objects that the import_ methods build, and they write back
 * through ToIni. Every tab switch saves the tab being left into _settings and loads the newly
 * selected one, so _settings holds all edits made so far.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Localization;
using Utils.Styles;
using TaskTags = TaskProcessor.Communicator.Tags;
namespace PrintConductor
{
	public partial class SettingsDialog : Window, INotifyPropertyChanged
	{
		/// <summary>
		/// Set from Application.Current.MainWindow in the constructor. Every import method reaches
		/// printer, file-type, preset and cover-page data through its app member, so the dialog
		/// only works when the main window is a MainWindow.
		/// </summary>
		private MainWindow _mainWin;
		private App thisApp;
		/// <summary>
		/// Install-time defaults, read on the worker thread. ResetToDefault_btn_Click only ever
		/// clones it, so repeated resets always start from the same values.
		/// </summary>
		private IniFile _install;

		/// <summary>
		/// Working copy of the settings that every tab reads from and writes to. It is null until
		/// OnWorker_DoWork has run, and it reaches the main window only in Ok_btn_Click.
		/// </summary>
		private IniFile _settings;
		/// <summary>
		/// Background worker that runs OnWorker_DoWork once per dialog instance so the printer
		/// refresh and settings reload do not block the window from appearing.
		/// </summary>
		private AbortableBackgroundWorker _worker = new AbortableBackgroundWorker();

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Standard INotifyPropertyChanged raiser; with no subscriber the null-conditional call
		/// does nothing.
		/// </summary>
		protected virtual void OnPropertyChanged(String propertyName)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>
		/// Builds the Advanced tab's item list from the given INI. Each Add call receives a display
		/// category, the INI section and key that ToIni later writes back to, a caption, and the
		/// current value read from the INI. ListBox calls also receive a default and the list of
		/// choices. The method only reads, and the order of the calls is the order in which the
		/// grid shows the items.
		/// </summary>
		private Utils.Controls.PropertyItemList import_advanced(in IniFile from)
		{
			var list = new Utils.Controls.PropertyItemList();

			// category is the group heading for every item added after it until it is reassigned.
			// Some headings go through T.@_ and others are passed as the key itself.
			var category = T.@_("$ZATECORD$_GeneralCategory", "");
			// In every Get call the trailing number is an index into the stored value; the margin
			// reads further down use indices 0 to 3 on a single key to obtain four numbers.
			list.AddPageRangePicker(category, "$ZATECORD$_Settings", "$ZATECORD$_PageRange",
				T.@_("$ZATECORD$_SpecifyPageNumbersOfThePagesThatMustBeIncludedInTheFinalPrintout", ""),
				from.GetString("$ZATECORD$_Settings", "$ZATECORD$_PageRange", "$ZATECORD$_AllPages", 0));
			// The stored integer is cast straight to the enum; a number with no matching member
			// still casts without error and reaches the item as is.
			list.AddEnum<Utils.PageRangeSelection>(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PageRangeSelection",
				T.@_("$ZATECORD$_PageOrDocumentRangeForApplicationDataFormatThatSupportMultiplePagesPerDocument", ""),
				(Utils.PageRangeSelection)from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PageRangeSelection", 0, 0),
				Utils.PageRangeSelection.All, null);
			list.AddLongUpDown(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_Copies",
				T.@_("$ZATECORD$_Copies", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_Copies", 1, 0),
				1L, 1L, 2147483647L, 1L, null);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_Collation",
				T.@_("$ZATECORD$_Collation", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_Collation", 1, 0), 1,
				Utils.LocalizedEnums.NamesOf<Utils.CollationMode>(Utils.LocalizedEnums.GetNameOf_CollationMode));
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_DuplexMode",
				T.@_("$ZATECORD$_DuplexModeText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_DuplexMode", -1, 0), -1,
				Utils.LocalizedEnums.NamesOf<Utils.DuplexMode>(Utils.LocalizedEnums.GetNameOf_DuplexMode));
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_ReversePrintOrder",
				T.@_("$ZATECORD$_ReversePrintOrderText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_ReversePrintOrder", 0, 0), 0,
				Utils.LocalizedEnums.NamesOf<Utils.ReversePrintOrderMode>(Utils.LocalizedEnums.GetNameOf_ReversePrintOrderMode));

			category = T.@_("$ZATECORD$_PaperSettings", "");
			// The paper list comes from printerInfo, which OnWorker_DoWork refreshed for the
			// current printer, so the choices depend on which printer is selected when the dialog
			// opens.
			var paperSizes = Utils.Controls.Tp_DataStructExtender.ToTupleList(_mainWin.app.printerInfo.GetPaperListWithNames(), null);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PaperSize",
				T.@_("$ZATECORD$_PaperSizeText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PaperSize", -1, 0), -1,
				paperSizes);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PageOrientation",
				T.@_("$ZATECORD$_PageOrientationText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PageOrientation", 3, 0), 3,
				Utils.LocalizedEnums.NamesOf<Utils.PageOrientation>(Utils.LocalizedEnums.GetNameOf_PageOrientation));
			list.AddEnum<Utils.AutoRotation>(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_AutoRotation",
				T.@_("$ZATECORD$_AutoRotationText", ""),
				(Utils.AutoRotation)from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_AutoRotation", 1, 0),
				Utils.AutoRotation.Clockwise, null);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PrinterColorMode",
				T.@_("$ZATECORD$_PrinterColorModeText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PrinterColorMode", -1, 0), -1,
				Utils.LocalizedEnums.NamesOf<Utils.PrinterColorMode>(Utils.LocalizedEnums.GetNameOf_PrinterColorMode));
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PrinterResolution",
				T.@_("$ZATECORD$_PrinterResolutionText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PrinterResolution", -999, 0), -999,
				Utils.LocalizedEnums.NamesOf<Utils.PrinterResolution>(Utils.LocalizedEnums.GetNameOf_PrinterResolution));
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_ScaleMode",
				T.@_("$ZATECORD$_ScaleModeText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_ScaleMode", 0, 0), 0,
				Utils.LocalizedEnums.NamesOf<Utils.ScaleMode>(Utils.LocalizedEnums.GetNameOf_ScaleMode));
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_RetainScaleModeForFavoriteMediaType",
				T.@_("$ZATECORD$_RetainScaleModeForFavoriteMediaTypeText", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_RetainScaleModeForFavoriteMediaType", false, 0));
			list.AddLongUpDown(category, "$ZATECORD$_Settings", "$ZATECORD$_ScaleModeJpegMaxSize",
				T.@_("$ZATECORD$_ScaleModeJpegMaxSizeText", ""),
				from.GetInt("$ZATECORD$_Settings", "$ZATECORD$_ScaleModeJpegMaxSize", 300, 0),
				300L, 70L, 2048L, 150L, "pixels");
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_DisableFullSizedPosterMode",
				T.@_("$ZATECORD$_DisableFullSizedPosterModeText", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_DisableFullSizedPosterMode", false, 0));
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_AlwaysAllowFullSizedPosterMode",
				T.@_("$ZATECORD$_AlwaysAllowFullSizedPosterModeText", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_AlwaysAllowFullSizedPosterMode", false, 0));
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_HorzPosition",
				T.@_("$ZATECORD$_HorzPositionText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_HorzPosition", 0, 0), 0,
				Utils.LocalizedEnums.GetNamesOf_HorizontalPosition());
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_VerzPosition",
				T.@_("$ZATECORD$_VerzPositionText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_VerzPosition", 0, 0), 0,
				Utils.LocalizedEnums.GetNamesOf_VerticalPosition());
			list.AddInt(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_AdditionalRotationAngle",
				T.@_("$ZATECORD$_AdditionalRotationAngleText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_AdditionalRotationAngle", 0, 0));
			list.AddInt(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_AdditionalMarginWildness",
				T.@_("$ZATECORD$_AdditionalMarginWildnessText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_AdditionalMarginWildness", 0, 0));

			category = "$ZATECORD$_OutputFileOptions";
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_AutoGenerateUniqueOutputFileNames",
				T.@_("$ZATECORD$_AutoGenerateUniqueOutputFileNamesText", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_AutoGenerateUniqueOutputFileNames", false, 0));
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_EmbedCompatibilityData",
				T.@_("$ZATECORD$_EmbedCompatibilityDataText", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_EmbedCompatibilityData", true, 0));

			category = T.@_("$ZATECORD$_Attachments", "");
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PrintAttachments",
				T.@_("$ZATECORD$_PrintAttachmentsText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PrintAttachments", 1, 0), 1,
				Utils.LocalizedEnums.NamesOf<Utils.PrintAttachments>(Utils.LocalizedEnums.GetNameOf_PrintAttachments));
			list.AddListBox(category, "$ZATECORD$_Settings", "$ZATECORD$_SortAttachments",
				T.@_("$ZATECORD$_SortAttachmentsText", ""),
				from.GetInt("$ZATECORD$_Settings", "$ZATECORD$_SortAttachments", 1, 0), 1,
				Utils.LocalizedEnums.NamesOf<Utils.SortAttachments>(Utils.LocalizedEnums.GetNameOf_SortAttachments));
			list.AddTextEditorPicker(category, "$ZATECORD$_Settings", "$ZATECORD$_AttachmentsInclude",
				T.@_("$ZATECORD$_AttachmentsIncludeText", ""),
				from.GetStringList("$ZATECORD$_Settings", "$ZATECORD$_AttachmentsInclude", new List<string> { "$ZATECORD$_AttachmentsIncludeDefault" }));
			list.AddTextEditorPicker(category, "$ZATECORD$_Settings", "$ZATECORD$_AttachmentsExclude",
				T.@_("$ZATECORD$_AttachmentsExcludeText", ""),
				from.GetStringList("$ZATECORD$_Settings", "$ZATECORD$_AttachmentsExclude", null));

			category = T.@_("$ZATECORD$_PaperTrays", "");
			// The same tray dictionary is converted twice: once unfiltered for the three tray
			// settings, and once with -3 passed, the id that update_paper_source_list also drops
			// for the first-page tray on the Common tab.
			var trays = Utils.Controls.Tp_DataStructExtender.ToTupleList(_mainWin.app.printerInfo.GetTrayListWithNames(), null);
			var traysWithoutPageSizeBased = Utils.Controls.Tp_DataStructExtender.ToTupleList(_mainWin.app.printerInfo.GetTrayListWithNames(), -3);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_PaperSourceTrayId",
				T.@_("$ZATECORD$_PaperSourceTrayIdText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_PaperSourceTrayId", -2, 0), -2,
				traysWithoutPageSizeBased);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting1",
				T.@_("$ZATECORD$_TrayIdSetting1Text", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting1", -3, 0), -3,
				trays);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting2",
				T.@_("$ZATECORD$_TrayIdSetting2Text", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting2", -3, 0), -3,
				trays);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting3",
				T.@_("$ZATECORD$_TrayIdSetting3Text", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_TrayIdSetting3", -3, 0), -3,
				trays);

			category = "$ZATECORD$_CoverAndReportPages";
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_PrintCoverPage",
				T.@_("$ZATECORD$_PrintCoverPageText", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_PrintCoverPage", false, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_CoverPageOption",
				T.@_("$ZATECORD$_CoverPageOptionText", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_CoverPageOption", false, 0));
			// The report-page option is added with a fixed true instead of a stored value; the
			// next lines disable it and change its text, so the user can never turn it off here.
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_PrintReportPage",
				T.@_("$ZATECORD$_PrintReportPageText", ""),
				true);
			// Last() is the item that was just added; the pattern match only applies the change
			// when that item is a BoolItem.
			if (list.Last() is Utils.Controls.BoolItem reportPageItem)
			{
				reportPageItem.Enabled = false;
				reportPageItem.Text = "$ZATECORD$_PrintReportPageNote";
			}
			list.AddSeparator(category);
			list.AddPaperSizePicker(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_CoverPageSize",
				T.@_("$ZATECORD$_CoverPageSizeText", ""),
				Utils.Paper.PD.FromIni(from, "$ZATECORD$_GeneralSettings", "$ZATECORD$_CoverPageSize", "$ZATECORD$_DefaultPageSize"),
				Utils.Measurement.Unit.Inch, true);
			list.AddListBox(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_CoverPageMode",
				T.@_("$ZATECORD$_CoverPageModeText", ""),
				from.GetInt("$ZATECORD$_GeneralSettings", "$ZATECORD$_CoverPageMode", 0, 0), 0,
				Utils.LocalizedEnums.NamesOf<Utils.CoverPageMode>(Utils.LocalizedEnums.GetNameOf_CoverPageMode));
			list.AddSeparator(category);
			list.AddListBox(category, "$ZATECORD$_Common", "$ZATECORD$_CoverPageName",
				T.@_("$ZATECORD$_CoverPageNameText", ""),
				from.GetString("$ZATECORD$_Common", "$ZATECORD$_CoverPageName", "$ZATECORD$_Default", 0),
				_mainWin.app.GetCoverPageList()?.ToList());
			list.AddListBox(category, "$ZATECORD$_Common", "$ZATECORD$_ReportPageName",
				T.@_("$ZATECORD$_ReportPageNameText", ""),
				from.GetString("$ZATECORD$_Common", "$ZATECORD$_ReportPageName", "$ZATECORD$_DefaultReportPage", 0),
				_mainWin.app.GetCoverPageList().ToList());

			category = "$ZATECORD$_Layout";
			list.AddBool(category, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutOption",
				T.@_("$ZATECORD$_LayoutOptionText", ""),
				from.GetBool("$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutOption", true, 0));
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_LayoutGeneralOption",
				T.@_("$ZATECORD$_LayoutGeneralOption", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_LayoutGeneralOption", false, 0));
			// The stored layout mode is read with a null default, while the ListBox default is the
			// empty string, which is also the value of the first of the two fixed choices.
			list.AddListBox(category, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutMode",
				T.@_("$ZATECORD$_LayoutModeText", ""),
				from.GetString("$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutMode", null, 0), "",
				new List<Tuple<string, string>>
				{
					new Tuple<string, string>("$ZATECORD$_LayoutModeNone", ""),
					new Tuple<string, string>("$ZATECORD$_LayoutModeOther", "$ZATECORD$_LayoutModeOtherValue")
				});

			category = "$ZATECORD$_LayoutPaper";
			// The page size is read into a local first and then given to the picker; the sheet
			// size below follows the same pattern and uses the same default size key.
			var layoutPageSize = Utils.Paper.PD.FromIni(from, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutPageSize", "$ZATECORD$_DefaultPageSize");
			list.AddPaperSizePicker(category, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutPageSize",
				T.@_("$ZATECORD$_LayoutPageSizeText", ""),
				layoutPageSize, Utils.Measurement.Unit.Inch, true);
			// The four margins share one key and are read by index 0 to 3, then passed to the
			// picker in that same order.
			var margin0 = from.GetFloat("$ZATECORD$_LayoutMargins", "$ZATECORD$_Margins", 0m, 0);
			var margin1 = from.GetFloat("$ZATECORD$_LayoutMargins", "$ZATECORD$_Margins", 0m, 1);
			var margin2 = from.GetFloat("$ZATECORD$_LayoutMargins", "$ZATECORD$_Margins", 0m, 2);
			var margin3 = from.GetFloat("$ZATECORD$_LayoutMargins", "$ZATECORD$_Margins", 0m, 3);
			list.AddMarginsPicker(category, "$ZATECORD$_LayoutMargins", "$ZATECORD$_Margins",
				T.@_("$ZATECORD$_MarginsText", ""),
				margin0, margin1, margin2, margin3);

			category = "$ZATECORD$_LayoutSheet";
			var layoutSheetSize = Utils.Paper.PD.FromIni(from, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutSheetSize", "$ZATECORD$_DefaultPageSize");
			list.AddPaperSizePicker(category, "$ZATECORD$_LayoutSettings", "$ZATECORD$_LayoutSheetSize",
				T.@_("$ZATECORD$_LayoutPageSizeText", ""),
				layoutSheetSize, Utils.Measurement.Unit.Inch, true);

			category = "$ZATECORD$_GhostScript";
			list.AddInt(category, "$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptInt1",
				T.@_("$ZATECORD$_GhostScriptInt1", ""),
				from.GetInt("$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptInt1", 8, 0));
			list.AddSeparator(category);
			list.AddFloat(category, "$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptFloat1",
				T.@_("$ZATECORD$_GhostScriptFloat1", ""),
				from.GetFloat("$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptFloat1", 4m, 0));
			list.AddFloat(category, "$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptFloat2",
				T.@_("$ZATECORD$_GhostScriptFloat2", ""),
				from.GetFloat("$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptFloat2", 6m, 0));
			list.AddSeparator(category);
			list.AddString(category, "$ZATECORD$_GhostScriptSettings", "$ZATECORD$_UserArguments",
				T.@_("$ZATECORD$_UserArgumentsText", ""),
				from.GetString("$ZATECORD$_GhostScriptSettings", "$ZATECORD$_UserArguments", "", 0));
			list.AddInt(category, "$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptInt2",
				T.@_("$ZATECORD$_GhostScriptInt2Text", ""),
				from.GetInt("$ZATECORD$_GhostScriptSettings", "$ZATECORD$_GhostScriptInt2", 0, 0));

			category = "$ZATECORD$_Images";
			list.AddBool(category, "$ZATECORD$_ImageSettings", "$ZATECORD$_ImageOption",
				T.@_("$ZATECORD$_ImageOptionText", ""),
				from.GetBool("$ZATECORD$_ImageSettings", "$ZATECORD$_ImageOption", false, 0));
			list.AddListBox(category, "$ZATECORD$_ImageSettings", "$ZATECORD$_ScaleMode",
				T.@_("$ZATECORD$_ScaleModeText", ""),
				from.GetInt("$ZATECORD$_ImageSettings", "$ZATECORD$_ScaleMode", 2, 0), 2,
				Utils.LocalizedEnums.NamesOf<Utils.ScaleMode>(Utils.LocalizedEnums.GetNameOf_ScaleMode));
			list.AddTextEditorPicker(category, "$ZATECORD$_ImageSettings", "$ZATECORD$_ImageMasks",
				T.@_("$ZATECORD$_ImageMasksText", ""),
				from.GetStringList("$ZATECORD$_ImageSettings", "$ZATECORD$_ImageMasks", new List<string> { "$ZATECORD$_ImageMasksDefault" }));

			category = "$ZATECORD$_InstallationFoldersAndLogFile";
			list.AddString(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationFolderName",
				T.@_("$ZATECORD$_InstallationFolderNameText", ""),
				from.GetString("$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationFolderName", "$ZATECORD$_ImageMasksDefault", 0));
			list.AddBool(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_ImageOption",
				T.@_("$ZATECORD$_ImageOptionText", ""),
				from.GetBool("$ZATECORD$_InstallationFolders", "$ZATECORD$_ImageOption", false, 0));
			list.AddBool(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationOption1",
				T.@_("$ZATECORD$_InstallationOption1Text", ""),
				from.GetBool("$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationOption1", false, 0));
			list.AddInt(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationValue",
				T.@_("$ZATECORD$_InstallationValueText", ""),
				from.GetInt("$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationValue", -1, 0));
			list.AddPaperSizePicker(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationPageSize",
				T.@_("$ZATECORD$_InstallationPageSizeText", ""),
				Utils.Paper.PD.FromIni(from, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationPageSize", "$ZATECORD$_InstallationDefaultPageSize"),
				Utils.Measurement.Unit.MM, false);
			list.AddBool(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationOption2",
				T.@_("$ZATECORD$_InstallationOption2Text", ""),
				from.GetBool("$ZATECORD$_InstallationFolders", "$ZATECORD$_InstallationOption2", true, 0));
			list.AddFolderListPicker(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_FolderList",
				T.@_("$ZATECORD$_FolderListText", ""),
				from.GetStringList("$ZATECORD$_InstallationFolders", "$ZATECORD$_FolderList", null) ?? new List<string> { "" });
			// The margin locals are reused for a second margins picker, this time read from the
			// installation section.
			margin0 = from.GetFloat("$ZATECORD$_InstallationFolders", "$ZATECORD$_Margins", 0m, 0);
			margin1 = from.GetFloat("$ZATECORD$_InstallationFolders", "$ZATECORD$_Margins", 0m, 1);
			margin2 = from.GetFloat("$ZATECORD$_InstallationFolders", "$ZATECORD$_Margins", 0m, 2);
			margin3 = from.GetFloat("$ZATECORD$_InstallationFolders", "$ZATECORD$_Margins", 0m, 3);
			list.AddMarginsPicker(category, "$ZATECORD$_InstallationFolders", "$ZATECORD$_Margins",
				T.@_("$ZATECORD$_MarginsText", ""),
				margin0, margin1, margin2, margin3);

			category = "$ZATECORD$_GeneralSettingsMsWord";
			list.AddBool(category, "$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption1",
				"$ZATECORD$_MsWordOption1Text",
				from.GetBool("$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption1", false, 0));
			list.AddBool(category, "$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption2",
				"$ZATECORD$_MsWordOption2Text",
				from.GetBool("$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption2", false, 0));
			list.AddBool(category, "$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption3",
				"$ZATECORD$_MsWordOption3Text",
				from.GetBool("$ZATECORD$_MsWord", "$ZATECORD$_MsWordOption3", false, 0));
			list.AddListBox(category, "$ZATECORD$_MsWord", "$ZATECORD$_AutoOpenMode",
				"$ZATECORD$_AutoOpenModeText",
				from.GetInt("$ZATECORD$_MsWord", "$ZATECORD$_AutoOpenMode", -1, 0), -1,
				Utils.LocalizedEnums.NamesOf<Utils.DOCMarkupMode>(Utils.LocalizedEnums.GetNameOf_NL_DOCMarkupMode));

			category = "$ZATECORD$_Tiling";
			list.AddListBox(category, "$ZATECORD$_Font", "$ZATECORD$_FontFace",
				T.@_("$ZATECORD$_FontFaceText", ""),
				from.GetInt("$ZATECORD$_Font", "$ZATECORD$_FontFace", -1, 0), -1,
				Utils.Controls.Tp_DataStructExtender.GetFontList());
			Utils.Controls.Tp_DataStructExtender.Set(
				TaskProcessor.Communicator.Tp_Font.FromIni(from, "$ZATECORD$_Font", "$ZATECORD$_FontKey"),
				list, category, "$ZATECORD$_Font", "");
			// new decimal(15, 0, 0, false, 2) is 15 with a scale of 2, so the default font size is
			// 0.15.
			list.AddFloat(category, "$ZATECORD$_Font", "$ZATECORD$_FontSize",
				T.@_("$ZATECORD$_FontSizeText", ""),
				from.GetFloat("$ZATECORD$_Font", "$ZATECORD$_FontSize", new decimal(15, 0, 0, false, 2), 0));
			list.AddPaperSizePicker(category, "$ZATECORD$_Font", "$ZATECORD$_PageSize",
				T.@_("$ZATECORD$_PaperSizeText", ""),
				Utils.Paper.PD.FromIni(from, "$ZATECORD$_Font", "$ZATECORD$_PageSize", "$ZATECORD$_DefaultTilingPageSize"),
				Utils.Measurement.Unit.MM, false);
			// Defaults differ by index: 10 for indices 0 and 2, and 8 for indices 1 and 3.
			margin0 = from.GetFloat("$ZATECORD$_Font", "$ZATECORD$_Margins", 10m, 0);
			margin1 = from.GetFloat("$ZATECORD$_Font", "$ZATECORD$_Margins", 8m, 1);
			margin2 = from.GetFloat("$ZATECORD$_Font", "$ZATECORD$_Margins", 10m, 2);
			margin3 = from.GetFloat("$ZATECORD$_Font", "$ZATECORD$_Margins", 8m, 3);
			list.AddMarginsPicker(category, "$ZATECORD$_Font", "$ZATECORD$_Margins",
				T.@_("$ZATECORD$_MarginsText", ""),
				margin0, margin1, margin2, margin3);

			category = "$ZATECORD$_StampTexts";
			// The whole watermark object is read from the stamp section and handed to
			// Tp_DataStructExtender.Set together with the list, the category and the section name.
			Utils.Controls.Tp_DataStructExtender.Set(
				TaskProcessor.Communicator.Tp_PrintTextWatermark.FromIni(from, "$ZATECORD$_Stamp", ""),
				list, category, "$ZATECORD$_Stamp", "");

			category = "$ZATECORD$_Pictogram";
			Utils.Controls.Tp_DataStructExtender.Set(
				TaskProcessor.Communicator.Tp_PagesCollage.FromIni(from, "$ZATECORD$_PagesCollage", ""),
				list, category, "$ZATECORD$_PagesCollage", "");

			category = "$ZATECORD$_GeneralSettingsPDF";
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_InputOption1",
				T.@_("$ZATECORD$_InputOption1Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_InputOption1", true, 0));
			list.AddBool(category, "$ZATECORD$_GeneralSettings", "$ZATECORD$_InputOption2",
				T.@_("$ZATECORD$_InputOption2Text", ""),
				from.GetBool("$ZATECORD$_GeneralSettings", "$ZATECORD$_InputOption2", false, 0));
			// The recurse flag and the subfolder masks are read separately but combined into one
			// picker, which is also given the mask key so that both values can be written back.
			var recurseSubfolders = from.GetBool("$ZATECORD$_InputFolders", "$ZATECORD$_RecurseSubfolders", true, 0);
			var subfolderMasks = from.GetStringList("$ZATECORD$_InputFolders", "$ZATECORD$_SubfolderMasks", null);
			list.AddRecurseSubfoldersPicker(category, "$ZATECORD$_InputFolders", "$ZATECORD$_RecurseSubfolders",
				T.@_("$ZATECORD$_RecurseSubfoldersText", ""),
				recurseSubfolders, "$ZATECORD$_SubfolderMasks", subfolderMasks);
			// The folder picker also receives the main window's Macro member alongside the stored
			// folder.
			list.AddFolderPicker(category, "$ZATECORD$_Common", "$ZATECORD$_OutputFolder",
				T.@_("$ZATECORD$_OutputFolderText", ""),
				from.GetString("$ZATECORD$_Common", "$ZATECORD$_OutputFolder", "$ZATECORD$_DefaultOutputFolder", 0),
				_mainWin.Macro);
			list.AddPasswordListPicker(category, "$ZATECORD$_Settings", "$ZATECORD$_Passwords",
				T.@_("$ZATECORD$_PasswordsText", ""),
				from.GetStringList("$ZATECORD$_Settings", "$ZATECORD$_Passwords", null));
			list.AddTextEditorPicker(category, "$ZATECORD$_Common", "$ZATECORD$_InputTextList",
				T.@_("$ZATECORD$_InputTextListText", ""),
				from.GetStringList("$ZATECORD$_Common", "$ZATECORD$_InputTextList", null));

			category = "$ZATECORD$_Application";
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_ApplicationOption1",
				T.@_("$ZATECORD$_ApplicationOption1Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_ApplicationOption1", false, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_ApplicationOption2",
				T.@_("$ZATECORD$_ApplicationOption2Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_ApplicationOption2", false, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_ApplicationOption3",
				T.@_("$ZATECORD$_ApplicationOption3Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_ApplicationOption3", false, 0));
			list.AddListBox(category, "$ZATECORD$_Common", "$ZATECORD$_ViewMode",
				T.@_("$ZATECORD$_ViewModeText", ""),
				from.GetInt("$ZATECORD$_Common", "$ZATECORD$_ViewMode", 0, 0), 0,
				Utils.LocalizedEnums.NamesOf<MainWindow.ViewMode>(MainWindow.GetNameOf_ViewMode));

			category = "$ZATECORD$_Common";
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_CommonOption1",
				T.@_("$ZATECORD$_CommonOption1Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_CommonOption1", true, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_CommonOption2",
				T.@_("$ZATECORD$_CommonOption2Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_CommonOption2", true, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_CommonOption3",
				T.@_("$ZATECORD$_CommonOption3Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_CommonOption3", true, 0));
			// Each tuple from T.GetLanguages(".") becomes a pair built from its third and first
			// items, in that order, for the language ListBox.
			var languages = new List<Tuple<string, string>>();
			T.GetLanguages(".").ForEach(x => languages.Add(new Tuple<string, string>(x.Item3, x.Item1)));
			// Unlike the other ListBox calls, the language box is passed null as its default
			// value.
			list.AddListBox(category, "$ZATECORD$_Common", "$ZATECORD$_Language",
				T.@_("$ZATECORD$_LanguageText", ""),
				from.GetString("$ZATECORD$_Common", "$ZATECORD$_Language", "$ZATECORD$_DefaultLanguage", 0),
				null, languages);

			category = "$ZATECORD$_Performance";
			list.AddLongUpDown(category, "$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue1",
				T.@_("$ZATECORD$_PerformanceValue1", ""),
				from.GetInt("$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue1", 5, 0),
				5L, 1L, 2147483647L, 1L, "$ZATECORD$_PerformanceValue1Unit");
			list.AddLongUpDown(category, "$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue2",
				T.@_("$ZATECORD$_PerformanceValue2Text", ""),
				from.GetInt("$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue2", 512, 0),
				512L, 1L, 8192L, 64L, "$ZATECORD$_PerformanceValue2Unit");
			list.AddLongUpDown(category, "$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue3",
				T.@_("$ZATECORD$_PerformanceValue3Text", ""),
				from.GetInt("$ZATECORD$_Settings", "$ZATECORD$_PerformanceValue3", 4096, 0),
				4096L, 1L, long.MaxValue, 1024L, "$ZATECORD$_PerformanceValue3Unit");
			// Collecting the stored helpers into a HashSet drops duplicate entries. When
			// GetEnumList returns null, the ?. skips ForEach and the picker starts with no
			// selection.
			var helpers = new HashSet<Utils.HelperId>();
			from.GetEnumList<Utils.HelperId>("$ZATECORD$_Settings", "$ZATECORD$_Helpers")?.ForEach(x => helpers.Add(x));
			list.AddEnumMultiSelect<Utils.HelperId>(category, "$ZATECORD$_Settings", "$ZATECORD$_Helpers",
				T.@_("$ZATECORD$_HelpersText", ""),
				helpers.ToList(), null, null, true);

			category = "$ZATECORD$_Logging";
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_LoggingOption1",
				T.@_("$ZATECORD$_LoggingOption1Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_LoggingOption1", true, 0));
			// The stored verbosity is cast from an integer that defaults to 3, while Verbose is
			// passed as the item's default.
			list.AddEnum<Utils.Logger.Verbosity>(category, "$ZATECORD$_Common", "$ZATECORD$_Verbosity",
				T.@_("$ZATECORD$_VerbosityText", ""),
				(Utils.Logger.Verbosity)from.GetInt("$ZATECORD$_Common", "$ZATECORD$_Verbosity", 3, 0),
				Utils.Logger.Verbosity.Verbose, null);
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_LoggingOption2",
				T.@_("$ZATECORD$_LoggingOption2Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_LoggingOption2", false, 0));
			list.AddBool(category, "$ZATECORD$_Common", "$ZATECORD$_LoggingOption3",
				T.@_("$ZATECORD$_LoggingOption3Text", ""),
				from.GetBool("$ZATECORD$_Common", "$ZATECORD$_LoggingOption3", true, 0));
			return list;
		}

		/// <summary>
		/// Builds the print-engine tab: for each file type that has presets, it adds an enum choice
		/// whose current value is the stored primary helper when that helper is among the type's
		/// presets.
		/// </summary>
		private Utils.Controls.PropertyItemList import_PropertyItemList(in IniFile _from)
		{
			var list = new Utils.Controls.PropertyItemList();
			// The in parameter is copied into a local because C# does not allow in, ref or out
			// parameters to be used inside the lambda below.
			IniFile from = _from;
			var primaryHelpers = new Dictionary<Utils.FileType, Utils.HelperId>();
			// EnumNames can return null, in which case ?. skips the whole scan and no primary
			// helper is known.
			from.EnumNames("$ZATECORD$_GeneralSettings", "$ZATECORD$_PrimaryLocalUtility")?.ForEach(name =>
			{
				// Names shorter than 12 characters are skipped. For longer names, everything from
				// position 10 on is taken as the extension, so a 13-character name yields a
				// 3-character extension.
				if (name.Length >= 12)
				{
					var extension = name.Substring(10);
					// The extension is prefixed with a dot and resolved to a file type; only a
					// return value of 0 counts, and any other return value ignores the entry.
					if (_mainWin.app.fileInfo.GetFileType("." + extension, out Utils.FileType fileType, false) == 0)
					{
						// An entry whose value does not parse to a known helper reads as Unknown
						// and is skipped.
						var helperId = from.GetEnum<Utils.HelperId>("$ZATECORD$_GeneralSettings", name, Utils.HelperId.Unknown, 0);
						if (helperId != Utils.HelperId.Unknown)
						{
							// Dictionary.Add throws if a second name resolves to a file type that
							// is already present.
							primaryHelpers.Add(fileType, helperId);
						}
					}
				}
			});
			// Adds one entry per file type returned by GetFilePresets, in that collection's
			// enumeration order.
			foreach (var presetKvp in _mainWin.app.GetFilePresets())
			{
				var presets = presetKvp.Value;
				if (primaryHelpers.ContainsKey(presetKvp.Key))
				{
					// When the stored helper is the first preset (index 0) or is not in the list
					// (-1), the preset list is used unchanged.
					var index = presets.IndexOf(primaryHelpers[presetKvp.Key]);
					if (index != -1 && index != 0)
					{
						// The swap is done on a ToList copy, so presetKvp.Value stays untouched
						// and its first entry keeps serving as the default. Example: presets [A,
						// B, C] with C stored gives choices [C, B, A], current value C and default
						// A; B keeps its place because this is a swap and not a move.
						presets = presets.ToList();
						Utils.Func.Swap(presets, 0, index);
					}
				}
				// The key is built from the file type's enum name, and the caption is that name in
				// upper case.
				list.AddEnum<Utils.HelperId>("$ZATECORD$_FileExtensions", "$ZATECORD$_GeneralSettings",
					"$ZATECORD$_PrimaryLocalUtility" + presetKvp.Key.ToString(),
					presetKvp.Key.ToString().ToUpperInvariant(),
					presets[0],
					presetKvp.Value[0],
					presets);
			}
			return list;
		}

		/// <summary>
		/// Builds the file-extension alias tab: one text list per known extension, prefilled with
		/// the stored aliases when there are any.
		/// </summary>
		private Utils.Controls.PropertyItemList import_fileExtension(in IniFile from)
		{
			var list = new Utils.Controls.PropertyItemList();
			var aliases = new Dictionary<string, List<string>>();
			// The alias lists are read by first enumerating names from the settings section. A
			// null or empty result leaves the dictionary empty, so every extension gets an empty
			// editor.
			var aliasNames = from.EnumNames("$ZATECORD$_Settings", "$ZATECORD$_Count");
			if (!aliasNames.IsNullOrEmpty())
			{
				foreach (var name in aliasNames)
				{
					var names = from.GetStringList("$ZATECORD$_Settings", name, null);
					// Names with an empty list, or names of 7 characters or fewer, are skipped.
					// Otherwise, everything from position 7 on, lower-cased, becomes the
					// dictionary key.
					if (!names.IsNullOrEmpty() && name.Length > 7)
					{
						var filePreset = name.Substring(7).ToLowerInvariant();
						aliases[filePreset] = names;
					}
				}
			}
			// Extensions are listed in alphabetical order. The dictionary lookup is
			// case-sensitive, so an extension finds its stored list only when it is spelled
			// exactly like the lower-cased key part.
			foreach (string fileExtension in Utils.FilesInfo.EnumAllExtensions().OrderBy(x => x))
			{
				string upperExtension = fileExtension.ToUpperInvariant();
				if (aliases.ContainsKey(fileExtension))
				{
					list.AddTextEditorPicker("$ZATECORD$_FileExtensions", "$ZATECORD$_Settings", "$ZATECORD$_Count" + fileExtension, upperExtension, aliases[fileExtension]);
				}
				else
				{
					list.AddTextEditorPicker("$ZATECORD$_FileExtensions", "$ZATECORD$_Settings", "$ZATECORD$_Count" + fileExtension, upperExtension, null);
				}
			}
			return list;
		}

		public SettingsDialog()
		{
			// The window style is applied before InitializeComponent, so it is in place before the
			// XAML content is built.
			thisApp = Application.Current as App;
			(Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.ResizeableDialog);
			InitializeComponent();
			// The localized title is used as a format string, with its placeholder filled by a
			// fixed key.
			Title = string.Format(T.@_("$ZATECORD$_SettingsS", ""), "$ZATECORD$_PostTitle");
			// Size and tab index come from user settings that Window_Closing writes back, so the
			// dialog reopens as it was left.
			Width = Properties.Settings.Default.SettingsDialogWidth;
			Height = Properties.Settings.Default.SettingsDialogHeight;
			// The stored tab index is clamped to the existing tabs; for example, a saved 5 with
			// four tabs becomes 3. SelectionChanged is not attached yet, so this selection saves
			// nothing.
			Tab_cnt.SelectedIndex = (Properties.Settings.Default.SettingsDialogTabIndex).Clamp(0, Tab_cnt.Items.Count - 1);
			_mainWin = Application.Current.MainWindow as MainWindow;
			// The converter is given a static reference to this dialog.
			ImageSourceConverter.dlg = this;
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Each instance of this dialog has its own _worker, so a reopened dialog can start while
			// an earlier instance's work still runs. The handler is attached here and detached in
			// Window_Closing.
			_worker.DoWork += OnWorker_DoWork;
			// The worker starts once the window is shown, so the busy indicator is visible while
			// the settings load.
			_worker.RunWorkerAsync();
		}

		private void OnWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
			// Runs on the worker thread. It refreshes printer info for the printer the print
			// processor is set to, and later steps build paper and tray lists from that info.
			_mainWin.app.printerInfo.Refresh(_mainWin.printProcessor.settings.PrinterName);
			// Reload picks up changes on disk before the clone is taken, so the dialog starts from
			// current values.
			_mainWin.settings.Reload();
			// _settings must be a clone: edits stay out of the main window's settings until OK,
			// and Cancel simply discards the clone.
			_settings = _mainWin.settings.Clone(null);
			_install = _mainWin.settings.GetInstallTimeDefaultIni(_mainWin);
			// Controls may only be touched on the UI thread, so filling them is queued on the
			// window's dispatcher at ContextIdle priority instead of being done here.
			Dispatcher.BeginInvoke(new Action(Dispatcher_Invoke), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
		}

		private void Dispatcher_Invoke()
		{
			// Runs on the UI thread after OnWorker_DoWork has set _settings and _install.
			Window_Load();
		}

		private void Window_Load()
		{
			try
			{
				// Only the selected tab is filled here; the other tabs are filled when they are
				// selected.
				load_to_controls();
				// The tab handler is attached only after the first load has succeeded, so tab
				// switches are tracked only once _settings holds data.
				Tab_cnt.SelectionChanged += Tab_cnt_SelectionChanged;
			}
			catch (Exception exc)
			{
				StyledMessageBox.Show(string.Format("$ZATECORD$_CouldnTLoadTheSettingsSErrorS", exc), "$ZATECORD$_Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
				// Setting DialogResult closes a window shown with ShowDialog, so a failed load
				// ends the dialog.
				DialogResult = false;
			}
			finally
			{
				// The busy indicator is hidden whether loading succeeded or failed.
				BusyIndicator_prg.Visibility = Visibility.Hidden;
			}
		}

		private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Detaching stays paired with the += in Window_Loaded.
			_worker.DoWork -= OnWorker_DoWork;
			// Re-enables translation lookups, which load_to_controls leaves disabled.
			Utils.Localization.T.Enabled = true;
			Properties.Settings.Default.SettingsDialogWidth = Width;
			Properties.Settings.Default.SettingsDialogHeight = Height;
			// SelectedIndex is -1 when no tab is selected, and that value is not stored, so the
			// clamp in the constructor never has to deal with it.
			if (Tab_cnt.SelectedIndex != -1)
				Properties.Settings.Default.SettingsDialogTabIndex = Tab_cnt.SelectedIndex;
		}

		// The Common tab reads and writes the entries the settings are loaded from: copies,
		// collation and the first page's tray are the print settings (WorkerCfg, printer section),
		// the page range is the engine's (TaskInvoker, communicator section), the cover and report
		// page options are the printer's additional settings.
		const string Printer = PrintCommon.Constants.Sections.Printer;
		/// <summary>
		/// The page-range key and its all-pages value come from resource lookups at run time, so
		/// they are static readonly fields rather than const.
		/// </summary>
		static readonly string Communicator = PrintCommon.Constants.Sections.Communicator;
		const string Additional = TaskTags.ADDITIONAL_SETTINGS;
		const string FirstPageTray = "1頁目の用紙トレイ";
		static readonly string PageRangeKey = TaskProcessor.Communicator.__Res.GetString("CommunicatorSrvr_Task_PageRange");
		/// <summary>
		/// Sentinel for "every page". import_common compares against it to choose the radio button,
		/// and export_common writes it whenever no explicit range applies.
		/// </summary>
		static readonly string AllPages = TaskProcessor.Communicator.__Res.GetString("FileFilter_RangeAll");

		private void import_common()
		{
			// Passing true removes tray id -3 from the choices; -2 is used when nothing is stored.
			// The third argument is a tray id, not a list position.
			update_paper_source_list(PaperSource_cbx, PaperSource_txt, _settings.GetInt(Printer, FirstPageTray, -2, 0), true);
			var PageRange = _settings.GetString(Communicator, PageRangeKey, AllPages, 0);
			// A stored range equal to the sentinel checks All pages and clears the text box; any
			// other value checks the range button and is shown as the text.
			AllPages_rbt.IsChecked = PageRange == AllPages;
			PageRange_rbt.IsChecked = !AllPages_rbt.IsChecked;
			PageRange_edt.Text = PageRange == AllPages ? "" : PageRange;
			Copies_spn.Value = _settings.GetInt(Printer, "Copies", 1, 0);
			// The stored integer is cast to CollationMode and selected among one item per enum
			// value, with 1 as the default.
			set_collation_cbx_value(Collation_cbx, (Utils.CollationMode)_settings.GetInt(Printer, "Collate", 1, 0));
			PrintCoverPage_cbx.IsChecked = _settings.GetBool(Additional, TaskTags.printCoverPage, false, 0);
			// The report-page box is always checked and disabled, and export_common always writes
			// true for it, so this option cannot be changed from this tab.
			PrintReportPage_cbx.IsChecked = true;
			PrintReportPage_cbx.IsEnabled = false;
			PrintReportPage_cbx.Content = T.@_("$ZATECORD$_PrintReportPageCaption", "");
			// Selects the stored cover-page template, or the default template when none is stored.
			update_cover_page_name_list(CoverPageName_cbx, _settings.GetString(Additional, TaskTags.coverPageTemplate, TaskTags.defaultCoverPageTemplate, 0));
		}

		private void export_common(IniFile to)
		{
			// The tray id is read back from the selected item's Tag; with nothing selected,
			// PageSizeBased is written.
			to.SetInt(Printer, FirstPageTray,
				(int)((PaperSource_cbx.SelectedItem as ComboBoxItem)?.Tag ?? Utils.SourceTrayId.PageSizeBased), 0, null);
			// A null IsChecked counts as All pages. A range that is blank after trimming also
			// stores the sentinel, so "   " saves all pages and " 1-3 " saves "1-3".
			if (AllPages_rbt.IsChecked ?? true)
				to.SetString(Communicator, PageRangeKey, AllPages, 0);
			else
				to.SetString(Communicator, PageRangeKey, PageRange_edt.Text.Trim().IsEmpty() ? AllPages : PageRange_edt.Text.Trim(), 0);
			to.SetInt(Printer, "Copies", (int)Copies_spn.Value, 0, null);
			// Collation is read from the Tag that set_collation_cbx_value stored; with no
			// selection, ByDocuments is written.
			to.SetInt(Printer, "Collate",
				(int)((Collation_cbx.SelectedItem as ComboBoxItem)?.Tag ?? Utils.CollationMode.ByDocuments), 0, null);
			to.SetBool(Additional, TaskTags.printCoverPage, PrintCoverPage_cbx.IsChecked ?? false, 0);
			to.SetBool(Additional, TaskTags.printReportPage, true, 0);
			// The template is saved from the combo box's Text, that is, the name shown.
			to.SetString(Additional, TaskTags.coverPageTemplate, CoverPageName_cbx.Text, 0);
		}

		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
			Utils.Localization.T.Enabled = true;
			// Only the visible tab is saved here; the other tabs were written into _settings when
			// the user left them.
			save_from_controls(Tab_cnt.SelectedIndex);
			// The serialized working copy is handed to the main window and only then saved, so the
			// save writes the edited values.
			_mainWin.SetNewConfig(_settings.ToString());
			_mainWin.settings.Save();
			_mainWin.FinalizeIni();
			DialogResult = true;
			Close();
		}

		/// <summary>
		/// Fills a combo box with the printer's trays and selects the one whose id equals
		/// selectedIndex. Any exception is caught and ignored, and the combo keeps whatever it held
		/// at that point.
		/// </summary>
		private void update_paper_source_list(System.Windows.Controls.ComboBox SettingsFormcomboBox, System.Windows.Controls.TextBlock SettingsFormlabel, int selectedIndex, bool skipNonPS)
		{
			try
			{
				SettingsFormcomboBox.Items.Clear();
				// The dictionary is copied so that removing -3 does not change the printer info's
				// own list.
				var dict = new Dictionary<int, string>(_mainWin.app.printerInfo.GetTrayListWithNames());
				if (skipNonPS && dict.ContainsKey(-3))
					dict.Remove(-3);
				// With no trays left, both the combo and its label are disabled, and export_common
				// then falls back to PageSizeBased.
				if (dict.Count == 0)
				{
					SettingsFormcomboBox.IsEnabled = false;
					SettingsFormlabel.IsEnabled = false;
					return;
				}
				int index = 0;
				var sep = false;
				// Negative ids are special entries whose names go through T; non-negative ids are
				// real trays shown by name. A separator goes in where a non-negative id follows a
				// negative one, and index counts the separator so that it matches the Items
				// positions. Example: ids -2, -1, 1, 2 give items -2, -1, separator, 1, 2, and
				// tray 1 gets SelectedIndex 3.
				foreach (var kv in dict)
				{
					if (kv.Key >= 0 && sep)
					{
						SettingsFormcomboBox.Items.Add(new Separator());
						index++;
					}
					sep = kv.Key < 0;
					SettingsFormcomboBox.Items.Add(new ComboBoxItem { Content = kv.Key < 0 ? T.@_(kv.Value, "") : kv.Value, Tag = kv.Key });
					if (selectedIndex == kv.Key)
					{
						SettingsFormcomboBox.SelectedIndex = index;
					}
					index++;
				}
				// Items.Clear above resets the selection to -1, so an id that matches no tray
				// falls back to the first item.
				if (SettingsFormcomboBox.SelectedIndex < 0)
					SettingsFormcomboBox.SelectedIndex = 0;
			}
			catch { }
		}

		/// <summary>
		/// Rebuilds the combo with one item per CollationMode value in enum order. Values other
		/// than the three handled cases get null text but are still added.
		/// </summary>
		private void set_collation_cbx_value(System.Windows.Controls.ComboBox SettingsFormcomboBox, Utils.CollationMode mode)
		{
			SettingsFormcomboBox.Items.Clear();
			var index = 0;
			foreach (Utils.CollationMode m in Enum.GetValues(typeof(Utils.CollationMode)))
			{
				string text = null;
				switch (m)
				{
					case Utils.CollationMode.ByPages: text = T.@_("$ZATECORD$_PagesByPages", ""); break;
					case Utils.CollationMode.ByDocuments: text = T.@_("$ZATECORD$_DocumentsByPages", ""); break;
					case Utils.CollationMode.BySetOfDocuments: text = T.@_("$ZATECORD$_SetsOfDocuments", ""); break;
				}
				// The enum value goes into Tag, which export_common casts back to int.
				SettingsFormcomboBox.Items.Add(new ComboBoxItem { Content = text, Tag = m });
				if (mode == m)
					SettingsFormcomboBox.SelectedIndex = index;
				index++;
			}
			if (SettingsFormcomboBox.SelectedIndex < 0)
				SettingsFormcomboBox.SelectedIndex = 0;
		}

		/// <summary>
		/// Fills the cover-page combo and selects the entry whose text equals name exactly, falling
		/// back to the first entry. A null or empty list leaves the combo empty, and any exception
		/// is ignored.
		/// </summary>
		private void update_cover_page_name_list(System.Windows.Controls.ComboBox SettingsFormcomboBox, string name)
		{
			try
			{
				SettingsFormcomboBox.Items.Clear();
				var list = _mainWin.app.GetCoverPageList();
				if (list.IsNullOrEmpty()) return;
				var index = 0;
				foreach (var item in list)
				{
					SettingsFormcomboBox.Items.Add(new ComboBoxItem { Content = item });
					if (item == name)
						SettingsFormcomboBox.SelectedIndex = index;
					index++;
				}
				if (SettingsFormcomboBox.SelectedIndex < 0)
					SettingsFormcomboBox.SelectedIndex = 0;
			}
			catch { }
		}

		private void Tab_cnt_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// SelectionChanged is a routed event, so changes bubbling up from combo boxes inside
			// the tabs also arrive here; only changes raised by the TabControl itself, with a tab
			// being left, are handled.
			if (e.Source is TabControl && e.RemovedItems.Count > 0)
			{
				if (e.RemovedItems[0] is TabItem Tabitem)
				{
					// The tab being left is saved before the new one is loaded from _settings, so
					// edits carry across tabs.
					save_from_controls(to_int(Tabitem));
					load_to_controls();
				}
			}
		}

		private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
		{
			// The reset happens only after the user answers Yes.
			if (StyledMessageBox.Result.Yes == StyledMessageBox.Show(
				T.@_("$ZATECORD$_AllSettingsWillBeResetToDefaultValuesDoYouWantToContinue", ""),
				T.@_("$ZATECORD$_SettingsHaveBeenChanged", ""),
				StyledMessageBox.ButtonKind.YesNo,
				System.Windows.MessageBoxImage.Exclamation))
			{
				// Replaces the working copy with a clone of the install defaults and reloads only
				// the visible tab; other tabs pick up the defaults when they are next selected.
				// Nothing is written to disk until OK.
				_settings = _install.Clone(null);
				load_to_controls();
			}
		}

		private void load_to_controls()
		{
			try
			{
				// Translation lookups are off while the property grids are built and on only for
				// the Common tab. The finally block turns them off again in every case, including
				// after an exception.
				Utils.Localization.T.Enabled = false;
				switch (Tab_cnt.SelectedIndex)
				{
					case 0:
						Utils.Localization.T.Enabled = true;
						import_common();
						break;
					// Each property-grid tab gets a freshly built list that replaces its current
					// content.
					case 1: Advanced_pg.FromList(import_advanced(in _settings)); break;
					case 2: PrintEngine_pg.FromList(import_PropertyItemList(in _settings)); break;
					case 3: FileExtensionAliases_pg.FromList(import_fileExtension(in _settings)); break;
				}
			}
			finally
			{
				Utils.Localization.T.Enabled = false;
			}
		}

		private void save_from_controls(int tab)
		{
			// The index decides which tab writes into _settings; any other index writes nothing.
			switch (tab)
			{
				case 0: export_common(_settings); break;
				case 1: Advanced_pg.ToIni(_settings); break;
				case 2: PrintEngine_pg.ToIni(_settings); break;
				case 3: FileExtensionAliases_pg.ToIni(_settings); break;
			}
		}

		/// <summary>
		/// Maps a tab to the index used by save_from_controls. A tab whose name is not listed gives
		/// its position in Tab_cnt, which is the same order.
		/// </summary>
		private int to_int(TabItem Tabitem)
		{
			// The switch matches the tab's Name; any other tab falls back to its position, and a
			// tab not found in Tab_cnt maps to 0 through Math.Max.
			switch (Tabitem.Name)
			{
				case "$ZATECORD$_Common_tab": return 0;
				case "$ZATECORD$_Advanced_tab": return 1;
				case "$ZATECORD$_PrintEngine_tab": return 2;
				case "$ZATECORD$_FileExtensionAliases_tab": return 3;
			}
			return Math.Max(0, Tab_cnt.Items.IndexOf(Tabitem));
		}
	}
}
