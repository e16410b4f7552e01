/*
 * Holds per-format output settings and moves them to and from sections of an IniFile.
 * FormatSaveSettings keeps the shared fields, with defaults set in its constructor. Load and Save
 * treat a null nullable field as a key that does not apply and skip it. They treat
 * PictureFormat.pfUnknown as having no raster options, so the pixel, quantizing, resolution and
 * flag keys are skipped as a group. Subclasses fix FileType in their constructor, may null fields
 * or set a picture format to change which keys apply, and extend Load and Save by calling the base
 * first and then handling their own keys.
 */
using System;
using System.Text;
using SharpCompress;
using Utils;

namespace TaskProcessor.Communicator
{
    /// <summary>
    /// Base for the per-format settings; every subclass must supply FileType, which both Name and
    /// the key prefix built in Save depend on.
    /// </summary>
    public abstract class FormatSaveSettings
    {
        /// <summary>
        /// Built by formatting FileType into the pattern from StringDecryptor.Get(80596); Save uses
        /// it plus a separator as the key prefix when prefixed is true, so raster keys of different
        /// formats written to one section get distinct names.
        /// </summary>
        public string Name
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return String.Format(StringDecryptor.Get(80596), this.FileType);
            }
        }

        /// <summary>
        /// The setter is protected, so only subclasses can fix the type, and the shown subclasses
        /// do it in their constructors.
        /// </summary>
        public abstract FileType FileType
        {
            get;
            protected set;
        }

        /// <summary>
        /// Gate for the raster options: while it is pfUnknown, Load and Save skip PixelType through
        /// QuantUseAlphaChannel entirely. Its setter is protected, so only a subclass can switch
        /// the group on.
        /// </summary>
        private Utils.PictureFormat _pictureFormat;
        public PictureFormat PictureFormat
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _pictureFormat;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            protected set
            {
                _pictureFormat = value;
            }
        }

        private Utils.PixelType _pixelType;
        /// <summary>
        /// Stored in the ini as an unsigned number by casting the enum, so any uint read back
        /// becomes a PixelType value even if no named member matches it.
        /// </summary>
        public PixelType PixelType
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _pixelType;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _pixelType = value;
            }
        }

        private int _quantizeColors;
        /// <summary>
        /// Defaults to 256 both in the constructor and in Load; Gif_SaveSettings exposes it again
        /// as Colors under a second key.
        /// </summary>
        public int QuantizeColors
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _quantizeColors;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _quantizeColors = value;
            }
        }

        private int _quantizeQuality;
        public int QuantizeQuality
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _quantizeQuality;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _quantizeQuality = value;
            }
        }

        private int _alphaThreshold;
        public int AlphaThreshold
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _alphaThreshold;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _alphaThreshold = value;
            }
        }

        private int _horResolution;
        /// <summary>
        /// Both resolutions default to -1 in the constructor and in Load, and Save writes them last
        /// in the raster group.
        /// </summary>
        public int HorResolution
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _horResolution;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _horResolution = value;
            }
        }

        private int _verResolution;
        public int VerResolution
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _verResolution;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _verResolution = value;
            }
        }

        private bool _writeCreatorString;
        public bool WriteCreatorString
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _writeCreatorString;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _writeCreatorString = value;
            }
        }

        private bool _createThumbnail;
        public bool CreateThumbnail
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _createThumbnail;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _createThumbnail = value;
            }
        }

        private bool _quantUseAlphaChannel;
        public bool QuantUseAlphaChannel
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _quantUseAlphaChannel;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _quantUseAlphaChannel = value;
            }
        }

        /// <summary>
        /// MinSize, Ocr, MultipageType and InsertTo use null to mean the key does not apply: Load
        /// and Save only touch them while non-null, and because Load assigns a plain bool or int
        /// back, a field that starts non-null stays non-null.
        /// </summary>
        private bool? _minSize;
        public bool? MinSize
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _minSize;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _minSize = value;
            }
        }

        private bool? _ocr;
        public bool? Ocr
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _ocr;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _ocr = value;
            }
        }

        /// <summary>
        /// Read with GetInt and cast to the enum, so any stored integer is accepted; Load falls
        /// back to 2 when the key is absent, while the constructor starts it at AsIs.
        /// </summary>
        private MultipageType? _multipageType;
        public MultipageType? MultipageType
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _multipageType;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _multipageType = value;
            }
        }

        private int? _insertTo;
        public int? InsertTo
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _insertTo;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _insertTo = value;
            }
        }

        /// <summary>
        /// Starts as an empty string rather than null, so its key is loaded and saved unless a
        /// subclass sets it to null.
        /// </summary>
        private string _combineFile;
        public string CombineFile
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _combineFile;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _combineFile = value;
            }
        }

        /// <summary>
        /// Reads this section into the object using unprefixed keys only, whatever prefix Save
        /// used. A missing key falls back to the default given in that call. The nullable entries
        /// are each checked on their own; the raster group is read as a whole only when
        /// PictureFormat is not pfUnknown.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public virtual void Load(IniFile ini, string section)
        {
            // Example: for Gif_SaveSettings, MinSize and Ocr are null, so these two reads are
            // skipped and both stay null, while MultipageType and InsertTo are read.
            if (MinSize != null)
                MinSize = ini.GetBool(section, StringDecryptor.Get(91274), false);
            if (Ocr != null)
                Ocr = ini.GetBool(section, StringDecryptor.Get(89502), false);
            if (MultipageType != null)
                MultipageType = (MultipageType)ini.GetInt(section, 
                    StringDecryptor.Get(91292), 2);
            if (InsertTo != null)
                InsertTo = ini.GetInt(section, StringDecryptor.Get(89570), -1);

            if (CombineFile != null)
                CombineFile = ini.GetString(section, StringDecryptor.Get(89612), "");

            if (PictureFormat != PictureFormat.pfUnknown)
            {
                // PixelType is read as a uint and cast; the hex default applies only when the key
                // is absent.
                PixelType = (PixelType)ini.GetUInt(section, StringDecryptor.Get(89470), 0x3010308);
                QuantizeColors = ini.GetInt(section, StringDecryptor.Get(91322), 256);
                QuantizeQuality = ini.GetInt(section, StringDecryptor.Get(91354), 8);
                AlphaThreshold = ini.GetInt(section, StringDecryptor.Get(91388), 127);
                HorResolution = ini.GetInt(section, StringDecryptor.Get(91420), -1);
                VerResolution = ini.GetInt(section, StringDecryptor.Get(91450), -1);
                WriteCreatorString = ini.GetBool(section, StringDecryptor.Get(91480), true);
                CreateThumbnail = ini.GetBool(section, StringDecryptor.Get(91520), false);
                QuantUseAlphaChannel = ini.GetBool(section, StringDecryptor.Get(91554), false);
            }
        }

        /// <summary>
        /// Mirrors Load with the same keys and the same null and pfUnknown checks, so with prefixed
        /// false the written values are the ones Load reads back. Only the raster keys get the
        /// prefix; the nullable keys are always written unprefixed, so formats saved into one
        /// section share those keys.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public virtual void Save(IniFile ini, string section, bool prefixed)
        {
            if (MinSize != null)
                ini.SetBool(section, StringDecryptor.Get(91274), (bool)MinSize);
            if (Ocr != null)
                ini.SetBool(section, StringDecryptor.Get(89502), (bool)Ocr);
            if (MultipageType != null)
                ini.SetInt(section, StringDecryptor.Get(91292), (int)MultipageType);
            if (InsertTo != null)
                ini.SetInt(section, StringDecryptor.Get(89570), (int)InsertTo);

            if (CombineFile != null)
                ini.SetString(section, StringDecryptor.Get(89612), CombineFile);
            
            // Example: with prefixed true each raster key becomes Name, then the separator from
            // StringDecryptor.Get(33016), then the key; with false the prefix is empty and the
            // keys match those Load reads.
            string prefix = prefixed ? (Name + StringDecryptor.Get(33016)) : "";

            if (PictureFormat != PictureFormat.pfUnknown)
            {
                // PixelType goes out as a uint to match the GetUInt in Load; the extra 0 and the
                // StringDecryptor.Get(61788) string are passed through to IniFile.SetUInt as they
                // are.
                ini.SetUInt(section,
                    prefix + StringDecryptor.Get(89470),
                    (uint)PixelType, 0, StringDecryptor.Get(61788));

                ini.SetInt(section, prefix + StringDecryptor.Get(91322), QuantizeColors);
                ini.SetInt(section, prefix + StringDecryptor.Get(91354), QuantizeQuality);
                ini.SetInt(section, prefix + StringDecryptor.Get(91388), AlphaThreshold);
                ini.SetBool(section, prefix + StringDecryptor.Get(91480), WriteCreatorString);
                ini.SetBool(section, prefix + StringDecryptor.Get(91520), CreateThumbnail);
                ini.SetBool(section, prefix + StringDecryptor.Get(91554), QuantUseAlphaChannel);
                ini.SetInt(section, prefix + StringDecryptor.Get(91420), HorResolution);
                ini.SetInt(section, prefix + StringDecryptor.Get(91450), VerResolution);
            }
        }

        /// <summary>
        /// Runs StringDecryptor.Initialize and RuntimeInitializer.Initialize before anything else,
        /// then sets the defaults. PictureFormat starts as pfUnknown and all four nullable fields
        /// start non-null, so a subclass that changes nothing, like DocX_SaveSettings, persists
        /// only the nullable keys and CombineFile. CreateThumbnail and QuantUseAlphaChannel keep
        /// the bool default false.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected FormatSaveSettings()
        {
            StringDecryptor.Initialize();
            RuntimeInitializer.Initialize();
            _pictureFormat = PictureFormat.pfUnknown;
             _pixelType = PixelType.PT_RGB_24;
            _quantizeColors = 256;
            _quantizeQuality = 8;
            _alphaThreshold = 127;
            _horResolution = -1;
            _verResolution = -1;
            _writeCreatorString = true;
            _minSize = false;
            _ocr = false;
            _multipageType = Utils.MultipageType.AsIs;
            _insertTo = -1;
            _combineFile = "";
        }
    }


    /// <summary>
    /// Leaves PictureFormat at pfUnknown, so Load and Save handle only the nullable keys and
    /// CombineFile; its overrides add nothing beyond the base calls.
    /// </summary>
    public class DocX_SaveSettings : FormatSaveSettings
    {
        private FileType _fileType;
        public override FileType FileType
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _fileType;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            protected set
            {
                _fileType = value;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public DocX_SaveSettings()
        {
            StringDecryptor.Initialize();
            RuntimeInitializer.Initialize();
            // Set after the base constructor, which C# runs first, so from here on Name formats
            // the DocX type.
            _fileType = Utils.FileType.DocX;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void Load(IniFile ini, string section)
        {
            base.Load(ini, section);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void Save(IniFile ini, string section, bool prefixed)
        {
            base.Save(ini, section, prefixed);
        }
    }

    /// <summary>
    /// Turns on the raster group with pfGIF and indexed 8-bit pixels, removes MinSize and Ocr from
    /// the ini by nulling them, and adds four GIF keys on top of the base ones.
    /// </summary>
    public class Gif_SaveSettings : FormatSaveSettings
    {
        private FileType _fileType;
        public override FileType FileType
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _fileType;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            protected set
            {
                _fileType = value;
            }
        }

        /// <summary>
        /// Alias of QuantizeColors with no storage of its own, yet Load and Save use a separate key
        /// for it.
        /// </summary>
        public int Colors
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return QuantizeColors; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { QuantizeColors = value; }
        }

        private bool _interlace;
        public bool Interlace
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _interlace;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _interlace = value;
            }
        }

        private bool _createGlobalPalette;
        public bool CreateGlobalPalette
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _createGlobalPalette;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _createGlobalPalette = value;
            }
        }

        private bool _nearbyFramesInterpolation;
        public bool NearbyFramesInterpolation
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
            {
                return _nearbyFramesInterpolation;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                _nearbyFramesInterpolation = value;
            }
        }
        
        /// <summary>
        /// The base constructor has already set its defaults; these assignments then override them.
        /// Nulling MinSize and Ocr here is what makes the base Load and Save skip those two keys
        /// for GIF.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Gif_SaveSettings()
        {
            StringDecryptor.Initialize();
            RuntimeInitializer.Initialize();
            _fileType = Utils.FileType.Gif;
            _createGlobalPalette = true;

            PictureFormat = Utils.PictureFormat.pfGIF;
            PixelType = Utils.PixelType.PT_INDEXED_8;
            QuantUseAlphaChannel = true;
            MinSize = null;
            Ocr = null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void Load(IniFile ini, string section)
        {
            base.Load(ini, section);
            // Runs after base.Load, so it overwrites QuantizeColors. Example: a section holding 64
            // under the QuantizeColors key but no Colors key ends with Colors and QuantizeColors
            // both 256, since the default here wins.
            Colors = ini.GetInt(section, StringDecryptor.Get(91598), 256);
            Interlace = ini.GetBool(section, StringDecryptor.Get(91614), false);
            // The default true matches the constructor, so a section without this key keeps the
            // global palette on.
            CreateGlobalPalette = ini.GetBool(section, StringDecryptor.Get(91636), true);
            NearbyFramesInterpolation = ini.GetBool(section, StringDecryptor.Get(91678), false);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void Save(IniFile ini, string section, bool prefixed)
        {
            // The base call writes QuantizeColors under its own key, then the lines below write
            // the same number again under the Colors key.
            base.Save(ini, section, prefixed);

            // Rebuilt the same way as in the base Save, so the GIF keys carry the same prefix as
            // the raster keys.
            string prefix = prefixed ? (Name + StringDecryptor.Get(33016)) : "";
            ini.SetInt(section, prefix + StringDecryptor.Get(91598), Colors);
            ini.SetBool(section, prefix + StringDecryptor.Get(91614), Interlace);
            ini.SetBool(section, prefix + StringDecryptor.Get(91636), CreateGlobalPalette);
            ini.SetBool(section, prefix + StringDecryptor.Get(91678), NearbyFramesInterpolation);
        }
    }
}
