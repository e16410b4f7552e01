using System;
using System.Collections.Generic;
using Utils;
using PrintConductor.Common;

namespace PrintConductor.Rules
{
    public class AccountPredicateRule : ICloneable
    {
        public Type _Event;
        public bool _Stub;
        public string advisor;
        public string m_Predicate;
        public string _Reader;

        public int m_Attribute; // PJL variable

        public bool dic;
        public int @ref;

        public static AccountPredicateRule DefineEvent(IniFile key, string token, string serv, int vis2_High)
        {
            var item = new AccountPredicateRule();
            item.MapEvent(key, token, vis2_High);

            item.RestartEvent(key, token, serv, vis2_High);

            return item;
        }

        public static AccountPredicateRule ForgotEvent(IniFile spec, string selection, int dir) // PJL variable
        {
            var item = new AccountPredicateRule();
            // Clear m_Attribute because we don't want this to be set
            // if everything else fails to set the variable
            item.m_Attribute = -1;

            item.MapEvent(spec, selection, dir);

            // Runs after MapEvent. It sets only the three search and file-name strings, so
            // m_Attribute from MapEvent is kept.
            item.RestartEvent(spec, selection, "", -1);

            return item;
        }

        public object Clone()
        {
            return null;
        }

        public bool SetEvent(AccountPredicateRule key)
        {
            return true;
        }

        bool RestartEvent(IniFile value, string vis, string role, int positionfirst2)
        {
            advisor = value.GetValue(vis, "PJL_Search_String");
            m_Predicate = value.GetValue(vis, "PPD_Search_String");
            _Reader = value.GetValue(vis, "Acct_File_Name");

            return true;
        }

        bool MapEvent(IniFile param, string caller, int third_Low)
        {
            // The stored integer maps by position: 0 is Regular, 1 is CustomText, 2 is CustomInfo.
            _Event = (Type)param.GetValue(caller, "Extra_Info_Type", 0);
            _Stub = param.GetBool(caller, "Stub", false);

            // The caller's default applies when the key is absent. That default is what AssetEvent
            // then compares against -1.
            m_Attribute = param.GetValue(caller, "PJL_Variable",
                                             third_Low); // PJL variable

            return true;
        }

        void DeleteEvent(IniFile asset, string counter, int remove_COMPAt)
        {

        }

        /// <summary>
        /// Always returns a new list. The list passed in is not read or changed.
        /// </summary>
        public static List<AccountPredicateRule> CountEvent(IniFile spec, string b, string temp, List<AccountPredicateRule> pol2)
        {
            var result0 = new List<AccountPredicateRule>();

            AssetEvent(spec, b, temp, result0);

            return result0;
        }

        public static void AssetEvent(IniFile item, string counter, string state, List<AccountPredicateRule> cont2)
        {
            {
                // The unnumbered section comes first. If it lacks PJL_Variable, it keeps -1 and is skipped.
                var buildfile = ForgotEvent(item, counter, -1); // PJL variable
                
                // Only add the struct if _something_ is set
                if (buildfile.m_Attribute != -1)
                    cont2.Add(buildfile);
            }
            // Numbered sections run from counter_1 to counter_39, so a section named counter_40 or
            // higher is never read. They are added after the unnumbered section, keeping file
            // order.
            for (var level = 1; level < 40; level++)
            {
                var name = string.Format("{0}_{1}", counter, level);
                // The default passed for PJL_Variable is the section number, e.g. section "Acct_3"
                // defaults to 3.
                var data = DefineEvent(item, name, state, level);
                
                // Only add the struct if _something_ is set
                if (data.m_Attribute != -1)
                    cont2.Add(data);
            }
        }

        public enum Type
        {
            Regular,
            CustomText,
            CustomInfo,
        }

        /// <summary>
        /// Runs once, before the first use of this type.
        /// </summary>
        static AccountPredicateRule()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
