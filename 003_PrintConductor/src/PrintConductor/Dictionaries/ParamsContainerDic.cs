/*
 * Keeps four preview-pane display switches in memory and moves them to and from an IniFile. Get
 * reads each switch from the Interface section and Set writes it back under the same key, so a Set
 * followed by a Get gives back the same values. InvokeSingleton copies all four switches from
 * another instance, which lets a caller hold a separate snapshot.
 */
using Utils;
using Utils.Objects;

namespace PrintConductor.Dictionaries
{
	public class ParamsContainerDic : TaskProcessor.Communicator.Tp_Base
	{
		public bool _CustomerModel;

		public bool _PublisherModel;

		public bool m_ParamsModel;

		public bool m_MockModel;

		/// <summary>
		/// Creates a new instance and fills it from the file by passing the arguments straight to
		/// Get.
		/// </summary>
		public static ParamsContainerDic CollectSingleton(IniFile i, string token, string comp = null)
		{
			ParamsContainerDic ParamsContainerDic = new ParamsContainerDic();
			ParamsContainerDic.Get(i, token, comp);
			return ParamsContainerDic;
		}

		/// <summary>
		/// Copies the four bools one by one, so the two instances stay independent after the copy.
		/// </summary>
		public void InvokeSingleton(ParamsContainerDic info)
		{
			_CustomerModel = info._CustomerModel;
			_PublisherModel = info._PublisherModel;
			m_ParamsModel = info.m_ParamsModel;
			m_MockModel = info.m_MockModel;
		}

		public override void Get(IniFile first, string caller, string proc = null)
		{
			// Key to field mapping: ShowPreviewPane is _CustomerModel, PP_ShowPageNumber is
			// _PublisherModel, PP_ShowPageSize is m_ParamsModel and PP_ShowAttachmentList is
			// m_MockModel. Set uses the same mapping, so any change here must be made there too.
			_CustomerModel = first.GetBool("Interface", "ShowPreviewPane", false, 0);
			_PublisherModel = first.GetBool("Interface", "PP_ShowPageNumber", false, 0);
			m_ParamsModel = first.GetBool("Interface", "PP_ShowPageSize", false, 0);
			m_MockModel = first.GetBool("Interface", "PP_ShowAttachmentList", false, 0);
		}

		public override void Set(IniFile value, string visitor, string role = null)
		{
			value.SetBool("Interface", "ShowPreviewPane", _CustomerModel, 0);
			value.SetBool("Interface", "PP_ShowPageNumber", _PublisherModel, 0);
			value.SetBool("Interface", "PP_ShowPageSize", m_ParamsModel, 0);
			value.SetBool("Interface", "PP_ShowAttachmentList", m_MockModel, 0);
		}
	}
}
