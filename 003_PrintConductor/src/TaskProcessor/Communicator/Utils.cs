/*
 * Defines the save settings for six output formats (JPEG, PDF, PNG, text, TIFF and XPS), each
 * derived from FormatSaveSettings. Each constructor fixes the class's FileType and sets its format
 * defaults, and some also set or null out inherited properties. Load and Save always call the base
 * class first, then read or write the format's own keys in an INI section. Save puts the settings'
 * Name and an underscore in front of each key it writes when prefixed is true, while Load reads
 * the plain key names.
 */
using System.Runtime.CompilerServices;

namespace TaskProcessor.Communicator
{
    #region Here are the ImageSaveSettings classes

      public class Jpeg_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// Backing field for the FileType override; the constructor sets it to Jpeg, and only this
        /// class or a derived one can change it through the protected setter.
        /// </summary>
        Utils.FileType fFileType;
        Utils.JpegMode fMode;
        int fQuality;
        /// <summary>
        /// Kept unsigned here but stored in the INI file as a signed int, so Load and Save cast it
        /// in both directions.
        /// </summary>
        uint fSampling;
        bool fOpthuff;
        bool fInterleaved;

        public override Utils.FileType FileType 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }//

        public Utils.JpegMode Mode 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fMode; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fMode = value; } 
        }//

        public int Quality 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fQuality; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fQuality = value; } 
        }//

        public uint Sampling 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fSampling; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fSampling = value; } 
        }//

        public bool Opthuff 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fOpthuff; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fOpthuff = value; } 
        }//

        public bool Interleaved 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fInterleaved; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fInterleaved = value; } 
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Jpeg_SaveSettings()
          : base()
        {
          // These defaults match the fallbacks in Load for Quality and Sampling, and fOpthuff is
          // left at false, which is also Load's fallback, so a section with no JPEG keys still
          // gives these values.
          fFileType    = Utils.FileType.Jpeg;
          fMode        = Utils.JpegMode.mrSOF0;
          fQuality     = 85;
          // 0x11111111 is 286331153, which is below int.MaxValue, so the default comes through the
          // int round trip in Load and Save unchanged.
          fSampling    = 0x11111111U;
          fInterleaved = true;
          this.PictureFormat = Utils.PictureFormat.pfJPEG;
          this.PixelType     = Utils.PixelType.PT_YCbCr_24;
          // These inherited settings are nulled for JPEG output, as the trailing comments mark
          // them ignored for this format.
          this.MinSize = null; // Ignored
          this.Ocr     = null; // Ignored
          this.MultipageType = null; // Ignored
          this.InsertTo      = null; // Ignored
          this.CombineFile   = null; // Ignored
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section) 
        {
            // The base class reads the shared keys first, so the JPEG keys below are applied on
            // top of whatever it has set.
            base.Load(ini, section);
          
            // The fallback is the raw number 192 cast to JpegMode, not the named member the
            // constructor uses.
            this.Mode       = (Utils.JpegMode)ini.GetInt(section, "Mode", 192);
            this.Quality    = ini.GetInt(section, "Quality", 85);
            // A stored value that reads back as a negative int turns into a large uint through
            // this cast; it is the reverse of the (int) cast in Save.
            this.Sampling   = (uint)ini.GetInt(section, "Sampling", 0x11111111);
            this.Opthuff    = ini.GetBool(section, "Opthuff", false);
            this.Interleaved= ini.GetBool(section, "Interleaved", true);
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);

            // With prefixed true and a Name of "A", the keys become "A_Mode", "A_Quality" and so
            // on; with prefixed false they are the bare names.
            string prefix = (prefixed) ? this.Name + "_" : "";
            ini.SetInt (section, prefix + "Mode", (int)this.Mode, 0); // JPEG compression mode
            ini.SetInt (section, prefix + "Quality", this.Quality, 0);
            // A Sampling above int.MaxValue is written as a negative number, and the (uint) cast
            // in Load restores the same bits.
            ini.SetInt (section, prefix + "Sampling", (int)this.Sampling, 0); // some integer number - DCT sampling (dont change it)
            ini.SetBool(section, prefix + "Opthuff", this.Opthuff, 0);
            ini.SetBool(section, prefix + "Interleaved", this.Interleaved, 0);
        }//
      }//

      /*************************************************************/

      public class Pdf_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// PDF settings: PDF/A and text-to-curves switches, plus the page width and height used
        /// when a page is created, where -1 is the default for both.
        /// </summary>
        Utils.FileType fFileType;
        bool fPdfA;
        bool fText2Curves;
        decimal fPageCreationWidth;
        decimal fPageCreationHeight;

        public override Utils.FileType FileType 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }//

        public bool PdfA
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fPdfA; }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fPdfA = value; }
        }//

        public bool Text2Curves
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fText2Curves; }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fText2Curves = value; }
        }//

        public decimal PageCreationWidth
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fPageCreationWidth; }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fPageCreationWidth = value; }
        }//

        public decimal PageCreationHeight
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fPageCreationHeight; }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fPageCreationHeight = value; }
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Pdf_SaveSettings()
          : base()
        {
          fFileType          = Utils.FileType.Pdf;
          // -1 is also the fallback in Load, so an unset page size keeps the same value whether it
          // comes from the constructor or from an INI section.
          fPageCreationWidth = -1;
          fPageCreationHeight= -1;
          // The relative path uses a Windows backslash and has no extension.
          this.CombineFile   = "splitted\\imcombined"; // default combined file name of splitted pages (without extension)
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section)
        {
          base.Load(ini, section);

          this.PdfA = ini.GetBool(section, "PDFA", false);
          this.Text2Curves = ini.GetBool(section, "Text2Curves", false);
          // The fallback -1 matches the constructor, so loading a section that has no size keys
          // leaves the default size in place.
          this.PageCreationWidth = ini.GetFloat(section, "PageCreationWidth", -1);
          this.PageCreationHeight = ini.GetFloat(section, "PageCreationHeight", -1);
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);

            string prefix = (prefixed) ? this.Name + "_" : "";
            // Unlike the JPEG and TIFF writers, these calls pass no trailing 0 argument.
            ini.SetBool(section, prefix + "PDFA", this.PdfA);
            ini.SetBool(section, prefix + "Text2Curves", this.Text2Curves);
            ini.SetFloat(section, prefix + "PageCreationWidth", this.PageCreationWidth);
            ini.SetFloat(section, prefix + "PageCreationHeight", this.PageCreationHeight);
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void extSave(Utils.IniFile ini, string section, bool prefixed)
        {
            // Writes only the two page-size keys, with the same prefix rule as Save, and skips the
            // base class keys and the PDF/A and Text2Curves flags.
            string prefix = (prefixed) ? this.Name + "_" : "";
            ini.SetFloat(section, prefix + "PageCreationWidth", this.PageCreationWidth);
            ini.SetFloat(section, prefix + "PageCreationHeight", this.PageCreationHeight);
        }
      }//

      /*************************************************************/

      public class Png_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// PNG settings add no keys of their own; apart from FileType, only the inherited
        /// PictureFormat is changed.
        /// </summary>
        Utils.FileType fFileType;

        public override Utils.FileType FileType 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Png_SaveSettings()
          : base()
        {
          // FileType selects the output kind, and PictureFormat is set separately on the base
          // class to pfPNG.
          fFileType = Utils.FileType.Png;
          this.PictureFormat = Utils.PictureFormat.pfPNG;
        }
		
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section) 
        {
            // Delegates entirely to the base class, since PNG has no extra keys to read or write.
            base.Load(ini, section);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);
        }
      }//		

      /*************************************************************/

      public class Text_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// Text output settings carry nothing beyond the FileType, and Load and Save only delegate
        /// to the base class.
        /// </summary>
        Utils.FileType fFileType;
        public override Utils.FileType FileType 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }
		
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Text_SaveSettings()
          : base()
        {
          // Unlike the image formats, no PictureFormat is set here, so the base class default
          // stays in place.
          fFileType = Utils.FileType.Text;
        }
		
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section) 
        {
            base.Load(ini, section);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);
        }
      }//

      /*************************************************************/

      public class Tiff_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// TIFF settings add a compression choice, which is stored as its integer value under the
        /// key "Compression".
        /// </summary>
        Utils.FileType fFileType;
        Utils.TiffCompression fCompression;

        public override Utils.FileType FileType 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }

        public Utils.TiffCompression Compression 
        { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fCompression; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { fCompression = value; } 
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Tiff_SaveSettings()
          : base()
        {
          fFileType    = Utils.FileType.Tiff;
          // cmprsAuto is also Load's fallback, so a section without the key keeps this default.
          fCompression = Utils.TiffCompression.cmprsAuto;
          this.PictureFormat = Utils.PictureFormat.pfTIFF;
          // Same default combined-file path as the PDF settings, relative and without an
          // extension.
          this.CombineFile   = "splitted\\imcombined"; // default combined file name of splitted pages (without extension)
        }//

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section) 
        {
            base.Load(ini, section);
            // Any stored integer is cast straight to TiffCompression, with no check that it names
            // a defined member.
            this.Compression = (Utils.TiffCompression)ini.GetInt(section, "Compression", (int)Utils.TiffCompression.cmprsAuto);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);

            string prefix = (prefixed) ? this.Name + "_" : "";
            // The enum is written as an int so that the matching cast in Load can read it back.
            ini.SetInt(section, prefix + "Compression", (int)this.Compression, 0);
        }
      }//

      /*************************************************************/

      public class Xps_SaveSettings: FormatSaveSettings
      {
        /// <summary>
        /// XPS settings add no keys; the constructor only sets FileType and nulls several inherited
        /// settings.
        /// </summary>
        Utils.FileType fFileType;

        public override Utils.FileType FileType
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return fFileType; } 
            [MethodImpl(MethodImplOptions.NoInlining)]
            protected set { fFileType = value; } 
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Xps_SaveSettings()
          : base()
        {
          fFileType = Utils.FileType.Xps;
          // Four inherited settings are nulled here, marked ignored for XPS; MinSize, which the
          // JPEG class also nulls, is left unchanged.
          this.Ocr = null; // Ignored
          this.MultipageType = null; // Ignored
          this.InsertTo = null; // Ignored
          this.CombineFile = null; // Ignored
        }

        /// <summary>
        /// Load and Save delegate to the base class, since XPS stores nothing extra.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Load(Utils.IniFile ini, string section) 
        {
            base.Load(ini, section);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Save(Utils.IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);
        }
      }//

    #endregion Here are the ImageSaveSettings classes
}
