/*
 * Loads, saves and converts the window's print lists, and also holds an update check and a handler
 * that cancels file loading. AddListFiles is the entry point for opening a list. An Excel workbook
 * is first turned into a temporary INI by the print processor, rewritten by ConvertIniToPrintList
 * into the list layout, and then read like any other list. DeserializeFilelist reads that layout,
 * whose sections File1..FileN are counted by PrnList/Files, and falls back to
 * DeserializeTextFilelist when the file does not load as INI. SerializeFilelist writes this.files
 * back in the same layout, so key names must stay in step across these methods.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Globalization;
using System.IO;
using System.Timers;
using System.Drawing.Printing;
using System.Collections.Concurrent;
using PrintConductor.Properties;
using System.Runtime.CompilerServices;
using Utils;
using Utils.Controls;
using SharpCompress.Archives;
using SharpCompress.Common;

namespace PrintConductor
{
	/// <summary>
	/// Логика взаимодействия для MainWindow.xaml
	/// </summary>
	public partial class MainWindow : Window,INotifyPropertyChanged
	{
		//=============================================================================
		public Visibility LoadFilesPanelVisible 
		{ 
			get 
			{ 
				// Both conditions must hold: the panel shows only while a panel has been requested
				// and PcStatus is LoadingFiles, so a request made in any other state stays
				// collapsed.
				return loadingPanelRequested && PcStatus==GlobalStatus.LoadingFiles ? Visibility.Visible : Visibility.Collapsed;
			}//get 
			set 
			{
				// Only the request flag is stored; the value actually shown is recomputed by the
				// getter from the flag and the current status.
				loadingPanelRequested=value==Visibility.Visible;
				OnPropertyChanged("LoadFilesPanelVisible");
			}//set 
		}//LoadFilesPanelVisible

		//=============================================================================
		/// <summary>
		/// Проверка наличия и отображение информации о наличии обновлений;
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]private bool CheckForUpdates()
		{
			// Returns false without touching the UI when no check is due.
			if(!ShouldCheckForNewVersion())
				return false;

			try{//Отображение окна ожидания;
				// Whatever path the method takes, including the early returns below, the finally
				// block hides this indicator again.
				this.BusyIndicator_prg.Visibility=Visibility.Visible;

				//Инициализация;
				Utils.WebClientEx webclient=new Utils.WebClientEx();
				string verInfo;

				// A failed download is only logged and reported as false, so the check date below
				// is not updated.
				if(!webclient.GetFile(out verInfo,this.app.GetVersionInfoTextLink(""),GetUserAgent())){
					log.Error("Не удалось проверить наличие обновлений. "+webclient.errorMsg+" Возможно, у Вас отсутствует подключение к Интернету."); 
					return false;
				}

				log.Ok("Файл информации об обновлениях загружен с сервера.");
				// Splitting with a null separator array splits on whitespace, and the reply must
				// give exactly two tokens, otherwise the method gives up.
				string[] aVersion=verInfo.Split(null as char[]);
				if(aVersion.Length!=2){
					return false;
				}//if

				// A comma decimal separator is normalised, so a first token of "7,5" parses with
				// the invariant culture as 7.5 instead of failing.
				aVersion[0]=aVersion[0].Replace(',','.');
				decimal newVersion;
				if(decimal.TryParse(aVersion[0],NumberStyles.Any, CultureInfo.InvariantCulture, out newVersion)){
					// The dialog appears only when the server version is above 7; it reads the
					// release notes and the download address from the version XML.
					if(newVersion>7m)
						new Classes.PropertyStrategy(null){Owner=this as Window}.ShowDialog();
				}else
					return false;

				// The check date is assigned only on this successful path; a parse failure or a
				// bad token count returns before it.
				Settings.Default.CheckNewVerDate=DateTime.Now;
			}
			finally{
				this.BusyIndicator_prg.Visibility=Visibility.Hidden;
			}
			return true;
		}//CheckForUpdates

		//=============================================================================
		/// <summary>
		/// После того, как основные компоненты программы уже созданы.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]private void OnMainComponentsCreated()
		{
		}//OnMainComponentsCreated

		//=============================================================================
		[MethodImpl(MethodImplOptions.NoInlining)]private int AddListFiles(string fname)
		{
			//Попытка преобразовать дополнительные типы файлов в INI-списки;
			Utils.FileType ftype;
			// Only Xls and XlsX files are converted first; any other type, or a failed type check,
			// goes straight to the list readers with the original name.
			if(this.printProcessor.fileInfo.GetFileType(fname,out ftype,false)==ERetcode.rc_Ok){
				if(ftype==Utils.FileType.Xls || ftype==Utils.FileType.XlsX){
					// A unique name in the print processor's temp folder keeps repeated imports
					// from overwriting each other's intermediate INI.
					string tmpFilename=Utils.Func.GetUniqueFilepath(this.printProcessor.TempFolderPath,"~xlsres",".ini");
					if(this.printProcessor.ConvertExcelToIniFile(fname,tmpFilename,new List<string>(){
						"Раздаточная",
						"Отчет об исключенных файл",
						"Печать бланка ФТС с  по ",
						"Сведения об отправлении почтовых словарей по подведомственности, адресам,перечню документов",
						"Список документов",
						"Сертификаты соответствия",
						"разНАРЯД (оригинал)",
						"разНАРЯД (копия)",
					})!=ERetcode.rc_Ok)
						//Игнорируем файлы, которые нужно исключить;
						return 0;

					//Если не удалось преобразовать файл в список, некоторые типы файлов
					// нужно игнорировать.
					if(ConvertIniToPrintList(tmpFilename)!=ERetcode.rc_Ok)
						return 0;

					//Отображение полученного списка;
					fname=tmpFilename;
				}//if
			}//if

			// DeserializeFilelist can return a non-null empty list, so both the count and the list
			// are checked before loading.
			List<FileEntry_Exchange> files;
			if(DeserializeFilelist(fname,out files)>0 && !files.IsNullOrEmpty()){
				ApplySortList();
				// Sorting is applied before the entries are loaded, and the method's result is
				// whatever count LoadFilesOrFolders returns.
				return LoadFilesOrFolders<FileEntry_Exchange>(FilesOrFoldersToLoad.FileList,files,null,0);
			}//if
			return 0;
		}//AddListFiles

		//=============================================================================
		/// <summary>
		/// Создание списка файлов для печати из INI-файла списка.
		/// </summary>
		/// <param name="filename">Полное имя INI-файла списка.</param>
		/// <param name="list">Список, имя которого указано в filename.</param>
		/// <returns>Количество элементов в списке.</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]private int DeserializeFilelist(string filename,out List<FileEntry_Exchange> list)
		{

			list=null;

			//Попытка загрузить файл;
			Utils.IniFile printFilelist=new Utils.IniFile();
			// A file that does not load as INI is treated as a plain text list, so one entry point
			// accepts both formats.
			if(!printFilelist.LoadFromFile(filename)){
				//Если файл не является INI-файлом списка, но является просто набором строк;
				return DeserializeTextFilelist(filename,out list);
			}//if

			//Формирование списка печати;
			int fileCount=printFilelist.GetInt("PrnList","Files",0,0);
			// A missing or zero PrnList/Files value yields 0 with list left null.
			if(fileCount==0)//Если список пуст;
				return 0;

			list=new List<FileEntry_Exchange>(fileCount);
			for(int i=0;i<fileCount;i++){
				string section=string.Format("File{0}",i+1);
				string type=printFilelist.GetString(section,"Type","",0);
				// The same Type key is read twice: with last argument 0 as the entry kind string
				// and with 1 as the status enum, mirroring the two writes in SerializeFilelist.
				if(type=="Separator"){
					list.Add(new FileEntry_Exchange(){listItemType=FileEntry.ListItemType.Pause});
				}else if(type=="File"){
					// Entries whose kind is neither Separator nor File are skipped, so the
					// returned count can be below fileCount. For example, Files=3 with File2
					// lacking Type gives 2 entries.
					FileEntry_Exchange fi=new FileEntry_Exchange(){
						root=printFilelist.GetInt(section,"Folder",0,0),
						path=printFilelist.GetString(section,"Path","",0),
						archive=printFilelist.GetString(section,"Archive","",0),
						size=printFilelist.GetLong(section,"Size",0,0),
						pages=printFilelist.GetInt(section,"Pages",0,0),
						status=printFilelist.GetEnum<FileEntry.Status>(section, 
							"Type", FileEntry.Status.Waiting, 1),
					};
					try{
						// Environment variables in stored paths are expanded; if expansion throws,
						// the raw path is kept.
						fi.path=Environment.ExpandEnvironmentVariables(fi.path);
					}catch{}
					try{
						// The stored value is a DateTime.ToBinary long; a value FromBinary rejects
						// falls back to MinValue rather than failing the whole list.
						fi.lastModifiedTime=DateTime.FromBinary(printFilelist.GetLong(section,"lastModifiedTime",DateTime.MinValue.ToBinary(),0));
					}catch{
						fi.lastModifiedTime=DateTime.MinValue;
					}
					try{
						// The delivery time is assigned only when the key exists; otherwise the
						// field keeps its default.
						if(printFilelist.EntryExists(section,"MailDeliveryTime",-1))
							fi._mailDeliveryTime=DateTime.FromBinary(printFilelist.GetLong(section,"MailDeliveryTime",DateTime.MinValue.ToBinary(),0));
					}catch{}

					//Параметры печати файла из списка;
					if(printFilelist.GetBool(section,"HasSeparateSettings",false,0)){
						// Each missing item key defaults to the processor's current global setting
						// at load time, so a partly written section inherits today's settings.
						fi.separateSettings=new FileEntry_SeparateSettings(){
							copies=printFilelist.GetInt(section,"ItemCopies",this.printProcessor.settings.copyCount,0),
							duplexMode=(DuplexMode)printFilelist.GetInt(section,"ItemDuplexMode",(int)this.printProcessor.settings.duplexMode,0),
							pageOrientation=(PageOrientation)printFilelist.GetInt(section,"ItemOrientation",(int)this.printProcessor.settings.pageOrientation,0),
							pageRange=printFilelist.GetString(section,"ItemPageRange",this.printProcessor.pageRange,0),
							sourceTrayID=(SourceTrayId)printFilelist.GetInt(section,"ItemSourceTrayId",(int)this.printProcessor.settings.firstPageSourceTrayId,0),
							paperSizeID=(PaperSizeId)printFilelist.GetInt(section,"ItemPaperSizeId",(int)this.printProcessor.settings.paperSizeId,0),
							colorMode=(PrinterColorMode)printFilelist.GetInt(section,"ItemColorMode",(int)this.printProcessor.settings.colorMode,0),
							customText=printFilelist.GetString(section,"ItemCustomText",null,0),
						};
					}//if
					list.Add(fi);
				}//if
			}//for

			return list.Count;
		}//DeserializeFilelist

		//=============================================================================
		[MethodImpl(MethodImplOptions.NoInlining)]private int DeserializeTextFilelist(string filename,out List<FileEntry_Exchange> list)
		{
			list=null;
			// The encoding is detected per file with UTF-8 as the fallback.
			string[] aLines=Utils.LongFile.ReadAllLines(filename,Utils.Func.GetFileEncoding(filename,Encoding.UTF8));
			if(!aLines.IsNullOrEmpty()){
				list=new List<FileEntry_Exchange>();
				bool streamList=false;
				for(int i=0;i<aLines.Length;i++){
					// A "sep=" line is skipped only when it is the very first line; later ones are
					// read as paths.
					if(i==0 && aLines[i].StartsWith("sep="))
						continue;//Пропуск строки разделителей колонок табличных данных;
					// Blank lines and lines starting with the "Не найден" prefix are skipped.
					if(aLines[i].StartsWith("Не найден") || string.IsNullOrWhiteSpace(aLines[i]))
						continue;

					string fname=null;
					string itemCopies=null;
					string itemSourceTrayID=null;
					string itemPageRange=null;
					string itemDuplexMode=null;
					string itemOrientation=null;

					#region STREAMLINE [string[] tokens=aLines[i].Split('\t');]
					//Определение форматов строк;
					if(aLines[i].Contains("Файл\tПотоков печати\t")){
						//Потоковый список;
						streamList=true;
						// Seeing the header switches every later line to tab-separated columns;
						// the header itself adds no entry.
						continue;
					}//if
					if(streamList){
						// Columns are positional: path, copies, tray id, page range, duplex,
						// orientation. A line "C:\a.pdf\t2\t\t1-3" gives copies 2, tray "" (no
						// parse, left unset) and page range "1-3".
						string[] tokens=aLines[i].Split('\t');
						fname=tokens[0];
						if(tokens.Length>=2)
							itemCopies=tokens[1];
						if(tokens.Length>=3)
							itemSourceTrayID=tokens[2];
						if(tokens.Length>=4)
							itemPageRange=tokens[3];
						if(tokens.Length>=5)
							itemDuplexMode=tokens[4];
						if(tokens.Length>=6)
							itemOrientation=tokens[5];
					}else if(aLines[i].StartsWith("\"")){
						//Список, полученный из буфера обмена при копировании
						// заголовков окон проводника;
						fname=Utils.StringExtensions.Between(aLines[i],"\"","\"",StringComparison.InvariantCulture);
					}else{
						//Простой путь файла списка;
						fname=aLines[i];
					}//if
					#endregion

					// For quoted lines, only the text between the first pair of quotes is used as
					// the path.
					if(fname!=null){
						LongFileInfo fi=null;
						try{
							// A path that LongFileInfo cannot open is dropped silently by moving
							// on to the next line.
							fi=new LongFileInfo(fname);
						}catch{
							continue;
						}

						FileEntry_Exchange fe=new FileEntry_Exchange(){
							path=fname,
							size=fi.Length,
						};
						try{
							fe.lastModifiedTime=fi.LastWriteTime;
						}catch{
							fe.lastModifiedTime=DateTime.MinValue;
						}

						//Параметры печати файла из списка;
						if(		itemCopies != null
							||	itemSourceTrayID != null
							||	itemPageRange != null
							||	itemDuplexMode != null
							||	itemOrientation != null
						){
							// Separate settings are created when any column is present, even an
							// empty one, but only values that parse are assigned; a present page
							// range is copied as is, empty included.
							fe.separateSettings=new FileEntry_SeparateSettings();
							int result;
							if(int.TryParse(itemCopies,out result))
								fe.separateSettings.copies=result;
							if(int.TryParse(itemSourceTrayID,out result))
								fe.separateSettings.sourceTrayID=(SourceTrayId)result;
							if(itemPageRange!=null)
								fe.separateSettings.pageRange=itemPageRange;
							if(int.TryParse(itemDuplexMode,out result))
								fe.separateSettings.duplexMode=(DuplexMode)result;
							if(int.TryParse(itemOrientation,out result))
								fe.separateSettings.pageOrientation=(PageOrientation)result;
						}//if

						list.Add(fe);
					}//if

				}//for

				// The list is returned non-null even when every line was skipped, giving 0.
				return list.Count;
			}//if
			return 0;
		}//DeserializeTextFilelist

		//=============================================================================
		/// <summary>
		/// Сохранение списка печати
		/// </summary>
		/// <param name="pfname">
		/// Полное имя файла списка печати;</param>
		/// <returns> Возвращает код результата. </returns>
		[MethodImpl(MethodImplOptions.NoInlining)]private ERetcode SerializeFilelist(string pfname)
		{
			Utils.IniFile printFilelist=new Utils.IniFile();
			// The count includes pauses, since every element of this.files gets its own FileN
			// section.
			printFilelist.SetInt("PrnList","Files",this.files.Count,0);
			for(int i=0;i<this.files.Count;i++){
				string section=string.Format("File{0}",i+1);
				FileEntry fi=this.files[i];

				if(fi.IsPause){
					printFilelist.SetString(section,"Type","Separator",0);
				}else{
					printFilelist.SetString(section,"Type","File",0);

					// Status goes under the Type key with last argument 1, separate from the kind
					// written with 0, and DeserializeFilelist reads it back the same way.
					printFilelist.SetEnum<FileEntry.Status>(section,"Type", fi.status,1);

					printFilelist.SetString(section,"Path",fi.Fullpath,0);
					// Pages and Folder are written only when positive; on reading, absent keys
					// become 0.
					if(fi.pages>0)
						printFilelist.SetInt(section,"Pages",fi.pages,0);

					if(fi.RootLength>0)
						printFilelist.SetInt(section,"Folder",fi.RootLength,0);
					// Size and modification time are saved only for archive entries; plain files
					// read back with size 0 and a MinValue time.
					if(!fi.Archive.IsNullOrEmpty()){
						printFilelist.SetString(section,"Archive",fi.Archive,0);
						printFilelist.SetLong(section,"Size",fi._fsize,0);
						printFilelist.SetLong(section,"lastModifiedTime",fi.Date.ToBinary(),0);
					}//if

					// MinValue marks "no delivery time", so the key is omitted and the reader
					// leaves the field unset.
					if(fi.mailingDeliverytime!=DateTime.MinValue){
						printFilelist.SetLong(section,"MailDeliveryTime",fi.mailingDeliverytime.ToBinary(),0);
					}//if

					//Настройки печати файла;
					if(fi.HasSeparateSettings){
						// All item settings are written together once the flag is set, so
						// DeserializeFilelist needs no per-key defaults for lists saved here.
						printFilelist.SetBool(section,"HasSeparateSettings",true,0);
						printFilelist.SetInt(section,"ItemCopies",fi.ItemCopies,0);
						printFilelist.SetInt(section,"ItemDuplexMode",(int)fi.ItemDuplexMode,0);
						printFilelist.SetInt(section,"ItemOrientation",(int)fi.ItemOrientation,0);
						printFilelist.SetString(section,"ItemPageRange",fi.ItemPageRange,0);
						printFilelist.SetInt(section,"ItemSourceTrayId",(int)fi.ItemSourceTrayId,0);
						printFilelist.SetInt(section,"ItemPaperSizeId",(int)fi.ItemPaperSizeId,0);
						printFilelist.SetInt(section,"ItemColorMode",(int)fi.ItemColorMode,0);
						printFilelist.SetString(section,"ItemCustomText",fi.ItemCustomText,0);
					}//if
				}//if
			}//for
			// A failed save is reported as rc_WriteError; the in-memory list is not changed either
			// way.
			if(!printFilelist.SaveToFile(pfname))
				return Utils.ERetcode.rc_WriteError;
			return Utils.ERetcode.rc_Ok;
		}//SerializeFilelist

		//=============================================================================
		[MethodImpl(MethodImplOptions.NoInlining)]private ERetcode ConvertIniToPrintList(string pfname)
		{
			//Загрузка файла списка;
			Utils.IniFile printFilelist=new Utils.IniFile();
			// Unlike DeserializeFilelist, there is no text fallback: a non-INI file gives
			// rc_BadFileList.
			if(!printFilelist.LoadFromFile(pfname)){
				return ERetcode.rc_BadFileList;
			}//if

			//Формирование списка печати;
			int fileCount=printFilelist.GetInt("PrnList","Files",0,0);
			if(fileCount==0){
				return ERetcode.rc_FileListIsEmpty;
			}//if

			Utils.IniFile iniPrintFilelist=new Utils.IniFile();
			// The input file is rewritten in place: a fresh INI is built and saved over pfname,
			// keeping the same FileN numbering.
			iniPrintFilelist.SetInt("PrnList","Files",fileCount,0);

			for(int i=0;i<fileCount;i++){
				string section=string.Format("File{0}",i+1);
				iniPrintFilelist.SetString(section,"Type","File",0);
				// Every entry becomes Type=File; the Fname key supplies the trimmed path.
				iniPrintFilelist.SetString(section,"Path",printFilelist.GetString(section,"Fname","",0).Trim(),0);
				bool hasSeparateSettings=false;

				//Получение параметров файла;
				string value=printFilelist.GetString(section,"Copies","",0).Trim();
				int intValue;
				// Copies is kept only when it parses as an integer; other text is dropped.
				if(!Utils.StringExtensions.IsNullOrEmpty(value) && int.TryParse(value,out intValue)){
					iniPrintFilelist.SetInt(section,"ItemCopies",intValue,0);
					hasSeparateSettings=true;
				}

				// Values are compared lowercased, so "Vertical" maps to DuplexMode.Vertical.
				// Unknown words leave AsInPrinter, and nothing is written for them.
				value=printFilelist.GetString(section,"Duplex","",0).Trim().ToLower();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					DuplexMode dm=DuplexMode.AsInPrinter;
					if(value=="simplex")
						dm=DuplexMode.Simplex;
					else if(value=="vertical")
						dm=DuplexMode.Vertical;
					else if(value=="horizontal")
						dm=DuplexMode.Horizontal;
					if(dm!=DuplexMode.AsInPrinter){
						iniPrintFilelist.SetInt(section,"ItemDuplexMode",(int)dm,0);
						hasSeparateSettings=true;
					}
				}

				value=printFilelist.GetString(section,"Orientation","",0).Trim().ToLower();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					// The same pattern applies here: only "landscape" or "portrait" produce an
					// entry, and anything else keeps the document's orientation.
					PageOrientation po=PageOrientation.AsInDocument;
					if(value=="landscape")
						po=PageOrientation.Landscape;
					else if(value=="portrait")
						po=PageOrientation.Portrait;
					if(po!=PageOrientation.AsInDocument){
						iniPrintFilelist.SetInt(section,"ItemOrientation",(int)po,0);
						hasSeparateSettings=true;
					}
				}

				value=printFilelist.GetString(section,"Range","",0).Trim();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					iniPrintFilelist.SetString(section,"ItemPageRange",value,0);
					hasSeparateSettings=true;
				}

				value=printFilelist.GetString(section,"Source","",0).Trim();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					// Source names are matched case-insensitively against the names the settings
					// list, and the first match's key is stored. A name with no match writes
					// nothing and does not set the flag.
					foreach(KeyValuePair<int,string> a in this.printProcessor.settings.NameOf_SourceTrayIdOrPaperSourceRawKind()){
						if(a.Value.Equals(value,StringComparison.InvariantCultureIgnoreCase)){
							iniPrintFilelist.SetInt(section,"ItemSourceTrayId",a.Key,0);
							hasSeparateSettings=true;
							break;
						}//if
					}//foreach
				}//if

				value=printFilelist.GetString(section,"Size","",0).Trim();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					// Paper size names are resolved the same way as source trays, through the
					// settings' own name table.
					foreach(KeyValuePair<int,string> a in this.printProcessor.settings.NameOf_PaperSizeIdOrPaperKind()){
						if(a.Value.Equals(value,StringComparison.InvariantCultureIgnoreCase)){
							iniPrintFilelist.SetInt(section,"ItemPaperSizeId",a.Key,0);
							hasSeparateSettings=true;
							break;
						}//if
					}//foreach
				}//if

				value=printFilelist.GetString(section,"Text","",0).Trim();
				if(!Utils.StringExtensions.IsNullOrEmpty(value)){
					iniPrintFilelist.SetString(section,"ItemCustomText",value,0);
					hasSeparateSettings=true;
				}//if

				// The flag is set only when at least one item value was written, so
				// DeserializeFilelist applies separate settings only to those entries.
				if(hasSeparateSettings){
					iniPrintFilelist.SetBool(section,"HasSeparateSettings",true,0);
				}
			}
			// A failed save is reported as rc_FileIOError, which makes AddListFiles return 0.
			if(!iniPrintFilelist.SaveToFile(pfname))
				return ERetcode.rc_FileIOError;
			return ERetcode.rc_Ok;
		}//ConvertIniToPrintList

		//=============================================================================
		[MethodImpl(MethodImplOptions.NoInlining)]private void CancelLoadFiles_Click(object sender,RoutedEventArgs e)
		{
			// Clicks outside the LoadingFiles state are ignored, so a second click after
			// cancelling does nothing.
			if(PcStatus==GlobalStatus.LoadingFiles){
				LoadFilesPanelVisible=Visibility.Collapsed;
				PcStatus=GlobalStatus.Cancelling;
				// Pending dispatcher work is processed at once, so the panel change and the new
				// status are handled before the click handler returns.
				Utils.DispatcherHelper.DoEvents();
			}//if
		}//CancelLoadFiles_Click
	}//class MainWindow
}//namespace
