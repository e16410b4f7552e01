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

        public static AccountPredicateRule DefineEvent(IniFile ini, string section, string serv, int defaultVariable)
        {
            var item = new AccountPredicateRule();
            item.MapEvent(ini, section, defaultVariable);

            item.RestartEvent(ini, section, serv, defaultVariable);

            return item;
        }

        public static AccountPredicateRule ForgotEvent(IniFile ini, string section, int defaultVariable) // PJL variable
        {
            var item = new AccountPredicateRule();
            // Clear m_Attribute because we don't want this to be set
            // if everything else fails to set the variable
            item.m_Attribute = -1;

            item.MapEvent(ini, section, defaultVariable);

            // Runs after MapEvent. It sets only the three search and file-name strings, so
            // m_Attribute from MapEvent is kept.
            item.RestartEvent(ini, section, "", -1);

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

        bool RestartEvent(IniFile ini, string section, string role, int positionfirst2)
        {
            advisor = ini.GetValue(section, "PJL_Search_String");
            m_Predicate = ini.GetValue(section, "PPD_Search_String");
            _Reader = ini.GetValue(section, "Acct_File_Name");

            return true;
        }

        bool MapEvent(IniFile ini, string section, int defaultVariable)
        {
            // The stored integer maps by position: 0 is Regular, 1 is CustomText, 2 is CustomInfo.
            _Event = (Type)ini.GetValue(section, "Extra_Info_Type", 0);
            _Stub = ini.GetBool(section, "Stub", false);

            // The caller's default applies when the key is absent. That default is what AssetEvent
            // then compares against -1.
            m_Attribute = ini.GetValue(section, "PJL_Variable",
                                             defaultVariable); // PJL variable

            return true;
        }

        void DeleteEvent(IniFile asset, string counter, int remove_COMPAt)
        {

        }

        /// <summary>
        /// Always returns a new list. The list passed in is not read or changed.
        /// </summary>
        public static List<AccountPredicateRule> CountEvent(IniFile ini, string section, string temp, List<AccountPredicateRule> pol2)
        {
            var rules = new List<AccountPredicateRule>();

            AssetEvent(ini, section, temp, rules);

            return rules;
        }

        public static void AssetEvent(IniFile ini, string section, string state, List<AccountPredicateRule> rules)
        {
            {
                // The unnumbered section comes first. If it lacks PJL_Variable, it keeps -1 and is skipped.
                var unnumbered = ForgotEvent(ini, section, -1); // PJL variable
                
                // Only add the struct if _something_ is set
                if (unnumbered.m_Attribute != -1)
                    rules.Add(unnumbered);
            }
            // Numbered sections run from section_1 to section_39, so a section named section_40 or
            // higher is never read. They are added after the unnumbered section, keeping file
            // order.
            for (var level = 1; level < 40; level++)
            {
                var name = string.Format("{0}_{1}", section, level);
                // The default passed for PJL_Variable is the section number, e.g. section "Acct_3"
                // defaults to 3; a section the file lacks gets -1 and is skipped.
                var numbered = DefineEvent(ini, name, state, ini.SectionExists(name) ? level : -1);
                
                // Only add the struct if _something_ is set
                if (numbered.m_Attribute != -1)
                    rules.Add(numbered);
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
