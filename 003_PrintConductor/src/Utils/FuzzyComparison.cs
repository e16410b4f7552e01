/*
 * Compares decimals with a tolerance: a difference strictly below prec counts as equal. Within
 * that band, strict conditions are false and inclusive ones are true. Outside it, the ordinary
 * comparison decides. GetConditionText maps each condition to a table string.
 */
namespace Utils
{
    public class FuzzyComparison
    {
        public enum Condition
        {
            EQ,
            GT,
            GE,
            LT,
            LE
        }

        public static bool Equals(decimal lhs, decimal rhs, decimal prec = 0.009m)
        {
            return ConditionIsTrue(Condition.EQ, lhs, rhs, prec);
        }

        /// <summary>
        /// With the default prec of 0.009, lhs 1.005 and rhs 1.000 differ by 0.005, so EQ, GE and
        /// LE are true while GT and LT are false. A difference of exactly 0.009 is outside the
        /// band, so the ordinary comparison applies. An undefined enum value returns false.
        /// </summary>
        public static bool ConditionIsTrue(Condition condition, decimal lhs, decimal rhs, decimal prec = 0.009m)
        {
            switch (condition)
            {
                case Condition.EQ:
                    return System.Math.Abs(lhs - rhs) < prec;
                case Condition.GT:
                    if (System.Math.Abs(lhs - rhs) < prec)
                    {
                        return false;
                    }
                    return lhs > rhs;
                // Inside the band GE is true even when lhs is slightly smaller, for example 0.995
                // against 1.000.
                case Condition.GE:
                    if (System.Math.Abs(lhs - rhs) < prec)
                    {
                        return true;
                    }
                    return lhs >= rhs;
                case Condition.LT:
                    if (System.Math.Abs(lhs - rhs) < prec)
                    {
                        return false;
                    }
                    return lhs < rhs;
                // LE is the mirror case: 1.005 against 1.000 is still true because the difference
                // lies inside the band.
                case Condition.LE:
                    if (System.Math.Abs(lhs - rhs) < prec)
                    {
                        return true;
                    }
                    return lhs <= rhs;
                default:
                    return false;
            }
        }

        public static string GetConditionText(Condition cond)
        {
            switch (cond)
            {
                case Condition.EQ:
                    return StringTable.Get(58502);
                case Condition.GT:
                    return StringTable.Get(58508);
                case Condition.GE:
                    return StringTable.Get(58514);
                case Condition.LT:
                    return StringTable.Get(58522);
                case Condition.LE:
                    return StringTable.Get(58528);
                // Reached only for values cast into the enum outside its five members.
                default:
                    return StringTable.Get(12428);
            }
        }
    }
}
