// Stand-in for CadLib (WW.Cad; the package feed does not serve it). Only what CaldaZa's CCadLibHelper
// calls. CadReader reads an ASCII DXF file's header extents ($EXTMIN/$EXTMAX, $TILEMODE) and its
// LAYOUT objects with their plot settings; binary DWG and binary DXF are refused. Drawing the
// entities is a renderer's work: PdfExporter writes one empty page of the requested paper size for
// each DrawPage call, so page counts and files are right but pages carry no drawing.
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Linq;
using WW.Cad.Base;
using WW.Cad.Drawing;
using WW.Cad.Model;
using WW.Cad.Model.Objects;
using WW.Math;

namespace WW.Cad.Base
{
    public enum PlotPaperUnits { Inches = 0, Millimeters = 1, Pixels = 2 }
    public enum PlotArea { LastScreenDisplay = 0, DrawingExtents = 1, DrawingLimits = 2, View = 3, Window = 4, LayoutInformation = 5 }
}

namespace WW.Cad.Model.Tables
{
    public class DxfView
    {
        public Matrix4D GetMappingTransform(WW.Math.Geometry.Rectangle2D target, bool flipY) => new Matrix4D(1, 1, target.MinX, target.MinY);
    }
}

namespace WW.Cad.Model.Objects
{
    public class DxfPlotSettings
    {
        public PlotPaperUnits PlotPaperUnits { get; set; }
        public int PlotLayoutFlags { get; set; }
        public PlotArea PlotArea { get; set; }
        public double CustomPrintScaleNumerator { get; set; } = 1;
        public double CustomPrintScaleDenominator { get; set; } = 1;
        internal double PaperWidth { get; set; }
        internal double PaperHeight { get; set; }
        internal double[] Margins { get; } = new double[4];
    }

    public delegate PlotArea GetEffectivePlotArea(DxfLayout layout);

    public class DxfLayout : DxfPlotSettings
    {
        public string Name { get; set; }
        public bool PaperSpace => !string.Equals(Name, "Model", StringComparison.OrdinalIgnoreCase);
        internal int TabOrder { get; set; }

        public static PlotArea DefaultGetEffectivePlotArea(DxfLayout layout) => layout.PlotArea;

        // The printable part of the paper (codes 44/45 less the margins 40-43), in plot paper units.
        public Bounds2D GetPlotAreaBounds(GetEffectivePlotArea getEffectivePlotArea)
        {
            var b = new Bounds2D();
            if (PaperWidth > 0 && PaperHeight > 0)
            {
                double k = PlotPaperUnits == PlotPaperUnits.Inches ? 1 / 25.4 : 1;
                b.Update(new Point2D(Margins[0] * k, Margins[1] * k));
                b.Update(new Point2D((PaperWidth - Margins[2]) * k, (PaperHeight - Margins[3]) * k));
            }
            return b;
        }
    }
}

namespace WW.Cad.Model
{
    public class DxfHeader
    {
        public bool ShowModelSpace { get; set; }
        internal Point3D? ExtMin { get; set; }
        internal Point3D? ExtMax { get; set; }
    }

    public class DxfModel : IDisposable
    {
        private static readonly List<string> s_ShxDirectories = new List<string>();

        public DxfHeader Header { get; } = new DxfHeader();
        public List<DxfLayout> OrderedLayouts { get; } = new List<DxfLayout>();
        public DxfLayout ModelLayout => OrderedLayouts.FirstOrDefault(l => !l.PaperSpace);
        public DxfLayout ActiveLayout { get; internal set; }

        public static void ClearShxFontFileLoaders() => s_ShxDirectories.Clear();
        public static void AddShxLookupDirectories(params string[] dirs) => s_ShxDirectories.AddRange(dirs);

        public void Dispose() { }
    }
}

namespace WW.Cad.IO
{
    public static class CadReader
    {
        public static DxfModel Read(string path)
        {
            using (var fs = File.OpenRead(path))
            {
                var head = new byte[22];
                fs.Read(head, 0, head.Length);
                string sig = System.Text.Encoding.ASCII.GetString(head);
                if (sig.StartsWith("AC10") || sig.StartsWith("AutoCAD Binary DXF"))
                    throw new NotSupportedException("Binary DWG/DXF files can't be read by this CadLib stand-in.");
            }
            var model = new DxfModel();
            var lines = File.ReadAllLines(path);
            string section = null, entity = null, variable = null, subclass = null;
            DxfLayout layout = null;
            double[] pt = new double[3];
            for (int i = 0; i + 1 < lines.Length; i += 2)
            {
                if (!int.TryParse(lines[i].Trim(), out int code))
                    throw new InvalidDataException("Not an ASCII DXF file: group code expected at line " + (i + 1));
                string val = lines[i + 1].Trim();
                double.TryParse(val, NumberStyles.Float, CultureInfo.InvariantCulture, out double d);
                if (code == 0)
                {
                    layout = null;
                    entity = val;
                    if (val == "ENDSEC") section = null;
                    if (val == "LAYOUT" && section == "OBJECTS")
                    {
                        layout = new DxfLayout();
                        model.OrderedLayouts.Add(layout);
                    }
                    continue;
                }
                if (entity == "SECTION" && code == 2) { section = val; continue; }
                if (section == "HEADER")
                {
                    if (code == 9) { variable = val; continue; }
                    if (variable == "$TILEMODE" && code == 70) model.Header.ShowModelSpace = val == "1";
                    if (variable == "$EXTMIN" || variable == "$EXTMAX")
                    {
                        if (code >= 10 && code <= 30 && code % 10 == 0) pt[code / 10 - 1] = d;
                        if (code == 30 || (code == 20 && (i + 2 >= lines.Length || lines[i + 2].Trim() != "30")))
                        {
                            var p = new Point3D(pt[0], pt[1], pt[2]);
                            if (variable == "$EXTMIN") model.Header.ExtMin = p; else model.Header.ExtMax = p;
                        }
                    }
                }
                if (layout != null)
                {
                    switch (code)
                    {
                        case 100: subclass = val; break;
                        case 1: if (subclass == "AcDbLayout") layout.Name = val; break;
                        case 40: case 41: case 42: case 43: layout.Margins[code - 40] = d; break;
                        case 44: layout.PaperWidth = d; break;
                        case 45: layout.PaperHeight = d; break;
                        case 70: if (subclass == "AcDbPlotSettings") layout.PlotLayoutFlags = (int)d; break;
                        case 71: layout.TabOrder = (int)d; break;
                        case 72: layout.PlotPaperUnits = (PlotPaperUnits)(int)d; break;
                        case 74: layout.PlotArea = (PlotArea)(int)d; break;
                        case 142: layout.CustomPrintScaleNumerator = d; break;
                        case 143: layout.CustomPrintScaleDenominator = d; break;
                    }
                }
            }
            model.OrderedLayouts.Sort((a, b) => a.TabOrder.CompareTo(b.TabOrder));
            if (model.OrderedLayouts.Count == 0)
                model.OrderedLayouts.Add(new DxfLayout { Name = "Model" });
            model.ActiveLayout = model.OrderedLayouts.FirstOrDefault(l => l.PaperSpace);
            return model;
        }
    }
}

namespace WW.Cad.Drawing
{
    public class BoundsCalculator
    {
        public Bounds3D Bounds { get; } = new Bounds3D();

        // The model's extents as the file's header records them.
        public void GetBounds(DxfModel model)
        {
            if (model.Header.ExtMin.HasValue && model.Header.ExtMax.HasValue && model.Header.ExtMax.Value.X >= model.Header.ExtMin.Value.X)
            {
                Bounds.Update(model.Header.ExtMin.Value);
                Bounds.Update(model.Header.ExtMax.Value);
            }
        }
    }

    public class GraphicsConfig : ICloneable
    {
        public static GraphicsConfig WhiteBackgroundCorrectForBackColor => new GraphicsConfig { BackColor = new WW.Drawing.ArgbColor(255, 255, 255) };
        public bool DisplayLineTypeElementShapes { get; set; }
        public bool TryDrawingTextAsText { get; set; }
        public WW.Drawing.ArgbColor? FixedForegroundColor { get; set; }
        public WW.Drawing.ArgbColor BackColor { get; set; }
        public short DefaultLineWeight { get; set; } = 25;
        public object Clone() => MemberwiseClone();
    }

    public class ProgressEventArgs : EventArgs
    {
        public bool Canceled { get; private set; }
        public void Cancel() { Canceled = true; }
    }

    public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);

    public class DxfUtil
    {
        // Maps the extents' corners onto the target corners with one uniform scale.
        public static Matrix4D GetScaleTransform(Point3D from1, Point3D from2, Point3D fromRef, Point3D to1, Point3D to2, Point3D toRef, out double scale)
        {
            double sx = (to2.X - to1.X) / System.Math.Max(1e-9, from2.X - from1.X);
            double sy = (to2.Y - to1.Y) / System.Math.Max(1e-9, from2.Y - from1.Y);
            scale = System.Math.Min(sx, sy);
            return new Matrix4D(scale, scale, toRef.X - fromRef.X * scale, toRef.Y - fromRef.Y * scale);
        }
    }
}

namespace WW.Cad.IO
{
    public class PdfExporter
    {
        private readonly Stream m_Stream;
        private readonly PdfSharp.Pdf.PdfDocument m_Pdf = new PdfSharp.Pdf.PdfDocument();

        public PdfExporter(Stream stream) { m_Stream = stream; }

        public bool EmbedFonts { get; set; }

        public void DrawPage(DxfModel model, GraphicsConfig config, Matrix4D to, PaperSize paperSize, ProgressEventHandler progress = null)
        {
            AddPage(paperSize);
        }

        public void DrawPage(DxfModel model, GraphicsConfig config, Matrix4D to, double scale, DxfLayout layout, object viewports, PaperSize paperSize, ProgressEventHandler progress = null)
        {
            AddPage(paperSize);
        }

        // PaperSize is in hundredths of an inch.
        private void AddPage(PaperSize paperSize)
        {
            var page = m_Pdf.AddPage();
            page.Width = PdfSharp.Drawing.XUnit.FromPoint(paperSize.Width * 0.72);
            page.Height = PdfSharp.Drawing.XUnit.FromPoint(paperSize.Height * 0.72);
        }

        // A document without pages writes nothing, as the helper then removes the file.
        public void EndDocument()
        {
            if (m_Pdf.PageCount > 0)
                m_Pdf.Save(m_Stream, false);
        }
    }
}
