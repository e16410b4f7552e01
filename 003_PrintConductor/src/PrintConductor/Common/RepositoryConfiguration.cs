/*
 * Provides hashing, symmetric-cipher selection and PE-file reading helpers over shared static
 * state. QueryOrder reads once whether the runtime enforces FIPS-only algorithms and caches the
 * answer, and both RevertOrder and ForgotWatcher branch on it. Under FIPS they use
 * AesCryptoServiceProvider and the managed MD5 in CheckOrder. Otherwise they use RijndaelManaged,
 * or AES loaded by name if that fails, and MD5CryptoServiceProvider. CheckOrder pads the input and
 * runs four groups of sixteen steps through ManageOrder, SetupOrder, AddOrder and RemoveOrder,
 * each rotating with SearchOrder and adding an entry of m_ContextConfiguration. SetWatcher feeds
 * stream chunks into an incremental hash, and MapWatcher turns a virtual address into a file
 * offset by scanning a section table.
 */
namespace PrintConductor.Common
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Collections;
    using System.Collections.Generic;
    using System.Security.Cryptography;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Security;

    internal partial class RepositoryConfiguration
    {
        /// <summary>
        /// Resolves a runtime type handle from the value ForgotSystem returns for the given token
        /// and keeps the assembly that defines that type.
        /// </summary>
        internal static System.Reflection.Assembly m_ClientConfiguration = System.Type.GetTypeFromHandle(PrintConductor.Adapter.CreatorReaderAdapter.ForgotSystem(33554684)).Assembly;
        private static byte[] messageConfiguration = new byte[] { };
        private static object m_RequestConfiguration = new object();
        private static bool m_AccountConfiguration;
        private static bool observerConfiguration;
        /// <summary>
        /// Sixty-four per-step additive constants for CheckOrder. Each step function reads entry
        /// tableIndex - 1, so the 1-based step numbers 0x01 to 0x40 that CheckOrder passes map to
        /// indices 0 to 63.
        /// </summary>
        private static uint[] m_ContextConfiguration = new uint[] {
            0xD76AA478, 0xE8C7B756, 0x242070DB, 0xC1BDCEEE, 0xF57C0FAF,
            0x4787C62A, 0xA8304613, 0xFD469501, 0x698098D8, 0x8B44F7AF,
            0xFFFF5BB1, 0x895CD7BE, 0x6B901122, 0xFD987193, 0xA679438E,
            0x49B40821, 0xF61E2562, 0xC040B340, 0x265E5A51, 0xE9B6C7AA,
            0xD62F105D, 0x02441453, 0xD8A1E681, 0xE7D3FBC8, 0x21E1CDE6,
            0xC33707D6, 0xF4D50D87, 0x455A14ED, 0xA9E3E905, 0xFCEFA3F8,
            0x676F02D9, 0x8D2A4C8A, 0xFFFA3942, 0x8771F681, 0x6D9D6122,
            0xFDE5380C, 0xA4BEEA44, 0x4BDECFA9, 0xF6BB4B60, 0xBEBFBC70,
            0x289B7EC6, 0xEAA127FA, 0xD4EF3085, 0x04881D05, 0xD9D4D039,
            0xE6DB99E5, 0x1FA27CF8, 0xC4AC5665, 0xF4292244, 0x432AFF97,
            0xAB9423A7, 0xFC93A039, 0x655B59C3, 0x8F0CCC92, 0xFFEFF47D,
            0x85845DD1, 0x6FA87E4F, 0xFE2CE6E0, 0xA3014314, 0x4E0811A1,
            0xF7537E82, 0xBD3AF235, 0x2AD7D2BB, 0xEB86D391
        };
        /// <summary>
        /// Cached FIPS-enforcement flag. It is meaningful only after DefineWatcher has run through
        /// QueryOrder, and stays false if reading the setting throws.
        /// </summary>
        private static bool _WriterConfiguration = false;

        internal static RSACryptoServiceProvider setterConfiguration = null;

        [MethodImpl(MethodImplOptions.NoInlining)]
        static RepositoryConfiguration()
        {
            try
            {
                // Makes RSACryptoServiceProvider instances use the machine key store instead of
                // the user profile store. Any exception is swallowed so that type initialization
                // never fails on this step.
                RSACryptoServiceProvider.UseMachineKeyStore = true;
            }
            catch { }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ReflectSystem()
        { }


        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static byte[] CheckOrder(byte[] input)
        {
            uint[] words = new uint[16];
            byte[] padded;
            uint wordCount, paddingBits;
            ulong lengthBits;
            uint paddedLength;
            // Counts the padding bits needed so that the message bit length becomes 448 mod 512.
            // In C# the % of a negative int is negative, hence the +512 below. For 3 bytes (24
            // bits) padding is 424 bits (53 bytes) and paddedLength is 3+53+8 = 64. For 60 bytes,
            // -32 becomes 480 bits and paddedLength is 128.
            int padding = 448 - (input.Length * 8) % 512;
            paddingBits = (uint)((padding + 512) % 512);
            // At least one padding byte must exist to hold the 0x80 marker. An input of 56 bytes
            // gets 512 bits here, so paddedLength is 56+64+8 = 128.
            if (paddingBits == 0) paddingBits = 512;
            paddedLength = (uint)(input.Length + paddingBits / 8 + 8);
            lengthBits = ((ulong)(input.Length)) * 8;
            padded = new byte[paddedLength];
            int index;
            for (index = 0; index < input.Length; index++) padded[index] = input[index];
            // The first padding byte gets the marker bit. All later padding bytes stay zero from
            // the array allocation.
            padded[input.Length] |= 0x80;
            int position;
            // Writes the 64-bit bit length little-endian into the last 8 bytes. position 8 puts
            // the lowest byte at paddedLength - 8, and position 1 puts the highest at the final
            // byte.
            for (position = 8; position > 0; position--)
            {
                padded[paddedLength - position] = (byte)((lengthBits >> ((8 - position) * 8)) & 0xFF);
            }
            // paddedLength is always a multiple of 64 bytes, so wordCount is a multiple of 16 and
            // wordCount / 16 counts whole 64-byte blocks.
            wordCount = (uint)((padded.Length * 8) / 32);
            // Standard initial chaining values. They carry over from block to block, so each
            // block's result depends on all earlier blocks.
            uint stateA = 0x67452301;
            uint stateB = 0xEFCDAB89;
            uint stateC = 0x98BADCFE;
            uint stateD = 0x10325476;

            uint block, blockOffset, byteIndex, savedA, savedB, savedC, savedD;
            for (block = 0; block < wordCount / 16; block++)
            {
                // Byte offset of this block: block times 64.
                blockOffset = block << 6;
                // byteIndex runs 0, 4, …, 60, filling all 16 words. Each word is assembled
                // little-endian, lowest address in the low byte.
                for (byteIndex = 0; byteIndex < 61; byteIndex += 4)
                {
                    words[byteIndex >> 2] = ((uint)padded[blockOffset + byteIndex + 3] << 24) |
                        ((uint)padded[blockOffset + byteIndex + 2] << 16) |
                        ((uint)padded[blockOffset + byteIndex + 1] << 8) |
                        ((uint)padded[blockOffset + byteIndex]);
                }
                // Saves the chaining values so they can be added back after the 64 steps; without
                // this feed-forward the block result would not chain correctly.
                savedA = stateA;
                savedB = stateB;
                savedC = stateC;
                savedD = stateD;
                // First group: word indices 0 to 15 in order, rotations 7, 12, 17, 22. The ref
                // target cycles A, D, C, B so each state word is updated every fourth step.
                ManageOrder(ref stateA, stateB, stateC, stateD, 00, 07, 0x01, words);
                ManageOrder(ref stateD, stateA, stateB, stateC, 01, 12, 0x02, words);
                ManageOrder(ref stateC, stateD, stateA, stateB, 02, 17, 0x03, words);
                ManageOrder(ref stateB, stateC, stateD, stateA, 03, 22, 0x04, words);
                ManageOrder(ref stateA, stateB, stateC, stateD, 04, 07, 0x05, words);
                ManageOrder(ref stateD, stateA, stateB, stateC, 05, 12, 0x06, words);
                ManageOrder(ref stateC, stateD, stateA, stateB, 06, 17, 0x07, words);
                ManageOrder(ref stateB, stateC, stateD, stateA, 07, 22, 0x08, words);
                ManageOrder(ref stateA, stateB, stateC, stateD, 08, 07, 0x09, words);
                ManageOrder(ref stateD, stateA, stateB, stateC, 09, 12, 0x0a, words);
                ManageOrder(ref stateC, stateD, stateA, stateB, 10, 17, 0x0b, words);
                ManageOrder(ref stateB, stateC, stateD, stateA, 11, 22, 0x0c, words);
                ManageOrder(ref stateA, stateB, stateC, stateD, 12, 07, 0x0d, words);
                ManageOrder(ref stateD, stateA, stateB, stateC, 13, 12, 0x0e, words);
                ManageOrder(ref stateC, stateD, stateA, stateB, 14, 17, 0x0f, words);
                ManageOrder(ref stateB, stateC, stateD, stateA, 15, 22, 0x10, words);
                // Second group picks words (1 + 5i) mod 16, giving 1, 6, 11, 0, … with rotations
                // 5, 9, 14, 20.
                SetupOrder(ref stateA, stateB, stateC, stateD, 1, 05, 0x11, words);
                SetupOrder(ref stateD, stateA, stateB, stateC, 6, 09, 0x12, words);
                SetupOrder(ref stateC, stateD, stateA, stateB, 11, 14, 0x13, words);
                SetupOrder(ref stateB, stateC, stateD, stateA, 00, 20, 0x14, words);
                SetupOrder(ref stateA, stateB, stateC, stateD, 5, 05, 0x15, words);
                SetupOrder(ref stateD, stateA, stateB, stateC, 10, 09, 0x16, words);
                SetupOrder(ref stateC, stateD, stateA, stateB, 15, 14, 0x17, words);
                SetupOrder(ref stateB, stateC, stateD, stateA, 04, 20, 0x18, words);
                SetupOrder(ref stateA, stateB, stateC, stateD, 9, 05, 0x19, words);
                SetupOrder(ref stateD, stateA, stateB, stateC, 14, 09, 0x1a, words);
                SetupOrder(ref stateC, stateD, stateA, stateB, 03, 14, 0x1b, words);
                SetupOrder(ref stateB, stateC, stateD, stateA, 8, 20, 0x1c, words);
                SetupOrder(ref stateA, stateB, stateC, stateD, 13, 05, 0x1d, words);
                SetupOrder(ref stateD, stateA, stateB, stateC, 2, 09, 0x1e, words);
                SetupOrder(ref stateC, stateD, stateA, stateB, 7, 14, 0x1f, words);
                SetupOrder(ref stateB, stateC, stateD, stateA, 12, 20, 0x20, words);
                // Third group picks words (5 + 3i) mod 16, giving 5, 8, 11, 14, … with rotations
                // 4, 11, 16, 23.
                AddOrder(ref stateA, stateB, stateC, stateD, 5, 04, 0x21, words);
                AddOrder(ref stateD, stateA, stateB, stateC, 8, 11, 0x22, words);
                AddOrder(ref stateC, stateD, stateA, stateB, 11, 16, 0x23, words);
                AddOrder(ref stateB, stateC, stateD, stateA, 14, 23, 0x24, words);
                AddOrder(ref stateA, stateB, stateC, stateD, 1, 04, 0x25, words);
                AddOrder(ref stateD, stateA, stateB, stateC, 4, 11, 0x26, words);
                AddOrder(ref stateC, stateD, stateA, stateB, 7, 16, 0x27, words);
                AddOrder(ref stateB, stateC, stateD, stateA, 10, 23, 0x28, words);
                AddOrder(ref stateA, stateB, stateC, stateD, 13, 04, 0x29, words);
                AddOrder(ref stateD, stateA, stateB, stateC, 0, 11, 0x2a, words);
                AddOrder(ref stateC, stateD, stateA, stateB, 3, 16, 0x2b, words);
                AddOrder(ref stateB, stateC, stateD, stateA, 6, 23, 0x2c, words);
                AddOrder(ref stateA, stateB, stateC, stateD, 9, 04, 0x2d, words);
                AddOrder(ref stateD, stateA, stateB, stateC, 12, 11, 0x2e, words);
                AddOrder(ref stateC, stateD, stateA, stateB, 15, 16, 0x2f, words);
                AddOrder(ref stateB, stateC, stateD, stateA, 2, 23, 0x30, words);
                // Fourth group picks words 7i mod 16, giving 0, 7, 14, 5, … with rotations 6, 10,
                // 15, 21.
                RemoveOrder(ref stateA, stateB, stateC, stateD, 0, 06, 0x31, words);
                RemoveOrder(ref stateD, stateA, stateB, stateC, 7, 10, 0x32, words);
                RemoveOrder(ref stateC, stateD, stateA, stateB, 14, 15, 0x33, words);
                RemoveOrder(ref stateB, stateC, stateD, stateA, 5, 21, 0x34, words);
                RemoveOrder(ref stateA, stateB, stateC, stateD, 12, 06, 0x35, words);
                RemoveOrder(ref stateD, stateA, stateB, stateC, 3, 10, 0x36, words);
                RemoveOrder(ref stateC, stateD, stateA, stateB, 10, 15, 0x37, words);
                RemoveOrder(ref stateB, stateC, stateD, stateA, 1, 21, 0x38, words);
                RemoveOrder(ref stateA, stateB, stateC, stateD, 8, 06, 0x39, words);
                RemoveOrder(ref stateD, stateA, stateB, stateC, 15, 10, 0x3a, words);
                RemoveOrder(ref stateC, stateD, stateA, stateB, 6, 15, 0x3b, words);
                RemoveOrder(ref stateB, stateC, stateD, stateA, 13, 21, 0x3c, words);
                RemoveOrder(ref stateA, stateB, stateC, stateD, 4, 06, 0x3d, words);
                RemoveOrder(ref stateD, stateA, stateB, stateC, 11, 10, 0x3e, words);
                RemoveOrder(ref stateC, stateD, stateA, stateB, 2, 15, 0x3f, words);
                RemoveOrder(ref stateB, stateC, stateD, stateA, 9, 21, 0x40, words);
                stateA += savedA;
                stateB += savedB;
                stateC += savedC;
                stateD += savedD;
            }
            // The 16-byte result is A, B, C, D in that order. BitConverter uses the platform byte
            // order, so this matches the usual MD5 byte layout on little-endian machines.
            byte[] digest = new byte[16];
            Array.Copy(BitConverter.GetBytes(stateA), 0, digest, 0, 4);
            Array.Copy(BitConverter.GetBytes(stateB), 0, digest, 4, 4);
            Array.Copy(BitConverter.GetBytes(stateC), 0, digest, 8, 4);
            Array.Copy(BitConverter.GetBytes(stateD), 0, digest, 12, 4);
            return digest;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ManageOrder(ref uint target, uint second, uint third,
            uint fourth, uint wordIndex, ushort shift, uint tableIndex, uint[] words)
        {
            // Uses the bitwise choice (b & c) | (~b & d): where second has a 1 bit the bit comes
            // from third, otherwise from fourth. & binds tighter than | so no extra parentheses
            // are needed. The result replaces target as second + rotl(target + f + word +
            // constant, shift).
            target = second + SearchOrder(target + (second & third |
                ~second & fourth) + words[wordIndex] +
                m_ContextConfiguration[tableIndex - 0x01], shift);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void SetupOrder(ref uint target, uint second, uint third, uint fourth,
            uint wordIndex, ushort shift, uint tableIndex, uint[] words)
        {
            // Same update shape as ManageOrder but with (b & d) | (c & ~d), which takes the bit
            // from second where fourth is 1 and from third elsewhere.
            target = second + SearchOrder(target + (second & fourth |
                third & ~fourth) + words[wordIndex] +
                m_ContextConfiguration[tableIndex - 0x01], shift);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void AddOrder(ref uint target, uint second, uint third, uint fourth,
            uint wordIndex, ushort shift, uint tableIndex, uint[] words)
        {
            // Same update shape using the three-way XOR (parity) of the other state words.
            target = second + SearchOrder(target + (second ^ third ^ fourth) +
                words[wordIndex] + m_ContextConfiguration[tableIndex - 0x01], shift);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void RemoveOrder(ref uint target, uint second, uint third, uint fourth,
            uint wordIndex, ushort shift, uint tableIndex, uint[] words)
        {
            // Same update shape using third ^ (second | ~fourth).
            target = second + SearchOrder(target + (third ^ (second | ~fourth)) +
                words[wordIndex] + m_ContextConfiguration[tableIndex - 0x01], shift);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static uint SearchOrder(uint value, ushort bits)
        {
            // Rotates value left by bits. Example: 0x80000001 with bits 4 gives (0x8) |
            // (0x00000010) = 0x18. Callers pass 4 to 23, so both shift counts stay within 1 to 31.
            return (value >> (32 - bits)) | (value << bits);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool QueryOrder()
        {
            // Runs DefineWatcher only on the first call; later calls return the cached flag.
            if (!m_AccountConfiguration)
            {
                DefineWatcher();
                m_AccountConfiguration = true;
            }
            return _WriterConfiguration;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static SymmetricAlgorithm RevertOrder()
        {
            SymmetricAlgorithm algorithm = null;
            // When FIPS-only mode is enforced, the non-validated RijndaelManaged cannot be
            // constructed, so the FIPS-validated AES provider is chosen directly.
            if (QueryOrder())
            {
                algorithm = new AesCryptoServiceProvider();
            } else
            {
                try
                {
                    algorithm = new RijndaelManaged();
                }
                catch
                {
                    // If RijndaelManaged construction fails, creates AesCryptoServiceProvider by
                    // assembly and type name instead and unwraps the returned handle.
                    algorithm = (SymmetricAlgorithm)System.Activator.CreateInstance(
                      "System.Core, Version=3.5.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089",
                      "System.Security.Cryptography.AesCryptoServiceProvider").Unwrap();
                }
            }
            return algorithm;
        }

        internal static System.Collections.Hashtable m_PublisherConfiguration = new System.Collections.Hashtable();

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void DefineWatcher()
        {
            try
            {
                // Reads the runtime FIPS policy. On an exception the flag keeps its prior value,
                // false on first use.
                _WriterConfiguration = CryptoConfig.AllowOnlyFipsAlgorithms;
            }
            catch { }
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static byte[] ForgotWatcher(byte[] data)
        {
            // Both branches return a 16-byte MD5 digest. The managed CheckOrder is used under FIPS
            // because MD5CryptoServiceProvider refuses to be created there.
            if (QueryOrder())
            {
                return CheckOrder(data);
            } else
            {
                return new MD5CryptoServiceProvider().ComputeHash(data);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetWatcher(HashAlgorithm hash, Stream stream, uint remaining, byte[] buffer)
        {
            // Reads the stream in chunks no larger than buffer and hashes each one. For remaining
            // 10000 and a 4096-byte buffer the chunks are 4096, 4096 and 1808. The caller must
            // still finish the hash, e.g. with TransformFinalBlock, before reading its value.
            while (remaining > 0)
            {
                int chunkSize = (int)(remaining > buffer.Length ? (uint)buffer.Length : remaining);
                stream.Read(buffer, 0, chunkSize);
                RestartWatcher(hash, buffer, 0, chunkSize);
                remaining -= ((uint)chunkSize);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void RestartWatcher(HashAlgorithm hash, byte[] buffer, int offset, int count)
        {
            // Passing the same buffer and offset as output makes TransformBlock copy the bytes
            // onto themselves, so buffer content is unchanged.
            hash.TransformBlock(buffer, offset, count, buffer, offset);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static uint MapWatcher(uint address, int sectionCount, long sectionTableOffset, BinaryReader reader)
        {
            // Each section header is 0x28 bytes. Offset 8 inside it holds VirtualSize, then
            // VirtualAddress, SizeOfRawData (read and skipped) and PointerToRawData, in that
            // order.
            for (int section = 0; section < sectionCount; section++)
            {
                reader.BaseStream.Position = (sectionTableOffset + (section * 0x28 + 8));
                uint virtualSize = reader.ReadUInt32();
                uint virtualAddress = reader.ReadUInt32();
                reader.ReadUInt32();
                uint rawDataPointer = reader.ReadUInt32();
                // Matches the first section whose virtual range [VirtualAddress, VirtualAddress +
                // VirtualSize) contains address. Example: VirtualAddress 0x2000, VirtualSize
                // 0x500, PointerToRawData 0x400 and address 0x2010 give 0x410.
                if (virtualAddress <= address && address < virtualAddress + virtualSize)
                {
                    return rawDataPointer + address - virtualAddress;
                }
            }
            // 0 means no section contains the address. The reader's stream position is left after
            // the last header read.
            return 0;
        }

        private static System.Collections.SortedList m_RulesConfiguration = new System.Collections.SortedList();
        private static byte[] instanceConfiguration = new byte[] { };

        private static RepositoryConfiguration.ListPredicateWatcher m_AttrConfiguration = null;

        /// <summary>
        /// kernel32 LoadLibrary, returning the module handle or zero on failure.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "LoadLibrary")]
        public static extern nint CollectWatcher(string res);

        /// <summary>
        /// kernel32 GetProcAddress; the procedure name is marshalled as ANSI, the form that export
        /// takes.
        /// </summary>
        [DllImport("kernel32", CharSet = CharSet.Ansi, EntryPoint = "GetProcAddress")]
        public static extern nint ReflectWatcher(nint spec, string vis);

        [DispatcherStatusStub(typeof(DispatcherStatusStub.ReaderAttribute<object>[]))]
        private static bool exporterConfiguration = false;
        private static nint m_MappingConfiguration = System.IntPtr.Zero;

        private static bool m_FieldConfiguration = false;

        private static RepositoryConfiguration.ReponseAttribute m_SchemaConfiguration = null;

        private static int m_IssuerConfiguration = 0x0;
        private static int identifierConfiguration = 0;
        private static int _MerchantConfiguration = 0;
        private static nint m_BroadcasterConfiguration = System.IntPtr.Zero;
        private static nint composerConfiguration = System.IntPtr.Zero;

        internal static RepositoryConfiguration.VisitorReaderAdapter m_PrototypeConfiguration = null;

        private static RepositoryConfiguration.ProductAttribute m_EventAttribute = null;


        private static long m_SingletonConfiguration = 0L;

        private static long proccesorConfiguration = 0L;

        private static System.Collections.Generic.Dictionary<int, int> _PropertyConfiguration = null;


        internal static RepositoryConfiguration.VisitorReaderAdapter configConfiguration = null;
        private static RepositoryConfiguration.AdvisorStubWriter _StubAttribute = null;

        private static RepositoryConfiguration.QueuePredicateWatcher m_StatusAttribute = null;
        private static RepositoryConfiguration.RecordAttribute procConfiguration = null;

        private static byte[] expressionConfiguration = new byte[] { };

        private static int _ThreadConfiguration = 0x1;
        private static bool _TokenizerConfiguration = false;

        private static bool _RegistryConfiguration = false;
        private static nint _AdvisorAttribute = System.IntPtr.Zero;

        private static object _AuthenticationConfiguration = new string[] { };

        private static int[] resolverConfiguration = new int[] { };
    }
}
