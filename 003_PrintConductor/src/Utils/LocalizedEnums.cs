/*
 * Turns the program's option enums into display strings, with one switch-based method per enum.
 * Each listed case hands a fixed key and a per-enum context string to Localization.T._ and returns
 * its result, while the NL methods return the same keys as plain literals with no such call. A
 * value that matches no case falls back to the enum's own ToString. NamesOf runs every declared
 * value of an enum through one of these methods, and the two position list builders sort that
 * output by numeric value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Utils
{
    /// <summary>
    /// Holds no fields, so each method depends only on its argument and on what Localization.T._
    /// returns.
    /// </summary>
    public static class LocalizedEnums
    {
        /// <summary>
        /// Each key equals the member's own name; for example, ScaleMode.Fit passes "Fit" with the
        /// context "A scale mode name".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_ScaleMode(ScaleMode v)
        {
            switch (v)
            {
                case ScaleMode. AsIs   : return Localization.T._("AsIs"                       , "A scale mode name");
                case ScaleMode. Booklet: return Localization.T._("Booklet"                    , "A scale mode name");
                case ScaleMode. Fill   : return Localization.T._("Fill"                       , "A scale mode name");
                case ScaleMode. Fit    : return Localization.T._("Fit"                        , "A scale mode name");
                case ScaleMode. Shrink : return Localization.T._("Shrink"                     , "A scale mode name");
                // Reached for a value no case lists, such as (ScaleMode)99. ToString then gives
                // the member name if the value is defined but unlisted, or the digits "99"
                // otherwise.
                default: return v.ToString();
            }
        }

        /// <summary>
        /// All four cases share one context string, so the key alone tells them apart within this
        /// enum. "AsInPrinter" here carries a different context from the identical key in the
        /// orientation, paper, tray, colour and resolution methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_DuplexMode(DuplexMode v)
        {
            switch (v)
            {
                case DuplexMode. AsInPrinter: return Localization.T._("AsInPrinter"           , "Duplex mode name");
                case DuplexMode.Simplex:      return Localization.T._("Simplex"                , "Duplex mode name");
                case DuplexMode.Vertical:     return Localization.T._("Vertical"               , "Duplex mode name");
                case DuplexMode.Horizontal:   return Localization.T._("Horizontal"             , "Duplex mode name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// The keys AsInDocument and AsInPrinter also appear in the tray methods, but there they go
        /// with the context "Source tray name".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_PageOrientation(PageOrientation v)
        {
            switch (v)
            {
                case PageOrientation. Portrait     : return Localization.T._("Portrait"          , "Page orientation name");
                case PageOrientation. Landscape    : return Localization.T._("Landscape"         , "Page orientation name");
                case PageOrientation. AsInDocument : return Localization.T._("AsInDocument"      , "Page orientation name");
                case PageOrientation. AsInPrinter  : return Localization.T._("AsInPrinter"       , "Page orientation name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// Differs from GetNameOf_PaperSizeId only in skipping Localization.T._. Both list just
        /// PageSizeBased and AsInPrinter, and every other paper size id comes back as its ToString
        /// text.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_NL_PaperSizeId(PaperSizeId v)
        {
            switch (v)
            {
                case PaperSizeId. PageSizeBased : return        "PageSizeBased"                ;
                case PaperSizeId. AsInPrinter   : return        "AsInPrinter"                  ;
                default: return v.ToString();
            }
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_PaperSizeId(PaperSizeId v)
        {
            switch (v)
            {
                case PaperSizeId. PageSizeBased : return Localization.T._("PageSizeBased"      , "Paper size name");
                case PaperSizeId. AsInPrinter   : return Localization.T._("AsInPrinter"        , "Paper size name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// Literal counterpart of GetNameOf_SourceTrayId with the same three listed members, so
        /// both switches must be kept in step when tray members change.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_NL_SourceTrayId(SourceTrayId v)
        {
            switch (v)
            {
                case SourceTrayId.  AsInPrinter      : return        "AsInPrinter"          ;
                case SourceTrayId.  PageSizeBased    : return        "PageSizeBased"        ;
                case SourceTrayId.  AsInDocument     : return        "AsInDocument"         ;
                default: return v.ToString();
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_SourceTrayId(SourceTrayId v)
        {
            switch (v)
            {
                case SourceTrayId.  AsInPrinter      : return Localization.T._("AsInPrinter"        , "Source tray name");
                case SourceTrayId.  PageSizeBased    : return Localization.T._("PageSizeBased"      , "Source tray name");
                case SourceTrayId.  AsInDocument     : return Localization.T._("AsInDocument"       , "Source tray name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// Position serves both axes. Here sub maps to "Top" and super to "Bottom", while the
        /// horizontal method maps them to "Left" and "Right", so the member name alone does not fix
        /// a direction.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_VerticalPosition(Position v)
        {
            switch (v)
            {
                case Position.  sub    : return Localization.T._("Top"                     , "Position name");
                case Position.  center : return Localization.T._("Center"                  , "Position name");
                case Position.  super  : return Localization.T._("Bottom"                  , "Position name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// Sorted by the numeric value in Item2 rather than kept in Enum.GetValues order, which
        /// ranks by unsigned magnitude. With members -1, 0 and 1, GetValues gives 0, 1, -1, while
        /// this list gives -1, 0, 1.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Tuple<String, int>> GetNamesOf_VerticalPosition() => NamesOf<Position>(GetNameOf_VerticalPosition).OrderBy(x => x.Item2).ToList();

        /// <summary>
        /// Mirror of GetNameOf_VerticalPosition for the other axis; only the sub and super keys
        /// differ.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_HorizontalPosition(Position v)
        {
            switch (v)
            {
                case Position.sub    : return Localization.T._("Left"                            , "Position name");
                case Position.center : return Localization.T._("Center"                          , "Position name");        //"Center" used intentionally again.
                case Position.super  : return Localization.T._("Right"                           , "Position name");
                default: return v.ToString();
            }
        }

        /// <summary>
        /// Built from the same Position values as the vertical list, so both lists have equal
        /// length and matching Item2 numbers, and only the names differ.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Tuple<String, int>> GetNamesOf_HorizontalPosition() => NamesOf<Position>(GetNameOf_HorizontalPosition).OrderBy(x => x.Item2).ToList();

        /// <summary>
        /// This method and those after it have no default branch. An unmatched value leaves the
        /// switch and reaches the return below it, which gives the same ToString fallback as the
        /// earlier methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_PrinterColorMode(PrinterColorMode v)
        {
            switch (v)
            {
                case PrinterColorMode.Color: return Localization.T._("Color"                  , "Printer color mode");
                case PrinterColorMode.Grayscale: return Localization.T._("Grayscale"          , "Printer color mode");
                case PrinterColorMode.AsInPrinter: return Localization.T._("AsInPrinter"      , "Printer color mode");
            }

            return v.ToString();
        }

        /// <summary>
        /// The levels Draft through High are passed as bare names; no resolution figure is attached
        /// here.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_PrinterResolution(PrinterResolution v)
        {
            switch (v)
            {
                case PrinterResolution.AsInPrinter : return Localization.T._("AsInPrinter"    , "Printer resolution"   );
                case PrinterResolution.Draft       : return Localization.T._("Draft"          , "Printer resolution"   );
                case PrinterResolution.Low         : return Localization.T._("Low"            , "Printer resolution"   );
                case PrinterResolution.Medium      : return Localization.T._("Medium"         , "Printer resolution"   );
                case PrinterResolution.High        : return Localization.T._("High"           , "Printer resolution"   );
            }

            return v.ToString();
        }

        /// <summary>
        /// Each of the three collation members is sent under the shared context "Collation mode".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_CollationMode(CollationMode v)
        {
            switch (v)
            {
                case CollationMode.ByPages: return Localization.T._("ByPages", "Collation mode"  );
                case CollationMode.ByDocuments: return Localization.T._("ByDocuments", "Collation mode"  );
                case CollationMode.BySetOfDocuments: return Localization.T._("BySetOfDocuments", "Collation mode"  );
            }

            return v.ToString();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_ReversePrintOrderMode(ReversePrintOrderMode v)
        {
            switch (v)
            {
                case ReversePrintOrderMode.Direct              : return Localization.T._("Direct"               , "Reverse print order mode"   );
                case ReversePrintOrderMode.Reverse             : return Localization.T._("Reverse"              , "Reverse print order mode"   );
                case ReversePrintOrderMode.ReverseDuplexSpecial: return Localization.T._("ReverseDuplexSpecial" , "Reverse print order mode"   );
            }

            return v.ToString();
        }

        /// <summary>
        /// The keys, such as "PrintOnlyAttachments", match the member names exactly and share the
        /// context "Print attachments mode".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_PrintAttachments(PrintAttachments v)
        {
            switch (v)
            {
                case PrintAttachments.Ignore                : return Localization.T._("Ignore"             , "Print attachments mode"   );
                case PrintAttachments.AfterMainDocument     : return Localization.T._("AfterMainDocument"  , "Print attachments mode"   );
                case PrintAttachments.BeforeMainDocument    : return Localization.T._("BeforeMainDocument" , "Print attachments mode"   );
                case PrintAttachments.PrintOnlyAttachments  : return Localization.T._("PrintOnlyAttachments", "Print attachments mode"   );
            }

            return v.ToString();
        }

        /// <summary>
        /// Nine sort modes: Unsorted, four ascending keys and their four Descending variants, each
        /// sent with the same context.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_SortAttachments(SortAttachments v)
        {
            switch (v)
            {
                case SortAttachments.Unsorted        : return Localization.T._("Unsorted"        , "Print attachments sorting mode"   );
                case SortAttachments.Name            : return Localization.T._("Name"            , "Print attachments sorting mode"   );
                case SortAttachments.Type            : return Localization.T._("Type"            , "Print attachments sorting mode"   );
                case SortAttachments.Size            : return Localization.T._("Size"            , "Print attachments sorting mode"   );
                case SortAttachments.Date            : return Localization.T._("Date"            , "Print attachments sorting mode"   );
                case SortAttachments.NameDescending  : return Localization.T._("NameDescending"  , "Print attachments sorting mode"   );
                case SortAttachments.TypeDescending  : return Localization.T._("TypeDescending"  , "Print attachments sorting mode"   );
                case SortAttachments.SizeDescending  : return Localization.T._("SizeDescending"  , "Print attachments sorting mode"   );
                case SortAttachments.DateDescending  : return Localization.T._("DateDescending"  , "Print attachments sorting mode"   );
            }

            return v.ToString();
        }

        /// <summary>
        /// TreatAttachments also has a member named Ignore. Its key "Ignore" goes with the context
        /// "Treat attachments mode", distinct from the "Print attachments mode" context used in
        /// GetNameOf_PrintAttachments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_TreatAttachments(TreatAttachments v)
        {
            switch (v)
            {
                case TreatAttachments.Combine                   : return Localization.T._("Combine"                   , "Treat attachments mode"   );
                case TreatAttachments.ConvertOnlyAttachments    : return Localization.T._("ConvertOnlyAttachments"    , "Treat attachments mode"   );
                case TreatAttachments.Ignore                    : return Localization.T._("Ignore"                    , "Treat attachments mode"   );
                case TreatAttachments.Separate                  : return Localization.T._("Separate"                  , "Treat attachments mode"   );
            }

            return v.ToString();
        }

        /// <summary>
        /// DOCMarkupMode has only this literal method here. Its four names are returned as fixed
        /// strings, and any other value goes through ToString.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_NL_DOCMarkupMode(DOCMarkupMode v)
        {
            switch (v)
            {
                case DOCMarkupMode.AsIs                 : return   "AsIs"           ;
                case DOCMarkupMode.BalloonRevisions     : return   "BalloonRevisions";
                case DOCMarkupMode.InLineRevisions      : return   "InLineRevisions" ;
                case DOCMarkupMode.MixedRevisions       : return   "MixedRevisions"  ;
            }

            return v.ToString();
        }

        /// <summary>
        /// Lists two cover modes; any further value falls back to ToString.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static String GetNameOf_CoverPageMode(CoverPageMode v)
        {
            switch (v)
            {
                case CoverPageMode.OneCoverForAllCopies : return Localization.T._("OneCoverForAllCopies", "Cover page mode"   );
                case CoverPageMode.CoverForEachCopy     : return Localization.T._("CoverForEachCopy"    , "Cover page mode"   );
            }

            return v.ToString();
        }


        /// <summary>
        /// The constraint struct, Enum limits T to enum types, and GetName decides the wording. The
        /// same enum can therefore yield differently named lists, as the two Position builders
        /// show.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Tuple<String, Int32>> NamesOf<T>(Func<T, String> GetName) where T : struct, Enum
        {
            // A new list is built on each call, so callers may sort or change it without affecting
            // later calls.
            var result = new List<Tuple<String, Int32>>();
            // Boxing t to Object and unboxing it as Int32 requires the enum's underlying type to
            // be int; an enum based on byte or long throws InvalidCastException at this cast. One
            // entry is added per value that Enum.GetValues returns, in the order it returns them.
            foreach (T t in Enum.GetValues(typeof(T))) result.Add(new Tuple<String, Int32>(GetName(t), (Int32)((Object)t)));
            // Returned unsorted; any ordering is left to the caller, as the position list builders
            // do with OrderBy.
            return result;
        }

    };
}
