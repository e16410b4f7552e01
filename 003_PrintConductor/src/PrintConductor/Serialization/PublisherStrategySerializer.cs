/*
 * Installer item for the product. Before the base install logic runs, it reads a counter from an
 * ini file and, when the counter is positive, arranges for it to be written back. It also builds
 * the user-agent string used for update checks, and it wraps RemoveAdvisor with an error message
 * box.
 */
using System;
using PrintConductor.Items;
using PrintConductor.Schemes;
using Utils;
using Utils.Controls;
using Utils.Localization;
using System.Windows;

namespace PrintConductor.Serialization
{
    public class PublisherStrategySerializer : ConsumerItem
    {
        private IssuerStatusSchema m_RegStrategy = Application.Current as IssuerStatusSchema;

        public PublisherStrategySerializer() : base("Print Conductor", 11, 0, true, "pc-install.ini")
        {
        }

        public override RC OnInstallImpl(AppLogger info,
                                         bool iscol,
                                         bool rejectproc,
                                         string init2,
                                         UserResourceShareMode reg3,
                                         UserResourceShareMode x4,
                                         bool isparam5)
        {
            try
            {
                // Any exception in this pre-step is only logged; base.OnInstallImpl still runs and
                // its result is returned.
                SortTag(x4);
                ProducerStatusSchema cuefile1 = new ProducerStatusSchema(PushTag());
                if (cuefile1.PopInstance())
                {
                    ImporterWrapperItem helper = new ImporterWrapperItem();
                    // Example: GlobalCounterOk=3 leaves 3 in the helper, and m_ProductImporter
                    // becomes a delegate that writes 3 back under Interface. A missing key yields
                    // 0, and nothing is assigned.
                    helper._ParameterMethod = cuefile1.GetInt("Interface", "GlobalCounterOk", 0);
                    if (helper._ParameterMethod > 0)
                        m_ProductImporter = helper.CloneModel;
                }
            }
            catch (Exception ex)
            {
                info?.Error(ex.ToString());
            }
            return base.OnInstallImpl(info, iscol, rejectproc, init2, reg3, x4, isparam5);
        }

        #region CheckNewVersionThread
        internal override string GetUserAgent()
        {
            // The flavor argument is "c" for a portable install and "f" for any other app type.
            return ResolverImporter.SearchAdvisor("Print Conductor",
                                                  11,
                                                  0,
                                                  Func.GetBuildNumberAsShortTimestamp(),
                                                  _ErrorImporter.appType == AppType.Portable ? "c" : "f",
                                                  m_RegStrategy._InvocationStrategy._ValueImporter,
                                                  Serial,
                                                  m_RegStrategy.m_ConfigStrategy);
        }

        public RC EnableInstance()
        {
            string s;
            // On any result other than RC.OK, the message in s is shown as an error. The code is
            // returned in both cases.
            RC rc = RemoveAdvisor(out s);
            if (rc != RC.OK)
                RichMsgBox.Show(s, "Alert".@_(), RichMsgBox.ButtonKind.OK, MessageBoxImage.Error);
            return rc;
        }
        #endregion

        private sealed class ImporterWrapperItem
        {
            public int _ParameterMethod;
            internal void CloneModel(IniFile ini)
            {
                ini.SetInt("Interface", "GlobalCounterOk", _ParameterMethod);
            }
        }
    }
}
