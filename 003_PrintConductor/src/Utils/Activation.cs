/*
 * Decides from Windows registry values whether the product is licensed and whether it still needs
 * an activation key. GetSerial reads a serial from LocalMachine, normalizes it and groups it with
 * dashes. CheckSerial then decodes it into a 12-byte record whose CRC must match, checks the
 * per-instance blacklist, reads the flag word to see whether activation applies, and finally
 * compares the stored activation key, converted with an object built from the auth ID, against the
 * serial. The auth ID joins the system volume serial with CRCs of the machine and user names, so a
 * saved key only matches where it was made. SaveActivationKey writes the key where Check() later
 * reads it, under the hive chosen by forAllUsers.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace Utils
{
    public class Activation
    {
        /// <summary>
        /// Results of Check; Done counts ActivationDisabledForThisKey and ActivationAlreadyDone as
        /// licensed.
        /// </summary>
        public enum RC
        {
            BadOrMissingKey,
            ActivationDisabledForThisKey,
            ActivationAlreadyDone,
            NeedActivation,
        }

        public enum ServerRC
        {
            idErrSerialBlocked,
            idErrPaymentNotReceived,
            idErrActLimitExceeded,
            idErrUnexpInputDataFmt,
            idErrUnexpDBErr,
            idErrUnknownErr,
        }

        protected readonly string productName;
        protected readonly int versionMajor;
        protected readonly int versionMinor;
        /// <summary>
        /// When true, the activation key goes under LocalMachine and the auth ID uses a fixed user
        /// string instead of the user name; the serial is read from LocalMachine either way.
        /// </summary>
        protected  bool forAllUsers;

        /// <summary>
        /// Serials rejected by CheckSerial even when they decode. The list is kept only in memory
        /// for this instance and matched ignoring case but not dashes, so entries must use the same
        /// grouping that GetSerial produces.
        /// </summary>
        private List<string> blackListOfSerials;
        /// <summary>
        /// The hive's string form, such as HKEY_CURRENT_USER, prefixes the full key paths passed to
        /// Registry.GetValue and SetValue.
        /// </summary>
        protected RegistryKey BaseHKey
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get { return forAllUsers ? Registry.LocalMachine : Registry.CurrentUser; }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Activation(string productName, int versionMajor, int versionMinor, bool forAllUsers)
        {
            blackListOfSerials = new List<string>();
            this.productName = productName;
            this.versionMajor = versionMajor;
            this.versionMinor = versionMinor;
            this.forAllUsers = forAllUsers;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Done()
        {
            var a = Check(6);
            return (a == RC.ActivationDisabledForThisKey) || (a == RC.ActivationAlreadyDone);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC Check(int group_length = 6)
        {
            // Reads the key saved by SaveActivationKey; if it is empty, a good serial that needs
            // activation yields NeedActivation.
            string actKey = GetAReditKey(GetAKeyCategory());
            return Check(actKey, group_length);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC Check(string actKey, int group_length = 6)
        {
            string serial = GetSerial(group_length);
            // Dash grouping does not change decoding or key comparison, which drop dashes, but it
            // does change the blacklist match.
            if (serial=="")
                return RC.BadOrMissingKey;
            return CheckSerial(serial, GetAuthID(), actKey);
        }

        /// <summary>
        /// Four flag bytes overlaid on the 32-bit UserData through Value; on a little-endian
        /// machine Kind is the low byte and OptionsComplement the high byte.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        internal struct KeyFlags
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool IsValid()
            {
            	// CheckByte must hold the set-bit count of Options in its low nibble and the
            	// clear-bit count in its high nibble. For example, Options 0x05 has 2 bits set, so
            	// check = 2 | (6 << 4) = 0x62, and OptionsComplement must be 0xFA.
            	int check = CountBits(Options);
            	check |= (8 - check) << 4;
            	if (Kind == 255 || Kind == 0)
            	    if (Options == (byte)~OptionsComplement)
            	        return CheckByte == check;

            	return false;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            private int CountBits(byte a)
            {
                int n = 0;
            	for (int i = 0; i < 8; i++)
            		if ((a & (1 << i)) != 0) n++;
            	return n;
            }
            
            [MethodImpl(MethodImplOptions.NoInlining)] internal bool IsRegistered() { return Kind == 255; }
            /// <summary>
            /// Options bits 0–1 give the license type and bits 2–3 give Settings; Options 0x05
            /// yields 1 for both.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)] internal jBLgeMrfIeM1m6wAMM.LrJ5s8BEdLgHySKNrH GetLicenseType() { return (jBLgeMrfIeM1m6wAMM.LrJ5s8BEdLgHySKNrH)(Options & 3); }
            internal jBLgeMrfIeM1m6wAMM.LrJ5s8BEdLgHySKNrH Settings { [MethodImpl(MethodImplOptions.NoInlining)] get { return (jBLgeMrfIeM1m6wAMM.LrJ5s8BEdLgHySKNrH)((Options & 12) >> 2); } }

            [FieldOffset(0)] internal byte Kind;
            [FieldOffset(1)] internal byte Options;
            [FieldOffset(2)] internal byte CheckByte;
            [FieldOffset(3)] internal byte OptionsComplement;
            [FieldOffset(0)] internal uint Value;
        }

        /// <summary>
        /// Order matters here. A serial that fails to decode or is blacklisted returns
        /// BadOrMissingKey before its flags are read, and the activation key is compared only when
        /// the flags demand activation.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC CheckSerial(string serial, string authId, string actKey)
        {
            uint userData;
        
            if (!TryDecodeSerial(serial, out userData)) return RC.BadOrMissingKey;
            if (IsBlackListed(serial)) return RC.BadOrMissingKey;
            if (!IsActivationRequired(userData)) return RC.ActivationDisabledForThisKey;
            if (IsActivationKeyValid(actKey, serial, authId)) return RC.ActivationAlreadyDone;
            return RC.NeedActivation;
        }
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual bool SaveActivationKey(string key)
        {
            if (key.IsNullOrEmpty())
                return false;

            try
            {
                // Dashes are removed before storing, leaving the hex text that
                // DecryptActivationKey parses.
                key = key.Replace("-", "");
    			// Writes to a value named V plus the product under Software\Soft_Key_ plus the
    			// product in the chosen hive; any registry exception makes the method return
    			// false.
    			Registry.SetValue(BaseHKey + @"\Software\" + GetAKeyCategory(), GetAnAttribute(), key);
                return true;
            }
            catch
            {
            }

            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool IsActivationKeyValid(string actKey, string serial, string authId)
        {
            if (actKey == "" || serial == "")
                return false;

            // Both sides drop dashes, so a serial read as ABCDEF-GHJK is compared as ABCDEFGHJK,
            // and the auth ID builds the same object whatever its dash formatting.
            serial = serial.Replace("-", "");
            authId = authId.Replace("-", "");

            actKey = DecryptActivationKey(actKey, authId);

            return (actKey == serial);
        }
        
        /// <summary>
        /// Parses the key as hex pairs, two characters per byte, passes them to woNbnUghyu on an
        /// object built from the auth ID, and reads the same array as ASCII. An odd length, or a
        /// non-hex pair that makes Convert.ToByte throw, gives an empty string, which never equals
        /// a non-empty serial.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string DecryptActivationKey(string actKey, string authId)
        {
            try
            {
                actKey = actKey.Replace("-", "");
                if ((actKey.Length & 1) != 0) return "";
                byte[] bytes = new byte[actKey.Length / 2];
                for (int i = 0; i < bytes.Length; i++)
                    bytes[i] = Convert.ToByte(actKey.Substring(i * 2, 2), 16);
                IGUHS0yTK9cMVriNiK.QIbvV80ryOqCf47Mf4 k = new IGUHS0yTK9cMVriNiK.QIbvV80ryOqCf47Mf4(authId);
                k.woNbnUghyu(bytes);
                return Encoding.ASCII.GetString(bytes);
            }
            catch
            {
            }

            return "";
        }

        /// <summary>
        /// Maps 0–9 to 0–9 and letters from A upward to 10 upward; after DecodeSerial's mapping the
        /// letters run from A to W, giving digits 0–32.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)] private int CharToDigit(char c)
        {
        	if ((c >= '0') && (c <= '9')) return c-'0';
        	return 0xA + c-'A';
        }
        /// <summary>
        /// Reads two symbols as a base-33 number and keeps the low 8 bits. For example, 1A gives
        /// 1*33+10 = 43, while WW gives 32*33+32 = 1088, cast to 64.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)] private byte PairToByte(string a)
        {
            int value = 0;
            foreach (char c in a)
                value = value * 33 + CharToDigit(c);
            return (byte)value;
        }

        /// <summary>
        /// Any exception raised during decoding reports failure and leaves userData at 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool TryDecodeSerial(string serial, out uint userData)
        {
            userData = 0;

        	try
        	{
    	        return DecodeSerial(serial, ref userData);
            }
    	    catch { }
    	    return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool DecodeSerial(string serial, ref uint userData)
        {
            string normalized = "";

            serial = serial.ToUpper();
            foreach (char ch in serial)
            {
                char c1 = ch;
                switch (c1)
                {
                    case ' ':
                    case '*':
                    case '+':
                    case ',':
                    case '-':
                    case '.':
                    case '/':
                    case ':':
                    case ';':
                    case '\\':
                        continue;

                    case 'X': c1 = 'I'; break;
                    case 'Y': c1 = 'L'; break;
                    case 'Z': c1 = 'O'; break;

                    case 'I':
                    case 'L':
                        c1 = '1';
                        break;
                    case 'O':
                        c1 = '0';
                        break;
                    default:
                    	if ((c1 < '0') || (c1 > '9'))
	                        if ((c1 < 'A') || (c1 > 'Z'))
    	                        return false;
                        break;
                }
                normalized += c1.ToString();
            }

            // SerialData packs three uints into 12 bytes, so at least 24 symbols are needed, and
            // the count must be even because two symbols make one byte.
            int structSize = Marshal.SizeOf(typeof(SerialData));
            if (normalized.Length < structSize * 2 || ((normalized.Length & 1) != 0))
                return false;

            byte[] bytes = new byte[normalized.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = PairToByte(normalized.Substring(i*2, 2));
            // The object is built from the product name and major version, e.g. App with version 3
            // gives App.3d000, so a serial only decodes for that product and major version.
            IGUHS0yTK9cMVriNiK.QIbvV80ryOqCf47Mf4 k = new IGUHS0yTK9cMVriNiK.QIbvV80ryOqCf47Mf4(string.Format("{0}.{1}d000",productName, versionMajor));
            k.woNbnUghyu(bytes);

            // The first 12 bytes fill Reserved, Checksum and UserData; any bytes beyond them are
            // still covered by the CRC below.
            SerialData data = Func.BytesToStruct<SerialData>(bytes);

            uint storedChecksum = data.Checksum;
            data.Checksum = 0xFC0DEF04; // the magic constant used during calculating checksum
            // convert SerialData to bytes again, overwrite specified number of bytes as struct size and calc CRC again
            Array.Copy(Func.StructToBytes(data), bytes, structSize);
            if (storedChecksum != Func.CRCUpdate(0, bytes))
                return false;

            userData = data.UserData;
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool IsActivationRequired(uint userData)
        {
            // The two listed values skip flag validation, and any other value whose KeyFlags fail
            // IsValid is forced to need activation. The result tests only the low byte: 0x43445500
            // needs none, 0x434455FF needs it, and a valid flag word needs it when that byte is
            // 255.
            switch (userData)
            {
                case 0x43445500: break;
                case 0x434455FF: break;
                default:
                    KeyFlags flags = new KeyFlags();
                    flags.Value = userData;

                    if (!flags.IsValid())
                        userData = 0x434455FF;
                    break;
            }

            return (0xFF == (userData & 0xFF));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string GetAKeyCategory()
        {
            return @"Soft_Key_"+productName;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetSerial(int group_length = 6)
        {
            string serial="";
            try
            {
                // The value named Serial is read under LocalMachine; a 64-bit process also tries
                // the 32-bit registry view when the default view has nothing.
                serial = Registry.GetValue(Registry.LocalMachine + @"\Software\"+ GetAKeyCategory(), GetAnId(), "") as string;
                if (serial.IsNullOrEmpty() && IntPtr.Size == 8)
                    serial = Win32.RegGetValue(RegistryHive.LocalMachine, GetAKeyCategory(), GetAnId(), "", RegistryView.Registry32) as string;

            }
            catch
            {
            }

			if (serial.IsNullOrEmpty()) return "";

            serial = NormalizeSerial(serial);

            int length = serial.Length;
            // For example, ABCDEFGHJK with group_length 6 becomes ABCDEF-GHJK; a zero, negative or
            // too-large length returns the serial ungrouped.
            if (group_length <= 0 || group_length > length)
                return serial;

            string grouped = "";
            for (int i = 0; i < length; i++)
            {
                if (i != 0 && (i % group_length) == 0)
                    grouped += "-";
                grouped += serial[i];
            }
            return grouped;
        }

        /// <summary>
        /// Unlike DecodeSerial, it leaves X, Y, Z and other characters unchanged and never rejects
        /// input; it only shapes the serial for grouping and display.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string NormalizeSerial(string a)
        {
            a = a.ToUpperInvariant();
            string str = "";
            foreach (char c1 in a)
                switch (c1)
                {
                    case ' ':
                    case '*':
                    case '+':
                    case ',':
                    case '-':
                    case '.':
                    case '/':
                    case ':':
                    case ';':
                    case '\\':
                        break;

                    case 'I':
                    case 'L':
                        str += '1';
                        break;

                    case 'O':
                        str += '0';
                        break;

                    default:
                        str += c1;
                        break;
                }
            return str;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string GetAReditKey(string cat)
        {
            try
            {
                // Reads the hive, key and value name that SaveActivationKey writes; a missing
                // value gives the empty default and an exception gives an empty string.
                return Registry.GetValue(BaseHKey + @"\Software\"+ cat, GetAnAttribute(), "") as string;
            }
            catch
            {
            }

            return "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AppendSerialToBlackList(string serial)
        {
            blackListOfSerials.Add(serial);
        }
        [StructLayout(LayoutKind.Sequential,Pack = 1)]
        private struct SerialData
        {
            public uint Reserved;
            public uint Checksum;
            public uint UserData;
        }

        [MethodImpl(MethodImplOptions.NoInlining)] private bool IsBlackListed(string serial)
        {
            if (serial.IsNullOrEmpty() || blackListOfSerials.Count == 0)
                return false;

            if (blackListOfSerials.Any(x => x.Equals(serial, StringComparison.InvariantCultureIgnoreCase)))
                return true;

            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)] private string GetAnAttribute() { return "V" + productName; }

        [MethodImpl(MethodImplOptions.NoInlining)] private string GetAnId() { return "Serial"; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetUrl()
        {
        	// Builds a request carrying the dash-grouped serial, the auth ID and the OS name with
        	// a 32bit or 64bit suffix.
        	string os_str = OSVersionInfo.Name + (Environment.Is64BitOperatingSystem ? " 64bit" : " 32bit");
      
        	return @"http://www.vendor.example/soft.php?a="+GetSerial(6) +@"&auth_id=" + GetAuthID() + @"&os=" + os_str;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetAuthID()
        {
        	// Changing the machine name, the user name (unless forAllUsers) or the system volume
        	// changes this ID, so a previously saved key no longer matches.
        	return GetVolumeSerial() + "-" + GetMachineUserHash();
        }
	
        [MethodImpl(MethodImplOptions.NoInlining)] private string GetMachineUserHash()
        {
    		string mcnam = Environment.MachineName;
    		string uname = forAllUsers ? @"AllUsers" : Environment.UserName;

    		// {0:X} does not pad, so the two CRCs run together without a fixed width for either.
    		var machineCrc = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(mcnam));
        	var userCrc = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(uname));

    		return string.Format("{0:X}{1:X}", machineCrc, userCrc); // order of checksums must not be changed
        }

        [MethodImpl(MethodImplOptions.NoInlining)] private static string GetVolumeSerial()
        {
            uint serialNumber, maxComponentLength;
            NativeMethods.FileSystemFeature features;

    		// Queries the root of the system directory, e.g. C:\, and formats its 32-bit serial as
    		// unpadded hex; if the call fails, a fixed string is used, so every such machine
    		// shares this part of the ID.
    		if (NativeMethods.GetVolumeInformation(Path.GetPathRoot(Environment.SystemDirectory), null, 0, out serialNumber,
    				out maxComponentLength, out features, null, 0))
        		return string.Format("{0:X}", serialNumber);

    		return "1234-5678";
        }

        [MethodImpl(MethodImplOptions.NoInlining)] private static string GetVolumeHash()
        {
            // Dashes are removed so that the fixed fallback and a real serial are hashed in the
            // same form.
            string volume = GetVolumeSerial().Replace(@"-", "");
            var crc = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(volume));
            return string.Format("{0:X}",crc);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetUserAgent(string title, int verMajor, int verMinor, int build, string liсense, int custom_data, string regkey)
        {
        	string os_str = OSVersionInfo.Name + (Environment.Is64BitOperatingSystem ? " 64bit" : " 32bit");
        	
            // For example, version 3 and minor 5 with build 255 render as 3.05 FF, and a null
            // regkey becomes an empty last field.
            return String.Format("{0}/{1:D}.{2:D2} {3:X}/{4} ({5}; {6}; {7}; {8}; {9})", title, verMajor, verMinor, build, GetVolumeHash(), os_str,
				CultureInfo.CurrentCulture.Name, liсense, custom_data, regkey ?? "");
        }
    }
}
