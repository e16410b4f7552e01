using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Text;
using Protection;
using PS;

#if !ZENBEZO
namespace Utils
{
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct InstallInfoData
	{
		public const string	 csign = "zenbeZo-inst-info";

		public UInt64		 installTime;
		public UInt32		 sizeofThis;
		public AppType		 appType;
		public Byte			 thisFileVersion;
		public Byte          appVersionMajor;
		public Byte          appVersionMinor;
		public UInt64		 appEdition;
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
		public Byte[]		 sign;
		public UInt32		 appNameLen;
		public UInt32		 buildTimeLen;
		public UInt32		 regNameLen;
		public UInt32		 serialLen;
		public UInt32		 commentLen;
		public UInt32		 extraLen;

		public void Init ()
		{
			sizeofThis		 = (UInt32)Marshal.SizeOf(typeof(InstallInfoData));
			thisFileVersion	 = 1;
			sign             = new Byte[16];
			Array.Copy(Encoding.ASCII.GetBytes(csign), sign, 16);
		}

		public bool IsValid ()
		{
			var t = Encoding.ASCII.GetBytes(csign);
			return Func.ByteArrayCompare(t, sign);
		}
	}


	public class InstallInfo
	{
		IniFile		 ini_				 = new IniFile();
		string		 filename_;
		string		 filePath_;
		string		 appName_;
		string		 buildTime_;
		string		 regName_;
		string		 serial_;
		string		 comment_;
		string       extra_;
		int			 TrialDaysLeft_;
		int			 TrialDaysCount_;

		public InstallInfo (string appname, string regname, string filename)
		{
			appName_		 = appname;
			regName_		 = regname;
			filename_		 = filename;
			TrialDaysCount_	 = 14;
			filePath_		 = appname + ".reg";
		}

		bool nameMatch(string s, byte[] data, int o)
		{
			var b = Encoding.UTF8.GetBytes(s);
			return Func.ByteArrayCompare(b, 0, data, o, b.Length);
		}

		public ERetcode LoadFromFile(ref InstallInfoData iinfo, out string errorDetails)
		{
			errorDetails		 = "";

			try
			{
				return _LoadFromFile(ref iinfo, ref errorDetails);
			}
			catch(Exception exc)
			{
				errorDetails	+= exc.ToString() + "\r\n";
			}

			return ERetcode.rc_UndefinedError;
		}

		public ERetcode _LoadFromFile(ref InstallInfoData iinfo, ref string errorDetails)
		{
			ini_.Clear();
			var pt = FilePath;
			if (!ini_.LoadFromFile(pt))
			{
				errorDetails	+= "Cannot open file\r\n" + pt + " for reading\r\n";
				if (!File.Exists(pt))
					return ERetcode.rc_FileNotExists;
				return ERetcode.rc_FileLoadingFailed;
			}
			var data		 = ini_.GetBlob("Install", "Data");
			if(data == null || data.Length == 0)
			{
				errorDetails	+= "Bad data read from registration file.\r\n";
				return ERetcode.rc_BadData;
			}

			var encoder			 = new DataEncoder(filePath_);
			encoder.Decode(data);

			iinfo				 = Func.BytesToStruct<InstallInfoData>(data);
			if (!iinfo.IsValid())
			{
				errorDetails	+= "Incorrect registration file's data.\r\n";
				return ERetcode.rc_BadData;
			}

			int o = (int)iinfo.sizeofThis;
			if (!nameMatch(appName_, data, o))
			{
				errorDetails	+= "Bad name in registration file.\r\n";
				return ERetcode.rc_BadData;
			}

			o += (int)iinfo.appNameLen;
			if (iinfo.buildTimeLen > 0)
				buildTime_	 = Encoding.UTF8.GetString(data, o, (int)iinfo.buildTimeLen - 1);
			else
				buildTime_	 = "";

			o += (int)iinfo.buildTimeLen;
			if (iinfo.regNameLen > 0)
				regName_ = Encoding.UTF8.GetString(data, o, (int)iinfo.regNameLen - 1);
			else
				regName_ = "";

			o += (int)iinfo.regNameLen;
			if (iinfo.serialLen > 0)
				serial_	 = Encoding.UTF8.GetString(data, o, (int)iinfo.serialLen - 1);
			else
				serial_ = "";

			o += (int)iinfo.serialLen;
			if (iinfo.commentLen > 0)
				comment_ = Encoding.UTF8.GetString(data, o, (int)iinfo.commentLen - 1);
			else
				comment_ = "";

			o += (int)iinfo.commentLen;
			if (iinfo.extraLen > 0)
				extra_ = Encoding.UTF8.GetString(data, o, (int)iinfo.extraLen - 1);
			else
				extra_ = "";
			
			TrialExceeded(iinfo);

			return ERetcode.rc_Ok;
		}

		void writeStringData(MemoryStream ms, string s)
		{
			if (!s.IsNullOrEmpty())
			{
				var bytes = Encoding.UTF8.GetBytes(s);
				ms.Write(bytes, 0, bytes.Length);
				ms.WriteByte(0);
			}

		}

		/// <summary>
		/// Writes the install info into the registration file.
		/// </summary>
		public ERetcode SaveToFile()
		{
			try
			{
				return _SaveToFile();
			}
			catch(Exception)
			{
			}

			return ERetcode.rc_Error;
		}

		ERetcode _SaveToFile()
		{
			InstallInfoData iinfo	 = new InstallInfoData();
			iinfo.Init();
			iinfo.appNameLen		 = (UInt32)(Encoding.UTF8.GetByteCount(appName_) + 1);
			iinfo.regNameLen		 = (UInt32)(regName_.IsNullOrEmpty() ? 0 : Encoding.UTF8.GetByteCount(regName_) + 1);
			iinfo.serialLen			 = (UInt32)(serial_.IsNullOrEmpty() ? 0 : Encoding.UTF8.GetByteCount(serial_) + 1);
			iinfo.commentLen		 = (UInt32)(comment_.IsNullOrEmpty() ? 0 : Encoding.UTF8.GetByteCount(comment_) + 1);
			iinfo.extraLen			 = (UInt32)(extra_.IsNullOrEmpty() ? 0 : Encoding.UTF8.GetByteCount(extra_) + 1);
			iinfo.installTime		 = (UInt64)Func.ConvertToUnixTimestamp(DateTime.Now);
			var s					 = Func.GetBuildTimeAsString();
			iinfo.buildTimeLen		 = (UInt32)(Encoding.UTF8.GetByteCount(s) + 1);

			IniFile ini				 = new IniFile();

			OnSave_InstallInfoData(ref iinfo, ini);
			var fp					 = FilePath;
			if (iinfo.appType == AppType.atTrial && File.Exists(fp))
			{
				InstallInfo oiinfo	 = new InstallInfo(appName_, "", filename_);
				InstallInfoData ioinfo = new InstallInfoData();
				string s2;
				if (oiinfo.LoadFromFile(ref ioinfo, out s2) == ERetcode.rc_Ok && ioinfo.appType == AppType.atTrial)
				{
					iinfo.installTime     = ioinfo.installTime;
				}
			}

			using (MemoryStream ms		 = new MemoryStream())
			{
				ms.WriteInteropStruct(iinfo);
				writeStringData(ms, appName_);
				writeStringData(ms, s);
				writeStringData(ms, regName_);
				writeStringData(ms, serial_);
				writeStringData(ms, comment_);
				writeStringData(ms, extra_);

				var data		 = ms.ToArray();
				var encoder		 = new DataEncoder(filePath_);
				encoder.Encode(data);
				ini.SetBlob("Install", "Data", data);
			}

			if (!ini.SaveToFile(fp))
				return ERetcode.rc_WriteError;
			return ERetcode.rc_Ok;
		}

		public virtual void OnSave_InstallInfoData (ref InstallInfoData iinfo, IniFile ini)
		{
		}

		/// <summary>
		/// Check if trial period exceeded.
		/// </summary>
		/// <param name="iinfo"></param>
		/// <returns></returns>
		public bool TrialExceeded (InstallInfoData iinfo)
		{
			UInt64 dif				 = (UInt64)Func.ConvertToUnixTimestamp(DateTime.Now) - iinfo.installTime;
			TrialDaysLeft_			 = (int)(dif / 86400);
			return TrialDaysLeft_ >= TrialDaysCount_;
		}

		/// <summary>
		/// The registration file as last loaded by LoadFromFile (its [Settings] entries are read by
		/// subclasses, e.g. the CfgFlags that OnSave_InstallInfoData wrote).
		/// </summary>
		protected IniFile iniFile
		{
			get
			{
				return ini_;
			}
		}

		/// <summary>
		/// True when the program runs from a temp folder (the user's or the system's), e.g. started
		/// from inside an archive rather than from its install folder.
		/// </summary>
		public bool IsRunningFromTempDirs()
		{
			var windows				 = Environment.GetFolderPath(Environment.SpecialFolder.Windows);
			var tempDirs			 = new[] { Path.GetTempPath(), windows.IsNullOrEmpty() ? null : Path.Combine(windows, "Temp") };
			var exeFolder			 = folderWithSlash(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
			return tempDirs.Any(t => !t.IsNullOrEmpty() && exeFolder.StartsWith(folderWithSlash(t), StringComparison.OrdinalIgnoreCase));
		}

		static string folderWithSlash(string path)
		{
			return Path.GetFullPath(path).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
		}

		string FilePath
		{
			get
			{
				return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\" + filename_;
			}
		}

		internal string Serial
		{
			get
			{
				return serial_;
			}
			set
			{
				serial_ = value;
			}
		}
	}//InstallInfo
}
#endif
