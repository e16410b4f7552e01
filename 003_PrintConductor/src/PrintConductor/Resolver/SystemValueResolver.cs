/*
 * Groups a resolver class with nested value types shaped for native layout: an explicit-layout
 * struct that overlays four bytes on one uint, packed sequential structs of uint fields, an
 * auto-layout struct tying a string and a uint to a resolver, and a small nested factory class.
 * The resolver's methods return fixed values (true, null, 0 or default(LayoutKind), which is
 * LayoutKind.Sequential) and write null or 0 to their out parameters. Protected fields and the
 * virtual TestInterpreter are what derived classes such as ContextRule inherit. The resolver,
 * CallbackImporterDef and CustomerCollectionFactory each call IssuerHelperRecord.RunProperty from
 * a static constructor.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using PrintConductor.Collections;
using PrintConductor.Controls;
using PrintConductor.Extensions;
using PrintConductor.Structs;
using PrintConductor.Visitors;
using Utils;
using Utils.Helpers.Config;
using System.Security.Cryptography;

namespace PrintConductor.Resolver {
	public partial class SystemValueResolver {

		/// <summary>
		/// Explicit layout puts the four byte fields at offsets 0 to 3 and _ProccesorSerializer at
		/// offset 0, so they share the same four bytes. On a little-endian machine, setting the
		/// uint to 0x04030201 makes _AccountSerializer 0x01, _FieldSerializer 0x02,
		/// _StatusSerializer 0x03 and _FactorySerializer 0x04, and writing any byte changes the
		/// uint.
		/// </summary>
		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Explicit)]
		public struct CallbackImporterDef {
			[FieldOffset(0)]
			internal byte _AccountSerializer;
			[FieldOffset(1)]
			internal byte _FieldSerializer;
			[FieldOffset(2)]
			internal byte _StatusSerializer;
			[FieldOffset(3)]
			internal byte _FactorySerializer;
			[FieldOffset(0)]
			public uint _ProccesorSerializer;

			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			public bool PatchAttribute() {
				return true;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			[System.Runtime.CompilerServices.SpecialName()]
			public bool RemoveAttribute() {
				return true;
			}
			/// <summary>
			/// Returns default(UserResourceShareMode), the zero value, which is the same value the
			/// Settings getter returns.
			/// </summary>
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			[System.Runtime.CompilerServices.SpecialName()]
			public UserResourceShareMode VisitAttribute() {
				return default(UserResourceShareMode);
			}

			public UserResourceShareMode Settings {
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
				get {
					return default(UserResourceShareMode);
				}
			}

			static CallbackImporterDef() {
				Utils.Records.IssuerHelperRecord.RunProperty();
			}
		}

		/// <summary>
		/// Returns a null RegistryKey, so a caller must check it before reading or disposing it.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[System.Runtime.CompilerServices.SpecialName()]
		protected RegistryKey PublishPolicy() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public SystemValueResolver(string first, int second_offset, int tempX, bool issetup2, bool iscust3) {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool ChangeGlobal() {
			return true;
		}	
		/// <summary>
		/// default(LayoutKind) is LayoutKind.Sequential (value 0), so this method, InitGlobal,
		/// WriteGlobal and FillGlobal all report Sequential; init_counter defaults to 6 and does
		/// not change the result.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public LayoutKind InterruptGlobal(int init_counter = 6) {
			return default(LayoutKind);
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public LayoutKind InitGlobal(string value) {
			return default(LayoutKind);
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public LayoutKind WriteGlobal(string task, int row_ivk = 6) {
			return default(LayoutKind);
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private LayoutKind FillGlobal(string info, string reg, string control) {
			return default(LayoutKind);
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string AddGlobal() {
			return null;
		}
		/// <summary>
		/// Virtual, so a subclass may override it; this base version returns true for any
		/// reference, including null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public virtual bool TestInterpreter(string reference) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool PostGlobal(string setup, string caller, string temp) {
			return true;
		}		
		/// <summary>
		/// Sets reg to 0 and returns true, so a caller sees success paired with a zero value.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool OrderGlobal(string last, out uint reg) {
			reg = 0;
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string PrepareGlobal() {
			return null;
		}
		/// <summary>
		/// Returns null rather than an empty array; RateGlobal, which takes a byte[], also returns
		/// null for any input, so passing this result on still yields null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private byte[] LogoutGlobal(string res) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string RateGlobal(byte[] def) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string EnableGlobal(string spec, int lengthreg) {
			return null;
		}
		/// <summary>
		/// Returns 0 for every char; CloneGlobal, RestartGlobal and ResolvePolicy also return 0.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private int ConcatGlobal(char v) {
			return 0;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private byte CloneGlobal(string last) {
			return 0;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private static string CallGlobal(string item) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private static int RestartGlobal(uint setup_max) {
			return 0;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool ViewGlobal(uint numident) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string CompareGlobal() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string RevertGlobal(int column_ident = 6) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string ManagePolicy(string first) {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void SetupPolicy(string setup) {
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool CalculatePolicy(string v) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string PopPolicy() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private string InstantiatePolicy() {
			return null;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private static string SearchPolicy() {
			return null;
		}
		/// <summary>
		/// Only cfg6 is optional (default null), so every call must supply the first seven
		/// arguments; the result is null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static string ListPolicy(string init, int min_result, int dir, int remove_TASK2At, string spec3, int counter4, string config5, string cfg6 = null) {
			return null;
		}
		/// <summary>
		/// cont is assigned before the true return because C# requires every out parameter to be
		/// set on each normal return path; CustomizePolicy does the same with cfg2.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool VerifyPolicy(string param, out string cont) {
			cont = null;
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public static bool CustomizePolicy(string instance, string connection, string role, out string cfg2) {
			cfg2 = null;
			return true;
		}
		/// <summary>
		/// Takes the struct by ref, so any write would reach the caller's variable without a copy;
		/// this body neither reads nor writes it and returns true.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private bool ComputePolicy(ref TaskSerializerBridge info) {
			return true;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static uint ResolvePolicy(uint previous_i) {
			return 0;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		internal static string SortPolicy() {
			return null;
		}

		static SystemValueResolver() {
			Utils.Records.IssuerHelperRecord.RunProperty();
		}

		/// <summary>
		/// Protected and not readonly, so derived classes such as ContextRule can replace the
		/// logger.
		/// </summary>
		protected XmlLogger _FieldRule;

		/// <summary>
		/// Protected readonly fields can be set only in SystemValueResolver's own constructors or
		/// initializers; derived classes can read them but not assign them.
		/// </summary>
		protected readonly string _StatusRule;

		protected readonly int m_FactoryRule;

		protected readonly int _ProccesorRule;

		protected readonly bool advisorRule;

		protected bool m_RecordRule;

		/// <summary>
		/// readonly applies only to the reference; items can still be added to or removed from the
		/// list through it.
		/// </summary>
		private readonly List<string> _DicRule;
		
		/// <summary>
		/// LayoutKind.Auto lets the runtime reorder these fields, and such a struct cannot be
		/// marshaled to native code. It also holds references (a string and a resolver), so it is
		/// never blittable.
		/// </summary>
		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Auto)]
		private struct TaskSerializerBridge {
			public string _AdvisorSerializer;
			public SystemValueResolver m_RecordSerializer;
			public uint _DicSerializer;
		}

		/// <summary>
		/// Sealed and private, so only SystemValueResolver can create it; FindAttribute returns
		/// true for any string.
		/// </summary>
		private sealed class CustomerCollectionFactory {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			public CustomerCollectionFactory() {
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			internal bool FindAttribute(string x) {
				return true;
			}

			static CustomerCollectionFactory() {
				Utils.Records.IssuerHelperRecord.RunProperty();
			}

			public string m_ContextSerializer;
		}

		/// <summary>
		/// Five 4-byte uint fields in declaration order; because every field is 4 bytes, Pack = 1
		/// adds no padding either way, which gives a native size of 20 bytes.
		/// </summary>
		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
		internal struct ParamProxyItem {
			internal uint tokenizerSerializer;
			internal uint _DecoratorSerializer;
			internal uint _RegSerializer;
			internal uint _ErrorSerializer;
			internal uint m_CodeSerializer;
		}

		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
		internal struct SerializerImporterDic {
			internal uint m_IssuerSerializer;
			internal uint m_ExporterSerializer;
			internal uint m_SingletonSerializer;
			internal uint mapperSerializer;
			internal uint messageSerializer;
			internal uint listenerSerializer;
		}

		/// <summary>
		/// Three uint fields make 12 bytes: _ParamsSerializer at offset 0, structSerializer at 4
		/// and utilsSerializer at 8.
		/// </summary>
		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
		internal struct ListSerializerBridge {
			internal uint _ParamsSerializer;
			internal uint structSerializer;
			internal uint utilsSerializer;
		}

		/// <summary>
		/// UInt32 is the same type as uint, so this matches ListSerializerBridge's 12-byte layout
		/// field for field.
		/// </summary>
		[StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
		private struct FactorySchemaVisitor {
			public UInt32 _EventSerializer;
			public UInt32 containerSerializer;
			public UInt32 processSerializer;
		}
	}
}
