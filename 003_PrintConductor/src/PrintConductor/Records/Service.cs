/*
 * A cloneable record of settings: a kind taken from the nested Type enum, two flags, three strings
 * and two integers. Its static helpers take a Utils.IniFile along with names and counts. The
 * methods that return a Service or a list return null, Clone returns null, the bool methods return
 * true, and the void helpers do nothing, so the ini file is neither read nor written. The static
 * constructor calls TestThreadConsumer.ConnectImporter once, before the type is first used.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Windows;
using Utils.Consumers;

namespace PrintConductor.Records
{
    public class Service : ICloneable
    {
        #region Fields (8) 

        public Service.Type m_Observer;

        public bool m_Global;

        public string m_Config;

        public string val;

        public string _Annotation;

        public int prototype;

        public bool _Manager;

        public int _Mapper;

        #endregion Fields 

        #region Constructors (1) 

        
        static Service()
        {
            TestThreadConsumer.ConnectImporter();
        }

        #endregion Constructors 

        #region Methods (9) 

        // Public Methods (6) 

        public static Service ListFilter(Utils.IniFile ident, string caller, string tag, int v2_length)
        {
            return null;
        }

        public static Service AssetFilter(Utils.IniFile v, string counter, int flags_consumer)
        {
            return null;
        }

        /// <summary>
        /// Returns null instead of a copy, so casting the result back to Service also gives null.
        /// </summary>
        public object Clone()
        {
            return null;
        }

        /// <summary>
        /// Returns true for any argument, null included.
        /// </summary>
        public bool VerifyFilter(Service v)
        {
            return true;
        }

        public static List<Service> PatchFilter(Utils.IniFile setup, string counter, string template, List<Service> attr2)
        {
            return null;
        }

        public static void PostFilter(Utils.IniFile task, string counter, string control, List<Service> result2)
        {
        }

        // Private Methods (3) 

        private bool StopFilter(Utils.IniFile v, string vis, string rule, int insert_SETUP2At)
        {
            return true;
        }

        private bool StartFilter(Utils.IniFile v, string cust, int flags_state)
        {
            return true;
        }

        private void CalculateFilter(Utils.IniFile item, string map, int row_helper)
        {
        }

        #endregion Methods 

        #region Enumerations (1) 

        public enum Type
        {
            Regular,

            CustomText,

            CustomInfo,
        }

        #endregion Enumerations 
    }
}
