using Utils;
using TaskProcessor.Communicator;

namespace TaskLauncher
{
    /// <summary>
    /// The part of Tp_PrintTextWatermark that needs CaldaZa. CaldaZa builds on FCUtils, which holds
    /// the class, so this part is built with the task process, as an extension of the class.
    /// </summary>
    public static class Tp_PrintTextWatermarkExtensions
    {
        /// <summary>
        /// Copies the settings into the print engine's watermark object. The engine receives only
        /// the font family, size and color: weight, italic, underline and the enabled flag are not
        /// passed.
        /// </summary>
        public static void To_CPrintTextWatermark(this Tp_PrintTextWatermark self, CaldaZa.ITaskProc.CPrintTextWatermark to)
        {
            // Size is rounded half up to a whole number, e.g. 10.5 -> 11 and 10.4 -> 10.
            to.nFontSize = (int)(self.font.size + 0.5M);
            to.sFontName = self.font.family;
            to.sbFontBrush = new System.Drawing.SolidBrush(Func.ToSystemDrawingColor(self.font.color));

            // Position runs sub (-1), center, super (+1); the engine's alignments Left/Top, Center,
            // Right/Bottom.
            to.nHorPosition = (CaldaZa.ITaskProc.EHAlign)((int)self.horPos + 1);
            to.nVertPosition = (CaldaZa.ITaskProc.EVAlign)((int)self.verPos + 1);
            to.nRotAngle = self.rotationAngle;
            to.nHorOffset = self.horOffset;
            to.nVerOffset = self.verOffset;

            to.sTemplate = self.template;
            to.bIgnoreHardMarginsOnPage = self.ignoreHardMarginsOnPage;
        }
    }
}
