/*
 * Implements arithmetic for RuleInterpreter values: each binary method takes a MapMethodClass
 * operand and normalizes it through PopRecord and ExcludeRecord. It then uses CreateModel or
 * LogoutModel to decide whether to read the operand as a CodeImporterDef or as another
 * RuleInterpreter, and returns a new RuleInterpreter built from the combined numbers. Which stored
 * fields are read depends on process width: with IntPtr.Size of 8 the code goes through MapRecord
 * or ResolveRecord and m_BaseInterpreter, otherwise through ManageRecord or GetRecord and
 * _IndexerInterpreter, casting the 32-bit result to long or ulong. Operations come in forms
 * reading publisherInterpreter/_AnnotationInterpreter and forms reading
 * policyInterpreter/paramsInterpreter, some wrapped in checked. The methods named with Exception
 * put the operand on the left and this value on the right. An operand of neither kind raises
 * BridgeInterpreter.
 */
using System;
using System.Linq.Expressions;

namespace PrintConductor.Serialization
{
    internal partial class ReponseInterpreter
    {
        private partial class RuleInterpreter : ParamInterpreter
        {
            /// <summary>
            /// Builds a RuleInterpreter from the policyInterpreter side of this value: on 64-bit it
            /// reads ResolveRecord().m_BaseInterpreter.policyInterpreter, on 32-bit
            /// GetRecord()._IndexerInterpreter.paramsInterpreter.
            /// </summary>
            public override RuleInterpreter LogoutRecord ()
            {
                // IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one; every method in this
                // class branches on it to pick which accessor and field pair holds the number.
                if (IntPtr.Size == 8) {
                    return new RuleInterpreter (ResolveRecord ().m_BaseInterpreter.policyInterpreter);
                }
                // The ulong cast makes the constructor receive an unsigned value on 32-bit,
                // whereas the 64-bit path passes policyInterpreter exactly as read.
                return new RuleInterpreter ((ulong)GetRecord ()._IndexerInterpreter.paramsInterpreter);
            }

            /// <summary>
            /// Returns the negation of the value held in m_StubInterpreter rather than of an
            /// argument, and skips the PopRecord/ExcludeRecord step the binary methods perform. On
            /// 64-bit the field is viewed as a SingletonWrapperItem, on 32-bit as a
            /// CodeImporterDef; routing the cast through object lets it compile and defers the type
            /// check to run time, where a mismatch throws InvalidCastException. Example: a stored 5
            /// comes back as -5.
            /// </summary>
            public override MapMethodClass InterruptRecord ()
            {
                if (IntPtr.Size == 8) {
                    return new RuleInterpreter (-((SingletonWrapperItem)(object)m_StubInterpreter).m_BaseInterpreter.publisherInterpreter);
                }
                // The minus is applied in the field's own type before the widening cast to long,
                // so the result is the narrow negation widened, not a negation done in long.
                return new RuleInterpreter ((long)(-((CodeImporterDef)(object)m_StubInterpreter)._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Returns this value plus the operand with no checked block, so an overflowing sum
            /// follows the build's overflow setting, wrapping when overflow checking is off,
            /// instead of throwing; ReadRecord is the throwing form. Example: this 10 and task 3
            /// give a RuleInterpreter holding 13.
            /// </summary>
            public override MapMethodClass Add (MapMethodClass task)
            {
                // When PopRecord reports true the operand is replaced by ExcludeRecord's result
                // before its kind is tested, so CreateModel and LogoutModel below see the replaced
                // object. Every binary method in this class starts with this same step.
                if (task.PopRecord ()) {
                    task = task.ExcludeRecord ();
                }
                
                // CreateModel is tested before LogoutModel, so an operand for which both hold
                // takes the CodeImporterDef path. The casts through object compile whatever the
                // static relation between the types; a wrong runtime type raises
                // InvalidCastException.
                if (task.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter + ((CodeImporterDef)(object)task).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    // On 32-bit the operand's _IndexerInterpreter is read directly rather than
                    // through ManageRecord as for this value; the sum is formed in the field's
                    // type and only then cast to long.
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter + ((CodeImporterDef)(object)task)._IndexerInterpreter._AnnotationInterpreter));
                }
                
                // The final return is reached only when LogoutModel is true and the process is
                // 32-bit: the 64-bit case returns inside this block, and an operand of neither
                // kind throws.
                if (task.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter + ((RuleInterpreter)(object)task).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    // This throw is the single rejection for an operand that, after normalization,
                    // satisfies neither CreateModel nor LogoutModel; the same throw closes every
                    // binary method here.
                    throw new BridgeInterpreter ();
                }
                
                return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter + ((RuleInterpreter)(object)task).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Same sums as Add, but inside checked, so an integer overflow throws
            /// OverflowException instead of producing a wrapped value. Example: adding 1 to the
            /// largest value of the field's type throws rather than returning its smallest value.
            /// </summary>
            public override MapMethodClass ReadRecord (MapMethodClass first)
            {
                if (first.PopRecord ()) {
                    first = first.ExcludeRecord ();
                }
                if (first.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter + ((CodeImporterDef)(object)first).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                    // The checked block covers only the addition; the conversion to long sits
                    // outside it and runs in the build's default context.
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter + ((CodeImporterDef)(object)first)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (first.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter + ((RuleInterpreter)(object)first).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter + ((RuleInterpreter)(object)first).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked addition over the second field pair, policyInterpreter on 64-bit and
            /// paramsInterpreter on 32-bit, instead of publisherInterpreter and
            /// _AnnotationInterpreter.
            /// </summary>
            public override MapMethodClass InvokeRecord (MapMethodClass first)
            {
                if (first.PopRecord ()) {
                    first = first.ExcludeRecord ();
                }
                if (first.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter + ((CodeImporterDef)(object)first)._IndexerInterpreter.paramsInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter + ((CodeImporterDef)(object)first)._IndexerInterpreter.paramsInterpreter));
                }
                if (first.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter + ((RuleInterpreter)(object)first).MapRecord ().m_BaseInterpreter.policyInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                // The 32-bit sum of the two paramsInterpreter fields is cast to ulong, so the
                // constructor receives an unsigned value on this path.
                return new RuleInterpreter ((ulong)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter + ((RuleInterpreter)(object)first).ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Subtracts the operand from this value with no checked block. Example: this 10 and v
            /// 3 give 7; PatchException on the same pair gives -7.
            /// </summary>
            public override MapMethodClass ViewRecord (MapMethodClass v)
            {
                if (v.PopRecord ()) {
                    v = v.ExcludeRecord ();
                }
                if (v.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter - ((CodeImporterDef)(object)v).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ((CodeImporterDef)(object)v)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (v.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter - ((RuleInterpreter)(object)v).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ((RuleInterpreter)(object)v).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Mirror of ViewRecord with the operand first: setup minus this value. Unlike
            /// ViewRecord it is not an override. Example: setup 10 and this 3 give 7, while
            /// ViewRecord with this 3 and v 10 gives -7.
            /// </summary>
            public MapMethodClass PatchException (MapMethodClass setup)
            {
                if (setup.PopRecord ()) {
                    setup = setup.ExcludeRecord ();
                }
                if (setup.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((CodeImporterDef)(object)setup).MapRecord ().m_BaseInterpreter.publisherInterpreter - MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(((CodeImporterDef)(object)setup)._IndexerInterpreter._AnnotationInterpreter - ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
                }
                if (setup.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((RuleInterpreter)(object)setup).MapRecord ().m_BaseInterpreter.publisherInterpreter - MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(((RuleInterpreter)(object)setup).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked form of ViewRecord: this minus the operand, throwing OverflowException when
            /// the difference leaves the field type's range, for example the smallest value minus
            /// 1.
            /// </summary>
            public override MapMethodClass SelectRecord (MapMethodClass first)
            {
                if (first.PopRecord ()) {
                    first = first.ExcludeRecord ();
                }
                if (first.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter - ((CodeImporterDef)(object)first).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ((CodeImporterDef)(object)first)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (first.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter - ((RuleInterpreter)(object)first).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ((RuleInterpreter)(object)first).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked form of PatchException: the operand minus this value, with the same overflow
            /// behavior as SelectRecord.
            /// </summary>
            public MapMethodClass SortException (MapMethodClass param)
            {
                if (param.PopRecord ()) {
                    param = param.ExcludeRecord ();
                }
                if (param.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (((CodeImporterDef)(object)param).MapRecord ().m_BaseInterpreter.publisherInterpreter - MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (((CodeImporterDef)(object)param)._IndexerInterpreter._AnnotationInterpreter - ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
                }
                if (param.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (((RuleInterpreter)(object)param).MapRecord ().m_BaseInterpreter.publisherInterpreter - MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)checked (((RuleInterpreter)(object)param).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter - ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked subtraction over policyInterpreter on 64-bit and paramsInterpreter on
            /// 32-bit, this minus the operand, with the 32-bit RuleInterpreter path cast to ulong.
            /// If the field type is unsigned, a result below zero, such as 3 minus 5, throws
            /// OverflowException inside checked rather than wrapping.
            /// </summary>
            public override MapMethodClass RemoveRecord (MapMethodClass reference)
            {
                if (reference.PopRecord ()) {
                    reference = reference.ExcludeRecord ();
                }
                if (reference.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter - ((CodeImporterDef)(object)reference)._IndexerInterpreter.paramsInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter - ((CodeImporterDef)(object)reference)._IndexerInterpreter.paramsInterpreter));
                }
                if (reference.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter - ((RuleInterpreter)(object)reference).MapRecord ().m_BaseInterpreter.policyInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter - ((RuleInterpreter)(object)reference).ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Mirror of RemoveRecord with the operand on the left: config minus this value, under
            /// the same checked rules and field choice.
            /// </summary>
            public MapMethodClass VisitException (MapMethodClass config)
            {
                if (config.PopRecord ()) {
                    config = config.ExcludeRecord ();
                }
                if (config.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (((CodeImporterDef)(object)config)._IndexerInterpreter.paramsInterpreter - MapRecord ().m_BaseInterpreter.policyInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (((CodeImporterDef)(object)config)._IndexerInterpreter.paramsInterpreter - ManageRecord ()._IndexerInterpreter.paramsInterpreter));
                }
                if (config.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (((RuleInterpreter)(object)config).MapRecord ().m_BaseInterpreter.policyInterpreter - MapRecord ().m_BaseInterpreter.policyInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)checked (((RuleInterpreter)(object)config).ManageRecord ()._IndexerInterpreter.paramsInterpreter - ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Multiplies this value by the operand without a checked block, so a product past the
            /// field type's range is not caught here. Example: 6 times 7 gives 42.
            /// </summary>
            public override MapMethodClass AddRecord (MapMethodClass value)
            {
                if (value.PopRecord ()) {
                    value = value.ExcludeRecord ();
                }
                if (value.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter * ((CodeImporterDef)(object)value).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter * ((CodeImporterDef)(object)value)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (value.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter * ((RuleInterpreter)(object)value).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter * ((RuleInterpreter)(object)value).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked form of AddRecord: the same product, but one that overflows the field type
            /// throws OverflowException.
            /// </summary>
            public override MapMethodClass DestroyRecord (MapMethodClass key)
            {
                if (key.PopRecord ()) {
                    key = key.ExcludeRecord ();
                }
                if (key.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter * ((CodeImporterDef)(object)key).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter * ((CodeImporterDef)(object)key)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (key.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.publisherInterpreter * ((RuleInterpreter)(object)key).MapRecord ().m_BaseInterpreter.publisherInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter._AnnotationInterpreter * ((RuleInterpreter)(object)key).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Checked multiplication over policyInterpreter on 64-bit and paramsInterpreter on
            /// 32-bit; the 32-bit RuleInterpreter path casts the product to ulong.
            /// </summary>
            public override MapMethodClass CountRecord (MapMethodClass res)
            {
                if (res.PopRecord ()) {
                    res = res.ExcludeRecord ();
                }
                if (res.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter * ((CodeImporterDef)(object)res)._IndexerInterpreter.paramsInterpreter));
                    }
                    return new RuleInterpreter ((long)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter * ((CodeImporterDef)(object)res)._IndexerInterpreter.paramsInterpreter));
                }
                if (res.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (checked (MapRecord ().m_BaseInterpreter.policyInterpreter * ((RuleInterpreter)(object)res).MapRecord ().m_BaseInterpreter.policyInterpreter));
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)checked (ManageRecord ()._IndexerInterpreter.paramsInterpreter * ((RuleInterpreter)(object)res).ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Divides this value by the operand. For integer fields C# truncates toward zero, so 7
            /// / 2 gives 3 and -7 / 2 gives -3, and a zero divisor throws DivideByZeroException; no
            /// zero test is made here.
            /// </summary>
            public override MapMethodClass FindRecord (MapMethodClass def)
            {
                if (def.PopRecord ()) {
                    def = def.ExcludeRecord ();
                }
                if (def.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter / ((CodeImporterDef)(object)def).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter / ((CodeImporterDef)(object)def)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (def.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter / ((RuleInterpreter)(object)def).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter / ((RuleInterpreter)(object)def).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Mirror of FindRecord with the operand as dividend: item divided by this value.
            /// Example: item 2 and this 7 give 0 under integer division, while FindRecord with this
            /// 7 and def 2 gives 3.
            /// </summary>
            public MapMethodClass ChangeException (MapMethodClass item)
            {
                if (item.PopRecord ()) {
                    item = item.ExcludeRecord ();
                }
                if (item.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((CodeImporterDef)(object)item).MapRecord ().m_BaseInterpreter.publisherInterpreter / MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(((CodeImporterDef)(object)item)._IndexerInterpreter._AnnotationInterpreter / ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
                }
                if (item.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((RuleInterpreter)(object)item).MapRecord ().m_BaseInterpreter.publisherInterpreter / MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(((RuleInterpreter)(object)item).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter / ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Division over policyInterpreter on 64-bit and paramsInterpreter on 32-bit, with the
            /// 32-bit RuleInterpreter path cast to ulong. The absence of checked does not stop a
            /// zero integer divisor from throwing, since checked governs only overflow.
            /// </summary>
            public override MapMethodClass RevertRecord (MapMethodClass reference)
            {
                if (reference.PopRecord ()) {
                    reference = reference.ExcludeRecord ();
                }
                if (reference.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.policyInterpreter / ((CodeImporterDef)(object)reference).MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter.paramsInterpreter / ((CodeImporterDef)(object)reference)._IndexerInterpreter.paramsInterpreter));
                }
                if (reference.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.policyInterpreter / ((RuleInterpreter)(object)reference).MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)(ManageRecord ()._IndexerInterpreter.paramsInterpreter / ((RuleInterpreter)(object)reference).ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Mirror of RevertRecord: def's field divided by this value's field, with the same
            /// field choice and 32-bit ulong cast.
            /// </summary>
            public MapMethodClass AssetException (MapMethodClass def)
            {
                if (def.PopRecord ()) {
                    def = def.ExcludeRecord ();
                }
                if (def.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((CodeImporterDef)(object)def).MapRecord ().m_BaseInterpreter.policyInterpreter / MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                    return new RuleInterpreter ((long)(((CodeImporterDef)(object)def)._IndexerInterpreter.paramsInterpreter / ManageRecord ()._IndexerInterpreter.paramsInterpreter));
                }
                if (def.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((RuleInterpreter)(object)def).MapRecord ().m_BaseInterpreter.policyInterpreter / MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)(((RuleInterpreter)(object)def).ManageRecord ()._IndexerInterpreter.paramsInterpreter / ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Remainder of this value divided by the operand. For signed integers the result takes
            /// the dividend's sign, so 7 % 3 gives 1 and -7 % 3 gives -1; a zero integer divisor
            /// throws DivideByZeroException.
            /// </summary>
            public override MapMethodClass PatchConfiguration (MapMethodClass config)
            {
                if (config.PopRecord ()) {
                    config = config.ExcludeRecord ();
                }
                if (config.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter % ((CodeImporterDef)(object)config).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter % ((CodeImporterDef)(object)config)._IndexerInterpreter._AnnotationInterpreter));
                }
                if (config.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.publisherInterpreter % ((RuleInterpreter)(object)config).MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter._AnnotationInterpreter % ((RuleInterpreter)(object)config).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Mirror of PatchConfiguration with the operand as dividend: ident % this. Example:
            /// ident 3 and this 7 give 3, while PatchConfiguration with this 7 and config 3 gives
            /// 1.
            /// </summary>
            public MapMethodClass PushException (MapMethodClass ident)
            {
                if (ident.PopRecord ()) {
                    ident = ident.ExcludeRecord ();
                }
                if (ident.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((CodeImporterDef)(object)ident).MapRecord ().m_BaseInterpreter.publisherInterpreter % MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                    return new RuleInterpreter ((long)(((CodeImporterDef)(object)ident)._IndexerInterpreter._AnnotationInterpreter % ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
                }
                if (ident.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((RuleInterpreter)(object)ident).MapRecord ().m_BaseInterpreter.publisherInterpreter % MapRecord ().m_BaseInterpreter.publisherInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((long)(((RuleInterpreter)(object)ident).ManageRecord ()._IndexerInterpreter._AnnotationInterpreter % ManageRecord ()._IndexerInterpreter._AnnotationInterpreter));
            }

            /// <summary>
            /// Remainder over policyInterpreter on 64-bit and paramsInterpreter on 32-bit, this %
            /// param, with the 32-bit RuleInterpreter path cast to ulong.
            /// </summary>
            public override MapMethodClass SortConfiguration (MapMethodClass param)
            {
                if (param.PopRecord ()) {
                    param = param.ExcludeRecord ();
                }
                if (param.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.policyInterpreter % ((CodeImporterDef)(object)param).MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                    return new RuleInterpreter ((long)(ManageRecord ()._IndexerInterpreter.paramsInterpreter % ((CodeImporterDef)(object)param)._IndexerInterpreter.paramsInterpreter));
                }
                if (param.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (MapRecord ().m_BaseInterpreter.policyInterpreter % ((RuleInterpreter)(object)param).MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                return new RuleInterpreter ((ulong)(ManageRecord ()._IndexerInterpreter.paramsInterpreter % ((RuleInterpreter)(object)param).ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }

            /// <summary>
            /// Mirror of SortConfiguration: key's field % this value's field, using the same fields
            /// and casts.
            /// </summary>
            public MapMethodClass DefineException (MapMethodClass key)
            {
                if (key.PopRecord ()) {
                    key = key.ExcludeRecord ();
                }
                if (key.CreateModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((CodeImporterDef)(object)key).MapRecord ().m_BaseInterpreter.policyInterpreter % MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                    return new RuleInterpreter ((long)(((CodeImporterDef)(object)key)._IndexerInterpreter.paramsInterpreter % ManageRecord ()._IndexerInterpreter.paramsInterpreter));
                }
                if (key.LogoutModel ()) {
                    if (IntPtr.Size == 8) {
                        return new RuleInterpreter (((RuleInterpreter)(object)key).MapRecord ().m_BaseInterpreter.policyInterpreter % MapRecord ().m_BaseInterpreter.policyInterpreter);
                    }
                }
                else {
                    throw new BridgeInterpreter ();
                }
                // As in every binary method here, this line runs only for a LogoutModel operand in
                // a 32-bit process; key is read first, so it is the dividend.
                return new RuleInterpreter ((ulong)(((RuleInterpreter)(object)key).ManageRecord ()._IndexerInterpreter.paramsInterpreter % ManageRecord ()._IndexerInterpreter.paramsInterpreter));
            }
        }
    }
}
