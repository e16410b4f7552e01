/*
 * An internal class holding a private list of strings and one string field. ConcatFilter returns
 * null, DestroyFilter returns true, and the methods that take a string, a list or an IniFile have
 * empty bodies. The static constructor calls TestThreadConsumer.ConnectImporter once, before the
 * type is first used.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Consumers;

namespace Utils.Consumers
{
    internal class Predicate
    {
        #region Fields (2) 

        /// <summary>
        /// Private, and no method here reads or writes it, so it stays null.
        /// </summary>
        private List<string> m_Param;

        internal string _Repository;

        #endregion Fields 

        #region Methods (7) 

        // Internal Methods (6) 

        internal List<string> ConcatFilter()
        {
            return null;
        }

        internal bool DestroyFilter()
        {
            return true;
        }

        internal void ValidateFilter(string item)
        {
        }

        internal void ManageFilter(List<string> res)
        {
        }

        internal void VisitFilter(IniFile config)
        {
        }

        internal void RemoveFilter(IniFile item)
        {
        }

        // Private Methods (1) 

        private void CustomizeFilter(List<string> res)
        {
        }

        #endregion Methods 

        static Predicate()
        {
            TestThreadConsumer.ConnectImporter();
        }
    }
}
