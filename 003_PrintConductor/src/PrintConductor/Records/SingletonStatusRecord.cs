/*
 * Static helpers that compare two numbers under a VSSEARCHSTARTTYPE operator and turn that
 * operator into text. Decimal comparisons treat values within a tolerance as a tie: a tie makes
 * GREATER and LESS false and makes the OR-EQUAL forms true, while integer comparisons are exact.
 * There are three text forms: a phrase with its symbol, a phrase alone (both passed through T._),
 * and a bare symbol. Each method returns false or "?" for any operator value outside the six
 * handled cases.
 */
using System;
using Utils.Localization;

namespace PrintConductor.Records
{
    public partial class SingletonStatusRecord
    {
        /// <summary>
        /// Shortcut for a tolerant EQUAL test; for example, 1.005 and 1.012 differ by 0.007, which
        /// is at most 0.009, so they count as equal.
        /// </summary>
        public static bool ListAdvisor(decimal first, decimal second,
                                  decimal prec = 0.009M)
        {
            return ManageAdvisor(VSSEARCHSTARTTYPE.EQUAL, first, second, prec);
        }


        /// <summary>
        /// Comparar 2 параметра, не считая меньшее +- prec != равным
        /// </summary>
        public static bool ManageAdvisor(VSSEARCHSTARTTYPE compareType, decimal cont, decimal consumer,
                                  decimal prec = 0.009M)
        {
            switch (compareType)
            {
                case VSSEARCHSTARTTYPE.EQUAL:
                    // A difference of exactly prec still counts as equal here, because the test is
                    // inclusive.
                    return Math.Abs(cont - consumer) <= prec;

                case VSSEARCHSTARTTYPE.GREATER:
                    // A near-tie such as 2.004 against 2.000 (difference 0.004) is treated as
                    // equal, so GREATER is false even though cont is larger; this check is strict,
                    // so a difference of exactly prec falls through to the plain comparison.
                    if (Math.Abs(cont - consumer) < prec)
                        return false;
                    return cont > consumer;

                case VSSEARCHSTARTTYPE.GREATEROREQUAL:
                    // A near-tie counts as equal, so 1.995 against 2.000 returns true although
                    // cont is smaller.
                    if (Math.Abs(cont - consumer) < prec)
                        return true;
                    return cont >= consumer;

                case VSSEARCHSTARTTYPE.LESS:
                    // As with GREATER, a difference below prec is a tie and gives false.
                    if (Math.Abs(cont - consumer) < prec)
                        return false;
                    return cont < consumer;

                case VSSEARCHSTARTTYPE.LESSOREQUAL:
                    // A tie within prec gives true even when cont is slightly larger.
                    if (Math.Abs(cont - consumer) < prec)
                        return true;
                    return cont <= consumer;

                case VSSEARCHSTARTTYPE.NOTEQUAL:
                    // This is the exact complement of the EQUAL case: it is true only when the
                    // difference exceeds prec.
                    return Math.Abs(cont - consumer) > prec;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Integer counterpart of ManageAdvisor, with no tolerance, so 5 and 6 are never equal.
        /// </summary>
        public static bool MoveAdvisor(VSSEARCHSTARTTYPE setup, int polZ, int control_counter)
        {
            switch (setup)
            {

                case VSSEARCHSTARTTYPE.EQUAL:
                    return polZ == control_counter;

                case VSSEARCHSTARTTYPE.GREATER:
                    return polZ > control_counter;

                case VSSEARCHSTARTTYPE.GREATEROREQUAL:
                    return polZ >= control_counter;

                case VSSEARCHSTARTTYPE.LESS:
                    return polZ < control_counter;

                case VSSEARCHSTARTTYPE.LESSOREQUAL:
                    return polZ <= control_counter;

                case VSSEARCHSTARTTYPE.NOTEQUAL:
                    return polZ != control_counter;

                default:
                    return false;
            }
        }

        /// <summary>
        /// Returns a phrase followed by its symbol in parentheses, passed through T._; the OR-EQUAL
        /// cases use the single Unicode signs ⩾ and ⩽.
        /// </summary>
        public static string MapAdvisor(VSSEARCHSTARTTYPE ident)
        {
            switch (ident)
            {

                case VSSEARCHSTARTTYPE.EQUAL:
                    return T._("equal to (=)");

                case VSSEARCHSTARTTYPE.GREATER:
                    return T._("greater than (>)");

                case VSSEARCHSTARTTYPE.GREATEROREQUAL:
                    return T._("greater than or equal to (⩾)");

                case VSSEARCHSTARTTYPE.LESS:
                    return T._("less than (<)");

                case VSSEARCHSTARTTYPE.LESSOREQUAL:
                    return T._("less than or equal to (⩽)");

                case VSSEARCHSTARTTYPE.NOTEQUAL:
                    return T._("not equal to (!=)");

                default:
                    return "?";
            }
        }


        /// <summary>
        /// Returns the same phrases as MapAdvisor without the symbol, also passed through T._.
        /// </summary>
        public static string CalculateAdvisor(VSSEARCHSTARTTYPE info)
        {
            switch (info)
            {

                case VSSEARCHSTARTTYPE.EQUAL:
                    return T._("equal to");

                case VSSEARCHSTARTTYPE.GREATER:
                    return T._("greater than");

                case VSSEARCHSTARTTYPE.GREATEROREQUAL:
                    return T._("greater than or equal to");

                case VSSEARCHSTARTTYPE.LESS:
                    return T._("less than");

                case VSSEARCHSTARTTYPE.LESSOREQUAL:
                    return T._("less than or equal to");

                case VSSEARCHSTARTTYPE.NOTEQUAL:
                    return T._("not equal to");

                default:
                    return "?";
            }
        }

        /// <summary>
        /// Returns ASCII symbols that are not passed through T._, using &gt;= and &lt;= where
        /// MapAdvisor shows the Unicode signs.
        /// </summary>
        public static string CallAdvisor(VSSEARCHSTARTTYPE last)
        {
            switch (last)
            {

                case VSSEARCHSTARTTYPE.EQUAL:
                    return "=";

                case VSSEARCHSTARTTYPE.GREATER:
                    return ">";

                case VSSEARCHSTARTTYPE.GREATEROREQUAL:
                    return ">=";

                case VSSEARCHSTARTTYPE.LESS:
                    return "<";

                case VSSEARCHSTARTTYPE.LESSOREQUAL:
                    return "<=";

                case VSSEARCHSTARTTYPE.NOTEQUAL:
                    return "!=";

                default:
                    return "?";
            }
        }
    }
}
