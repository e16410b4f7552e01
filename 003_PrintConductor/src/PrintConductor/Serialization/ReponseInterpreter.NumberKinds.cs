/*
 * Holds a floating-point value (MessageStatusSchema) and an integer value (CodeImporterDef) for
 * the interpreter, with the conversion and operator logic each kind needs. MessageStatusSchema
 * stores a double plus a kind tag and converts it to every integer kind, either unchecked or
 * checked, to float or double, or to a boxed CLR object for a requested Type. CodeImporterDef
 * implements arithmetic, bitwise, shift and comparison operators. Each operator first unwraps a
 * wrapped operand, then computes directly when both sides are CodeImporterDef, or otherwise hands
 * the work to a RuleInterpreter operand with this instance as the argument. Results are always new
 * instances; the receiver is never changed by an operator.
 */
using System;

namespace PrintConductor.Serialization
{
    internal partial class ReponseInterpreter
    {
        private partial class MessageStatusSchema : ParamInterpreter
        {
            /// <summary>
            /// The value is stored as a double whatever the tag says. Float inputs widen exactly,
            /// so a float-tagged instance narrows back to the same float.
            /// </summary>
            public double connectionInterpreter;

            /// <summary>
            /// Kind tag. The constructors and RegisterRecord/SearchRecord set m_UInterpreter for
            /// float values and m_XInterpreter for double values. ValidateRecord reads it when the
            /// caller gives no target type.
            /// </summary>
            public CommentsValues repositoryInterpreter;

            internal override void EnableRecord(MapMethodClass source)
            {
                // Copies only the value and the tag; _InterceptorInterpreter keeps its own
                // setting. A source of any other class fails the cast with InvalidCastException.
                connectionInterpreter = ((MessageStatusSchema)source).connectionInterpreter;
                repositoryInterpreter = ((MessageStatusSchema)source).repositoryInterpreter;
            }

            internal override void SetupRecord(MapMethodClass source)
            {
                // Has the same effect as EnableRecord.
                EnableRecord(source);
            }

            public MessageStatusSchema(double value)
            {
                // A plain double gets the m_XInterpreter tag, so it is treated as a
                // double-precision value.
                _InterceptorInterpreter = MethodSignatureFields.m_PurchasedInterpreter;
                repositoryInterpreter = CommentsValues.m_XInterpreter;
                connectionInterpreter = value;
            }

            public MessageStatusSchema(MessageStatusSchema source)
            {
                // Unlike EnableRecord, this also copies _InterceptorInterpreter, so the copy is
                // indistinguishable from the source.
                _InterceptorInterpreter = source._InterceptorInterpreter;
                repositoryInterpreter = source.repositoryInterpreter;
                connectionInterpreter = source.connectionInterpreter;
            }

            public override ParamInterpreter DefineConfiguration()
            {
                // Returns an independent copy. Later EnableRecord calls on either instance do not
                // affect the other.
                return new MessageStatusSchema(this);
            }

            public MessageStatusSchema(double value, CommentsValues tag)
            {
                _InterceptorInterpreter = MethodSignatureFields.m_PurchasedInterpreter;
                connectionInterpreter = value;
                // The tag is stored as given and not checked against the value. A double tagged
                // m_UInterpreter is later boxed as float by ValidateRecord.
                repositoryInterpreter = tag;
            }

            public MessageStatusSchema(float value)
            {
                _InterceptorInterpreter = MethodSignatureFields.m_PurchasedInterpreter;
                connectionInterpreter = value;
                // The float widens to double without loss and is tagged m_UInterpreter, so
                // ValidateRecord can return a float again.
                repositoryInterpreter = CommentsValues.m_UInterpreter;
            }

            public MessageStatusSchema(float value, CommentsValues tag)
            {
                _InterceptorInterpreter = MethodSignatureFields.m_PurchasedInterpreter;
                connectionInterpreter = value;
                repositoryInterpreter = tag;
            }

            public override bool CustomizeRecord()
            {
                // Both 0.0 and -0.0 compare equal to 0, so both count as zero. NaN compares
                // unequal to everything, so it does not.
                return connectionInterpreter == 0;
            }

            public override bool DeleteRecord()
            {
                // As the negation of the zero test, this is true for NaN and both infinities as
                // well as for ordinary nonzero values.
                return !CustomizeRecord();
            }

            public override string ToString()
            {
                return connectionInterpreter.ToString();
            }

            public override MapMethodClass WriteRecord(CommentsValues value)
            {
                // Selects the conversion for a target kind. The integer kinds map to the unchecked
                // conversions below, m_UInterpreter and m_XInterpreter produce new floating
                // instances, and m_OInterpreter produces OrderRecord's 0/1. Any other kind throws
                // a plain System.Exception, not a more specific exception type.
                switch (value)
                {
                    default:
                        throw new System.Exception("truncation not supported");
                    case CommentsValues.m_PInterpreter:
                        return ForgotRecord();
                    case CommentsValues.WInterpreter:
                        return VerifyRecord();
                    case CommentsValues.m_QInterpreter:
                        return ComputeRecord();
                    case CommentsValues.m_RInterpreter:
                        return ListRecord();
                    case CommentsValues.m_SInterpreter:
                        return ManageRecord();
                    case CommentsValues.m_TInterpreter:
                        return MoveRecord();
                    case CommentsValues.m_WInterpreter:
                        return MapRecord();
                    case CommentsValues.m_VInterpreter:
                        return CalculateRecord();
                    case CommentsValues.m_UInterpreter:
                        return RegisterRecord();
                    case CommentsValues.m_XInterpreter:
                        return SearchRecord();
                    case CommentsValues.m_OInterpreter:
                        return OrderRecord();
                }
            }

            internal override object ValidateRecord(Type info)
            {
                // A by-reference type, such as the type of a ref or out double parameter, is
                // reduced to its element type. This gives it the same result as the plain type.
                if (info != null && info.IsByRef)
                {
                    info = info.GetElementType();
                }

                if (info == typeof(float))
                {
                    // Narrowing rounds to the nearest float. A double beyond float range becomes
                    // positive or negative infinity rather than throwing.
                    return (float)connectionInterpreter;
                }

                if (info == typeof(double))
                {
                    return connectionInterpreter;
                }

                // With no usable target type, the tag decides. A float-tagged value comes back as
                // a boxed float, so it keeps its original CLR type.
                if ((info == null || info == typeof(object)) && repositoryInterpreter == CommentsValues.m_UInterpreter)
                {
                    return (float)connectionInterpreter;
                }

                // Every other target, including integer types, receives the boxed double
                // unchanged; no integer conversion happens here.
                return connectionInterpreter;
            }

            /// <summary>
            /// Yields 0 when the value is zero, including -0.0, and 1 otherwise, including for NaN.
            /// </summary>
            public override CodeImporterDef OrderRecord()
            {
                return new CodeImporterDef(DeleteRecord() ? 1 : 0);
            }

            internal override bool RestartRecord()
            {
                // Truthiness check: true for any nonzero value, NaN included.
                return DeleteRecord();
            }

            public override CodeImporterDef ForgotRecord()
            {
                // The double-to-sbyte cast truncates toward zero: 100.7 gives 100 and -3.9 gives
                // -3, then the result widens to int. Out-of-range input is unchecked, so it yields
                // an unspecified value instead of throwing.
                return new CodeImporterDef((int)(sbyte)connectionInterpreter, CommentsValues.m_PInterpreter);
            }

            public override CodeImporterDef VerifyRecord()
            {
                // Truncates to byte, e.g. 200.5 gives 200, and widens to uint under the
                // WInterpreter tag, not the m_WInterpreter tag used for long.
                return new CodeImporterDef((uint)(byte)connectionInterpreter, CommentsValues.WInterpreter);
            }

            public override CodeImporterDef ComputeRecord()
            {
                // Truncates to short, e.g. 1234.9 gives 1234, and widens to int under the
                // m_QInterpreter tag.
                return new CodeImporterDef((int)(short)connectionInterpreter, CommentsValues.m_QInterpreter);
            }

            public override CodeImporterDef ListRecord()
            {
                // Truncates to ushort and widens to uint. Like the other unchecked conversions,
                // out-of-range input gives an unspecified value.
                return new CodeImporterDef((uint)(ushort)connectionInterpreter, CommentsValues.m_RInterpreter);
            }

            public override CodeImporterDef ManageRecord()
            {
                // Direct truncation to int under m_SInterpreter. PrintRecord uses this path in
                // 32-bit processes.
                return new CodeImporterDef((int)connectionInterpreter, CommentsValues.m_SInterpreter);
            }

            public override CodeImporterDef MoveRecord()
            {
                // Direct truncation to uint under m_TInterpreter. StopRecord uses this path in
                // 32-bit processes.
                return new CodeImporterDef((uint)connectionInterpreter, CommentsValues.m_TInterpreter);
            }

            public override SingletonWrapperItem MapRecord()
            {
                // The 64-bit kinds are built as SingletonWrapperItem rather than CodeImporterDef.
                return new SingletonWrapperItem((long)connectionInterpreter, CommentsValues.m_WInterpreter);
            }

            public override SingletonWrapperItem CalculateRecord()
            {
                return new SingletonWrapperItem((ulong)connectionInterpreter, CommentsValues.m_VInterpreter);
            }

            /// <summary>
            /// This method and the seven after it only forward to one of the unchecked conversions
            /// above. Each pair, such as CallRecord and ForgotRecord, always returns equal results.
            /// </summary>
            public override CodeImporterDef CallRecord()
            {
                return ForgotRecord();
            }

            public override CodeImporterDef CompareRecord()
            {
                return ComputeRecord();
            }

            public override CodeImporterDef DisableRecord()
            {
                return ManageRecord();
            }

            public override SingletonWrapperItem ResetRecord()
            {
                return MapRecord();
            }

            public override CodeImporterDef SetRecord()
            {
                return VerifyRecord();
            }

            public override CodeImporterDef IncludeRecord()
            {
                return ListRecord();
            }

            public override CodeImporterDef AwakeRecord()
            {
                return MoveRecord();
            }

            public override SingletonWrapperItem RunRecord()
            {
                return CalculateRecord();
            }

            public override CodeImporterDef CloneRecord()
            {
                // Checked conversion: 127.9 gives 127, but 128.0, NaN and either infinity throw
                // OverflowException. FlushRecord is identical.
                return new CodeImporterDef((int)checked((sbyte)connectionInterpreter), CommentsValues.m_PInterpreter);
            }

            public override CodeImporterDef FlushRecord()
            {
                return new CodeImporterDef((int)checked((sbyte)connectionInterpreter), CommentsValues.m_PInterpreter);
            }

            public override CodeImporterDef UpdateRecord()
            {
                // Checked short conversion: 32767.5 gives 32767, while -32769.0 throws
                // OverflowException. TestRecord is identical.
                return new CodeImporterDef((int)checked((short)connectionInterpreter), CommentsValues.m_QInterpreter);
            }

            public override CodeImporterDef TestRecord()
            {
                return new CodeImporterDef((int)checked((short)connectionInterpreter), CommentsValues.m_QInterpreter);
            }

            public override CodeImporterDef FillRecord()
            {
                // Checked int conversion tagged m_SInterpreter; the outer int cast has no further
                // effect. PostRecord is identical.
                return new CodeImporterDef((int)checked((int)connectionInterpreter), CommentsValues.m_SInterpreter);
            }

            public override CodeImporterDef PostRecord()
            {
                return new CodeImporterDef((int)checked((int)connectionInterpreter), CommentsValues.m_SInterpreter);
            }

            public override SingletonWrapperItem PrepareRecord()
            {
                // Checked long conversion, e.g. 1e19 throws OverflowException. StartRecord is
                // identical.
                return new SingletonWrapperItem(checked((long)connectionInterpreter), CommentsValues.m_WInterpreter);
            }

            public override SingletonWrapperItem StartRecord()
            {
                return new SingletonWrapperItem(checked((long)connectionInterpreter), CommentsValues.m_WInterpreter);
            }

            public override CodeImporterDef LoginRecord()
            {
                // Checked byte conversion. -0.5 truncates to 0 and succeeds, while -1.0 and 256.0
                // throw. The byte is widened to int, although VerifyRecord passes the same kind as
                // uint.
                return new CodeImporterDef((int)checked((byte)connectionInterpreter), CommentsValues.WInterpreter);
            }

            public override CodeImporterDef CalcRecord()
            {
                return new CodeImporterDef((int)checked((byte)connectionInterpreter), CommentsValues.WInterpreter);
            }

            public override CodeImporterDef InitRecord()
            {
                // Checked ushort conversion; 65536.0 throws. NewRecord is identical.
                return new CodeImporterDef((int)checked((ushort)connectionInterpreter), CommentsValues.m_RInterpreter);
            }

            public override CodeImporterDef NewRecord()
            {
                return new CodeImporterDef((int)checked((ushort)connectionInterpreter), CommentsValues.m_RInterpreter);
            }

            public override CodeImporterDef PublishRecord()
            {
                // Checked uint conversion; any value of -1.0 or below throws. GetRecord is
                // identical.
                return new CodeImporterDef(checked((uint)connectionInterpreter), CommentsValues.m_TInterpreter);
            }

            public override CodeImporterDef GetRecord()
            {
                return new CodeImporterDef(checked((uint)connectionInterpreter), CommentsValues.m_TInterpreter);
            }

            public override SingletonWrapperItem RateRecord()
            {
                // Checked ulong conversion, with the same sign rule as the uint version.
                // ResolveRecord is identical.
                return new SingletonWrapperItem(checked((ulong)connectionInterpreter), CommentsValues.m_VInterpreter);
            }

            public override SingletonWrapperItem ResolveRecord()
            {
                return new SingletonWrapperItem(checked((ulong)connectionInterpreter), CommentsValues.m_VInterpreter);
            }

            public override MessageStatusSchema RegisterRecord()
            {
                // Narrows through float before storing, e.g. 0.1 is stored as
                // 0.100000001490116..., so later conversions see the float-rounded value.
                return new MessageStatusSchema((float)connectionInterpreter, CommentsValues.m_UInterpreter);
            }

            public override MessageStatusSchema SearchRecord()
            {
                // Keeps full double precision and sets the m_XInterpreter tag explicitly.
                return new MessageStatusSchema(connectionInterpreter, CommentsValues.m_XInterpreter);
            }

            public override MessageStatusSchema CollectRecord()
            {
                // Equivalent to SearchRecord, because the one-argument double constructor defaults
                // the tag to m_XInterpreter.
                return new MessageStatusSchema(connectionInterpreter);
            }

            public override RuleInterpreter PrintRecord()
            {
                // IntPtr.Size is 8 in a 64-bit process. There the value goes through the unchecked
                // long conversion; otherwise it goes through the int conversion and is widened to
                // long, so the width matches the process pointer size.
                if (IntPtr.Size == 8)
                {
                    return new RuleInterpreter(ResetRecord().m_BaseInterpreter.publisherInterpreter);
                }

                return new RuleInterpreter((long)DisableRecord()._IndexerInterpreter._AnnotationInterpreter);
            }

            public override RuleInterpreter StopRecord()
            {
                if (IntPtr.Size == 8)
                {
                    // Unsigned counterpart of PrintRecord: the unchecked ulong path in 64-bit
                    // processes, the uint path widened to ulong otherwise.
                    return new RuleInterpreter(RunRecord().m_BaseInterpreter.policyInterpreter);
                }

                return new RuleInterpreter((ulong)AwakeRecord()._IndexerInterpreter.paramsInterpreter);
            }
        }

        private partial class CodeImporterDef : ParamInterpreter
        {
            /// <summary>
            /// Every binary operator in this class follows the same steps. A PopRecord operand is
            /// unwrapped, and a CreateModel operand is computed on directly. A LogoutModel operand
            /// is treated as RuleInterpreter and given this instance as the argument, and anything
            /// else throws BridgeInterpreter. Here the paramsInterpreter fields are added in a
            /// checked context, so overflow throws OverflowException.
            /// </summary>
            public override MapMethodClass InvokeRecord(MapMethodClass var1)
            {
                if (var1.PopRecord())
                {
                    var1 = var1.ExcludeRecord();
                }

                if (var1.CreateModel())
                {
                    return new CodeImporterDef(checked(_IndexerInterpreter.paramsInterpreter + ((CodeImporterDef)var1)._IndexerInterpreter.paramsInterpreter));
                }

                if (!var1.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                // Addition commutes, so the other operand's same-named method is called.
                return ((RuleInterpreter)(var1)).InvokeRecord(this);
            }

            public override MapMethodClass ViewRecord(MapMethodClass asset)
            {
                if (asset.PopRecord())
                {
                    asset = asset.ExcludeRecord();
                }

                if (asset.CreateModel())
                {
                    // Unchecked subtraction of the _AnnotationInterpreter fields; overflow wraps
                    // instead of throwing. SelectRecord is the checked form.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter - ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!asset.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                // For operators whose operand order matters (subtraction, division, remainder,
                // shifts), the RuleInterpreter is called through a separately named method. The
                // commutative operators reuse their own name.
                return ((RuleInterpreter)(asset)).PatchException(this);
            }

            public override MapMethodClass SelectRecord(MapMethodClass var1)
            {
                if (var1.PopRecord())
                {
                    var1 = var1.ExcludeRecord();
                }

                if (var1.CreateModel())
                {
                    // Checked form of ViewRecord: overflow throws OverflowException.
                    return new CodeImporterDef(checked(_IndexerInterpreter._AnnotationInterpreter - ((CodeImporterDef)var1)._IndexerInterpreter._AnnotationInterpreter));
                }

                if (!var1.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(var1)).SortException(this);
            }

            public override MapMethodClass RemoveRecord(MapMethodClass setup)
            {
                if (setup.PopRecord())
                {
                    setup = setup.ExcludeRecord();
                }

                if (setup.CreateModel())
                {
                    // Checked subtraction of the paramsInterpreter fields, the counterpart of
                    // SelectRecord.
                    return new CodeImporterDef(checked(_IndexerInterpreter.paramsInterpreter - ((CodeImporterDef)setup)._IndexerInterpreter.paramsInterpreter));
                }

                if (!setup.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(setup)).VisitException(this);
            }

            public override MapMethodClass AddRecord(MapMethodClass last)
            {
                if (last.PopRecord())
                {
                    last = last.ExcludeRecord();
                }

                if (last.CreateModel())
                {
                    // Unchecked multiplication of the _AnnotationInterpreter fields; overflow
                    // wraps. DestroyRecord is the checked form.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter * ((CodeImporterDef)last)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!last.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(last)).AddRecord(this);
            }

            public override MapMethodClass DestroyRecord(MapMethodClass i)
            {
                if (i.PopRecord())
                {
                    i = i.ExcludeRecord();
                }

                if (i.CreateModel())
                {
                    return new CodeImporterDef(checked(_IndexerInterpreter._AnnotationInterpreter * ((CodeImporterDef)i)._IndexerInterpreter._AnnotationInterpreter));
                }

                if (!i.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(i)).DestroyRecord(this);
            }

            public override MapMethodClass CountRecord(MapMethodClass spec)
            {
                if (spec.PopRecord())
                {
                    spec = spec.ExcludeRecord();
                }

                if (spec.CreateModel())
                {
                    // Checked multiplication of the paramsInterpreter fields.
                    return new CodeImporterDef(checked(_IndexerInterpreter.paramsInterpreter * ((CodeImporterDef)spec)._IndexerInterpreter.paramsInterpreter));
                }

                if (!spec.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(spec)).CountRecord(this);
            }

            public override MapMethodClass FindRecord(MapMethodClass param)
            {
                if (param.PopRecord())
                {
                    param = param.ExcludeRecord();
                }

                if (param.CreateModel())
                {
                    // Integer division truncates, so 7 divided by 2 gives 3. A zero divisor throws
                    // DivideByZeroException. RevertRecord divides the paramsInterpreter fields
                    // instead.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter / ((CodeImporterDef)param)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!param.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(param)).ChangeException(this);
            }

            public override MapMethodClass RevertRecord(MapMethodClass task)
            {
                if (task.PopRecord())
                {
                    task = task.ExcludeRecord();
                }

                if (task.CreateModel())
                {
                    return new CodeImporterDef(_IndexerInterpreter.paramsInterpreter / ((CodeImporterDef)task)._IndexerInterpreter.paramsInterpreter);
                }

                if (!task.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(task)).AssetException(this);
            }

            public override MapMethodClass PatchConfiguration(MapMethodClass first)
            {
                if (first.PopRecord())
                {
                    first = first.ExcludeRecord();
                }

                if (first.CreateModel())
                {
                    // Remainder, e.g. 7 % 3 gives 1; a zero divisor throws DivideByZeroException.
                    // SortConfiguration does the same on the paramsInterpreter fields.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter % ((CodeImporterDef)first)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!first.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(first)).PushException(this);
            }

            public override MapMethodClass SortConfiguration(MapMethodClass last)
            {
                if (last.PopRecord())
                {
                    last = last.ExcludeRecord();
                }

                if (last.CreateModel())
                {
                    return new CodeImporterDef(_IndexerInterpreter.paramsInterpreter % ((CodeImporterDef)last)._IndexerInterpreter.paramsInterpreter);
                }

                if (!last.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(last)).DefineException(this);
            }

            public override MapMethodClass VisitConfiguration(MapMethodClass v)
            {
                if (v.PopRecord())
                {
                    v = v.ExcludeRecord();
                }

                if (v.CreateModel())
                {
                    // Bitwise AND of the _AnnotationInterpreter fields. OR and XOR below use the
                    // same field and, being commutative, delegate to same-named methods.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter & ((CodeImporterDef)v)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!v.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(v)).VisitConfiguration(this);
            }

            public override MapMethodClass ChangeConfiguration(MapMethodClass asset)
            {
                if (asset.PopRecord())
                {
                    asset = asset.ExcludeRecord();
                }

                if (asset.CreateModel())
                {
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter | ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!asset.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(asset)).ChangeConfiguration(this);
            }

            public override MapMethodClass AssetConfiguration()
            {
                // Unary complement flips every bit, so applying it twice restores the value. It
                // needs no operand handling.
                return new CodeImporterDef(~_IndexerInterpreter._AnnotationInterpreter);
            }

            public override MapMethodClass PushConfiguration(MapMethodClass instance)
            {
                if (instance.PopRecord())
                {
                    instance = instance.ExcludeRecord();
                }

                if (instance.CreateModel())
                {
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter ^ ((CodeImporterDef)instance)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!instance.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(instance)).PushConfiguration(this);
            }

            public override MapMethodClass PopConfiguration(MapMethodClass first)
            {
                if (first.PopRecord())
                {
                    first = first.ExcludeRecord();
                }

                if (first.CreateModel())
                {
                    // The shift count comes from the operand's _AnnotationInterpreter. C# masks
                    // the count to the width of the promoted left operand, so a count equal to
                    // that width shifts by zero rather than clearing the value.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter << ((CodeImporterDef)first)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!first.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(first)).SetupException(this);
            }

            public override MapMethodClass ConcatConfiguration(MapMethodClass var1)
            {
                if (var1.PopRecord())
                {
                    var1 = var1.ExcludeRecord();
                }

                if (var1.CreateModel())
                {
                    // Right shift of _AnnotationInterpreter, with the count masked as in
                    // PopConfiguration.
                    return new CodeImporterDef(_IndexerInterpreter._AnnotationInterpreter >> ((CodeImporterDef)var1)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!var1.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(var1)).ConcatException(this);
            }

            public override MapMethodClass SetupConfiguration(MapMethodClass asset)
            {
                if (asset.PopRecord())
                {
                    asset = asset.ExcludeRecord();
                }

                if (asset.CreateModel())
                {
                    // Shifts paramsInterpreter, not _AnnotationInterpreter, by the operand's
                    // _AnnotationInterpreter count, e.g. 16 shifted by 2 gives 4. This is the only
                    // difference from ConcatConfiguration.
                    return new CodeImporterDef(_IndexerInterpreter.paramsInterpreter >> ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter);
                }

                if (!asset.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(asset)).PopException(this);
            }

            public override string ToString()
            {
                // The kinds listed here print _AnnotationInterpreter. They include m_PInterpreter,
                // m_QInterpreter and m_SInterpreter, which MessageStatusSchema pairs with sbyte,
                // short and int. Every other kind, including WInterpreter, m_RInterpreter and
                // m_TInterpreter, prints paramsInterpreter.
                switch (m_PrinterInterpreter)
                {
                    case CommentsValues.m_PInterpreter:
                    case CommentsValues.m_QInterpreter:
                    case CommentsValues.m_SInterpreter:
                    case CommentsValues.m_OInterpreter:
                        return _IndexerInterpreter._AnnotationInterpreter.ToString();
                    default:
                        return _IndexerInterpreter.paramsInterpreter.ToString();
                }
            }

            internal override MapMethodClass ExcludeRecord()
            {
                // The instance is already in unwrapped form, so the ExcludeRecord step in the
                // operators leaves it unchanged.
                return this;
            }

            internal override bool InsertRecord()
            {
                // Reporting true keeps a CodeImporterDef operand past the early false return in
                // QueryRecord and ReflectRecord.
                return true;
            }

            internal override bool QueryRecord(MapMethodClass param)
            {
                // Equality test. A CheckModel operand and then a PopRecord operand are each asked
                // to compare themselves against this. The remaining operands are unwrapped and
                // yield false, rather than throwing as the operators do, when InsertRecord is
                // false or InterruptModel is true.
                if (param.CheckModel())
                {
                    return ((CandidateInterpreter)param).QueryRecord(this);
                }

                if (param.PopRecord())
                {
                    return ((AdapterWrapperStructBuilder)(param)).QueryRecord(this);
                }

                MapMethodClass nullReponse = param.ExcludeRecord();
                if (!nullReponse.InsertRecord())
                {
                    return false;
                }

                if (nullReponse.InterruptModel())
                {
                    return false;
                }

                if (nullReponse.CreateModel())
                {
                    // Equality is decided on _AnnotationInterpreter.
                    return _IndexerInterpreter._AnnotationInterpreter == ((CodeImporterDef)nullReponse)._IndexerInterpreter._AnnotationInterpreter;
                }

                // Any operand still unhandled is cast to RuleInterpreter; an operand of another
                // class fails the cast with InvalidCastException.
                return ((RuleInterpreter)(nullReponse)).QueryRecord(this);
            }

            private static ParamInterpreter InsertException(MapMethodClass key)
            {
                // Returns the key itself when it is a ParamInterpreter. Otherwise it returns the
                // unwrapped key when PopRecord holds, and null when neither applies or the
                // unwrapped value is not a ParamInterpreter.
                ParamInterpreter nullParam = key as ParamInterpreter;
                if (nullParam == null && key.PopRecord())
                {
                    nullParam = key.ExcludeRecord() as ParamInterpreter;
                }

                return nullParam;
            }

            internal override bool ReflectRecord(MapMethodClass asset)
            {
                // As in QueryRecord, a CheckModel operand is asked to compare itself against this.
                if (asset.CheckModel())
                {
                    return ((CandidateInterpreter)asset).ReflectRecord(this);
                }

                if (asset.PopRecord())
                {
                    return ((AdapterWrapperStructBuilder)(asset)).ReflectRecord(this);
                }

                MapMethodClass nullReponse = asset.ExcludeRecord();
                if (!nullReponse.InsertRecord())
                {
                    return false;
                }

                if (nullReponse.InterruptModel())
                {
                    return false;
                }

                if (nullReponse.CreateModel())
                {
                    // Inequality is decided on paramsInterpreter, whereas QueryRecord decides
                    // equality on _AnnotationInterpreter. The early returns run in the same order.
                    return _IndexerInterpreter.paramsInterpreter != ((CodeImporterDef)nullReponse)._IndexerInterpreter.paramsInterpreter;
                }

                return ((RuleInterpreter)(nullReponse)).ReflectRecord(this);
            }

            public override bool InstantiateConfiguration(MapMethodClass item)
            {
                if (item.PopRecord())
                {
                    item = item.ExcludeRecord();
                }

                if (item.CreateModel())
                {
                    // Each ordering comparison comes in a pair: one on _AnnotationInterpreter
                    // (here >=) and one on paramsInterpreter (ValidateConfiguration).
                    return _IndexerInterpreter._AnnotationInterpreter >= ((CodeImporterDef)item)._IndexerInterpreter._AnnotationInterpreter;
                }

                if (!item.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                // The RuleInterpreter is asked the mirrored question. a >= b is handed over as b
                // <= a via RestartConfiguration, which in this class is <= on
                // _AnnotationInterpreter, and every comparison below delegates to its mirror the
                // same way.
                return ((RuleInterpreter)(item)).RestartConfiguration(this);
            }

            public override bool ValidateConfiguration(MapMethodClass reference)
            {
                if (reference.PopRecord())
                {
                    reference = reference.ExcludeRecord();
                }

                if (reference.CreateModel())
                {
                    return _IndexerInterpreter.paramsInterpreter >= ((CodeImporterDef)reference)._IndexerInterpreter.paramsInterpreter;
                }

                if (!reference.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                // Mirror of paramsInterpreter >=: ExcludeConfiguration, which is paramsInterpreter
                // <=.
                return ((RuleInterpreter)(reference)).ExcludeConfiguration(this);
            }

            public override bool QueryConfiguration(MapMethodClass init)
            {
                if (init.PopRecord())
                {
                    init = init.ExcludeRecord();
                }

                if (init.CreateModel())
                {
                    // Strict greater-than on _AnnotationInterpreter; its mirror is
                    // InsertConfiguration, the strict less-than.
                    return _IndexerInterpreter._AnnotationInterpreter > ((CodeImporterDef)init)._IndexerInterpreter._AnnotationInterpreter;
                }

                if (!init.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(init)).InsertConfiguration(this);
            }

            public override bool ReflectConfiguration(MapMethodClass key)
            {
                if (key.PopRecord())
                {
                    key = key.ExcludeRecord();
                }

                if (key.CreateModel())
                {
                    // Strict greater-than on paramsInterpreter; it delegates to
                    // EnableConfiguration, the paramsInterpreter less-than.
                    return _IndexerInterpreter.paramsInterpreter > ((CodeImporterDef)key)._IndexerInterpreter.paramsInterpreter;
                }

                if (!key.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(key)).EnableConfiguration(this);
            }

            public override bool RestartConfiguration(MapMethodClass i)
            {
                if (i.PopRecord())
                {
                    i = i.ExcludeRecord();
                }

                if (i.CreateModel())
                {
                    // Less-or-equal on _AnnotationInterpreter; it delegates to
                    // InstantiateConfiguration, the matching greater-or-equal.
                    return _IndexerInterpreter._AnnotationInterpreter <= ((CodeImporterDef)i)._IndexerInterpreter._AnnotationInterpreter;
                }

                if (!i.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(i)).InstantiateConfiguration(this);
            }

            public override bool ExcludeConfiguration(MapMethodClass reference)
            {
                if (reference.PopRecord())
                {
                    reference = reference.ExcludeRecord();
                }

                if (reference.CreateModel())
                {
                    // Less-or-equal on paramsInterpreter; it delegates to ValidateConfiguration.
                    return _IndexerInterpreter.paramsInterpreter <= ((CodeImporterDef)reference)._IndexerInterpreter.paramsInterpreter;
                }

                if (!reference.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(reference)).ValidateConfiguration(this);
            }

            public override bool InsertConfiguration(MapMethodClass def)
            {
                if (def.PopRecord())
                {
                    def = def.ExcludeRecord();
                }

                if (def.CreateModel())
                {
                    // Strict less-than on _AnnotationInterpreter; it delegates to
                    // QueryConfiguration, the strict greater-than.
                    return _IndexerInterpreter._AnnotationInterpreter < ((CodeImporterDef)def)._IndexerInterpreter._AnnotationInterpreter;
                }

                if (!def.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(def)).QueryConfiguration(this);
            }

            public override bool EnableConfiguration(MapMethodClass first)
            {
                if (first.PopRecord())
                {
                    first = first.ExcludeRecord();
                }

                if (first.CreateModel())
                {
                    // Strict less-than on paramsInterpreter; it delegates to ReflectConfiguration,
                    // completing the four mirrored pairs.
                    return _IndexerInterpreter.paramsInterpreter < ((CodeImporterDef)first)._IndexerInterpreter.paramsInterpreter;
                }

                if (!first.LogoutModel())
                {
                    throw new BridgeInterpreter();
                }

                return ((RuleInterpreter)(first)).ReflectConfiguration(this);
            }
        }
    }
}
