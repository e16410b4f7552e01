/*
 * Subclasses ListAnnotationWriter only to override PrepareCallback so it accepts every item,
 * returning true for any string, null included.
 */
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Windows;
using PrintConductor.Printing;
using PrintConductor.Conversion;
using PrintConductor.Records;
using PrintConductor.Writers;

namespace PrintConductor.Dictionaries
{
    internal class StructContextDic : ListAnnotationWriter
    {
        public override bool PrepareCallback(string item)
        {
            return true;
        }
    }
}
