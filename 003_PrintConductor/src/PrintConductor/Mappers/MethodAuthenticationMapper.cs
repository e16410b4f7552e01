/*
 * Settings page whose Load and Save report success without reading or writing any data. Load()
 * closes the page through ExitTemplate and OnClose(true) when m_ConsumerClient is set. SearchVal
 * and AssetVal pass the mapper to two optional callbacks. SetupVal binds the current strategy,
 * shows a read-only label when preferences are read-locked, and returns an empty item list.
 */
using PrintConductor.Composer;
using PrintConductor.Mappers;
using PrintConductor.Properties;
using PrintConductor.Serialization;
using SharpCompress.Archives;
using Utils;
using Utils.Controls;
using RuleDescriptor = PrintConductor.Properties.DicMerchantProperty;


namespace PrintConductor.Mappers
{
	public class MethodAuthenticationMapper : AppSettings
	{
		PrintConductor.Properties.InterpreterMerchantProperty m_ConsumerClient;
		PrintConductor.Strategies.ParameterProducerStrategy _RoleClient;

		/// <summary>
		/// Optional callbacks that SearchVal and AssetVal run with this mapper as argument; when
		/// one is null the call does nothing.
		/// </summary>
		internal System.Action<MethodAuthenticationMapper> connectionClient;
		internal System.Action<MethodAuthenticationMapper> m_ContainerClient;

		static MethodAuthenticationMapper() {
			BroadcasterStruct.InterruptError();
		} // static ctor

		public MethodAuthenticationMapper(bool taskopen)
			: base() {
		} // ctor

		public bool Load(string from) {
			return true;
		} // Load

		public override bool Load() {
			// ExitTemplate runs before OnClose(true), and the method returns true whether or not
			// this branch runs.
			if (m_ConsumerClient != null) {
				realityReference.applicationModel.ExitTemplate();
				OnClose(true);
			} // if

			return true;
		} // Load

		internal void SearchVal(bool caninfo) {
			if (connectionClient != null) connectionClient(this);
		} // SearchVal

		public MethodAuthenticationMapper QueryVal(PrintConductor.Properties.InterpreterMerchantProperty reference = null) {
			return this;
		} // QueryVal

		internal void AssetVal() {
			if (m_ContainerClient != null) m_ContainerClient(this);
		} // AssetVal

		public override bool Save() {
			return true;
		} // Save

		internal void StartVal() {
		} // StartVal

		internal PropertyItemList SetupVal(in IniFile from) {
			var setup = new PropertyItemList();
			// The cast throws InvalidCastException unless myStrategy is a
			// ParameterProducerStrategy, and the lock check below is then never reached.
			_RoleClient = (PrintConductor.Strategies.ParameterProducerStrategy)realityReference.myStrategy;

			var block = PreferencesLock();
			if (block == (int)PropertyLockEntry.ReadLocked ||
				block == (int)PropertyLockEntry.ReadWriteLocked) {
				realityReference.myStrategy.name_before_mm = "Read Only. Will revert automatically";
			}

			return setup;
		}


		//==================================================================================
		//  InsertVal()
		//==================================================================================
		bool InsertVal() {
			return true;
		} // InsertVal
	} // class MethodAuthenticationMapper : AppSettings
} // PrintConductor.Mappers
