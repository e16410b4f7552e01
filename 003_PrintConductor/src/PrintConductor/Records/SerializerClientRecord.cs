/*
 * A subclass of Configurations.MessageTestsConfig whose SelectTests override accepts every value.
 * It returns true even for null or empty strings.
 */
using System.Windows;
using Utils;
using Common.Attributes;
using Utils.Controls;
using PrintConductor.Licensing;
using PrintConductor.Serializables;
using PrintConductor.Stubs;

namespace PrintConductor.Records
{
    class SerializerClientRecord : Configurations.MessageTestsConfig
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override bool SelectTests(string value)
        {
            return true;
        }

        /// <summary>
        /// Calls ViewStrategy once, before the type is first used.
        /// </summary>
        static SerializerClientRecord()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
