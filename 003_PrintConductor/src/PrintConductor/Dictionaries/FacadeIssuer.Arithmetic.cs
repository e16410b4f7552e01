/*
 * Implements arithmetic (+, -, *, /, %) and bitwise AND for VisitorIssuer values, with each method
 * combining this value with one operand and returning a new VisitorIssuer. No method in this file
 * assigns to a field. Every method follows the same path. If OrderCollection() is true, the
 * operand is first replaced by InterruptCollection(). It is then dispatched by kind: QueryVal()
 * reads it as a FactoryIssuer, InsertVal() reads it as a VisitorIssuer, and any other kind raises
 * AnnotationIssuer. Within each kind, IntPtr.Size chooses where this value's field is read:
 * through PrintStrategy()._ParamIssuer in a 64-bit process, otherwise through
 * ConcatStrategy()._RulesIssuer. The methods defined here whose names end in Val put the operand
 * on the left of the operator; the others put this value on the left.
 */
using System;

namespace PrintConductor.Dictionaries
{
    internal partial class FacadeIssuer
    {
        private partial class VisitorIssuer : PoolIssuer
        {
            /// <summary>
            /// Adds this value's m_ItemIssuer (64-bit) or consumerIssuer (otherwise) to the
            /// operand's matching field outside any checked block. In the default unchecked
            /// context, a sum past the field's range wraps instead of throwing. ResolveStrategy
            /// performs the same addition but checked.
            /// </summary>
            public override CollectionContainerMessage Add(CollectionContainerMessage reference)
            {
                // The operand is normalized before its kind is tested. When OrderCollection() is
                // true, the variable is reassigned to InterruptCollection()'s result, so QueryVal
                // and InsertVal below judge the replacement, not the value the caller passed.
                if (reference.OrderCollection())
                {
                    reference = reference.InterruptCollection();
                }
                // A true QueryVal() is taken to mean the operand is a FactoryIssuer. If it were
                // not, the `as` cast would give null and the member access would throw
                // NullReferenceException, so QueryVal must only be true for FactoryIssuer
                // instances.
                if (reference.QueryVal())
                {
                    // IntPtr.Size is 8 only in a 64-bit process, so the process bitness, not the
                    // data, picks which stored field is combined. Both sub-branches return, so a
                    // FactoryIssuer operand never reaches the method's final line.
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer + (reference as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer + (reference as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (reference.InsertVal())
                {
                    // This branch has no else. For a VisitorIssuer operand in a process where
                    // IntPtr.Size is not 8, control leaves the if chain and continues to the final
                    // return, which handles that case.
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer + (reference as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    // Anything that is neither a FactoryIssuer kind nor a VisitorIssuer kind is
                    // rejected here, after the OrderCollection replacement, so the replacement's
                    // kind decides whether this throws.
                    throw new AnnotationIssuer();
                }
                // Reached only for a VisitorIssuer operand when IntPtr.Size is not 8. It combines
                // both values' consumerIssuer read through ConcatStrategy()._RulesIssuer. Every
                // later method ends with a line playing the same role.
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer + (reference as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Checked form of Add. A sum outside the field's range throws OverflowException
            /// instead of wrapping. For example, if the field were a 32-bit unsigned integer,
            /// 4294967295 + 1 would give 0 in Add but throw here.
            /// </summary>
            public override CollectionContainerMessage ResolveStrategy(CollectionContainerMessage spec)
            {
                if (spec.OrderCollection())
                {
                    spec = spec.InterruptCollection();
                }
                if (spec.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer + (spec as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer + (spec as FactoryIssuer)._RulesIssuer.consumerIssuer));
                    }
                }
                else if (spec.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer + (spec as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer + (spec as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Checked addition over the second field pair: m_ErrorIssuer on this value's 64-bit
            /// path and _PrototypeIssuer otherwise, in place of the m_ItemIssuer and consumerIssuer
            /// used by Add and ResolveStrategy.
            /// </summary>
            public override CollectionContainerMessage CreateStrategy(CollectionContainerMessage v)
            {
                if (v.OrderCollection())
                {
                    v = v.InterruptCollection();
                }
                if (v.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer + (v as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer + (v as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                }
                else if (v.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer + (v as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // The (ulong) cast sits outside the checked expression. Only the addition is
                // overflow-checked; the conversion of the sum to ulong follows the project's
                // default context before the VisitorIssuer is built.
                return new VisitorIssuer((ulong)checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer + (v as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Unchecked subtraction of the operand from this value. If the fields are unsigned, 3
            /// - 5 wraps to a value near the type's maximum instead of going negative or throwing.
            /// SetStrategy is the checked counterpart.
            /// </summary>
            public override CollectionContainerMessage PublishStrategy(CollectionContainerMessage config)
            {
                if (config.OrderCollection())
                {
                    config = config.InterruptCollection();
                }
                if (config.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer - (config as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer - (config as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (config.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer - (config as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer - (config as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Reversed subtraction: the operand is the minuend, so x.NewVal(y) yields y - x. With
            /// this value 3 and operand 10, the result is 7, whereas PublishStrategy on the same
            /// pair computes 3 - 10. This method is not an override, unlike PublishStrategy.
            /// </summary>
            public CollectionContainerMessage NewVal(CollectionContainerMessage operand)
            {
                if (operand.OrderCollection())
                {
                    operand = operand.InterruptCollection();
                }
                if (operand.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((operand as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer - PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer((operand as FactoryIssuer)._RulesIssuer.consumerIssuer - ConcatStrategy()._RulesIssuer.consumerIssuer);
                    }
                }
                else if (operand.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((operand as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer - PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // Final fallback for a VisitorIssuer operand outside a 64-bit process, keeping the
                // reversed order with the operand's consumerIssuer on the left.
                return new VisitorIssuer((operand as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer - ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Checked form of PublishStrategy (this value minus operand). A difference below the
            /// field's minimum, such as 3 - 5 on an unsigned field, throws OverflowException
            /// instead of wrapping.
            /// </summary>
            public override CollectionContainerMessage SetStrategy(CollectionContainerMessage param)
            {
                if (param.OrderCollection())
                {
                    param = param.InterruptCollection();
                }
                if (param.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer - (param as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer - (param as FactoryIssuer)._RulesIssuer.consumerIssuer));
                    }
                }
                else if (param.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer - (param as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer - (param as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Checked form of NewVal (operand minus this value). With this value 10 and operand 3
            /// on an unsigned field, 3 - 10 throws OverflowException.
            /// </summary>
            public CollectionContainerMessage LoginVal(CollectionContainerMessage info)
            {
                if (info.OrderCollection())
                {
                    info = info.InterruptCollection();
                }
                if (info.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked((info as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer - PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked((info as FactoryIssuer)._RulesIssuer.consumerIssuer - ConcatStrategy()._RulesIssuer.consumerIssuer));
                    }
                }
                else if (info.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked((info as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer - PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(checked((info as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer - ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Checked subtraction over the second field pair (m_ErrorIssuer / _PrototypeIssuer),
            /// with this value as the minuend.
            /// </summary>
            public override CollectionContainerMessage CallStrategy(CollectionContainerMessage setup)
            {
                if (setup.OrderCollection())
                {
                    setup = setup.InterruptCollection();
                }
                if (setup.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer - (setup as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer - (setup as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                }
                else if (setup.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer - (setup as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // As in CreateStrategy, only the subtraction is checked; the (ulong) cast of the
                // difference happens outside that context.
                return new VisitorIssuer((ulong)checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer - (setup as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Reversed, checked subtraction over the second field pair: the operand's field minus
            /// this value's, mirroring CallStrategy.
            /// </summary>
            public CollectionContainerMessage RateVal(CollectionContainerMessage asset)
            {
                if (asset.OrderCollection())
                {
                    asset = asset.InterruptCollection();
                }
                if (asset.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked((asset as FactoryIssuer)._RulesIssuer._PrototypeIssuer - PrintStrategy()._ParamIssuer.m_ErrorIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked((asset as FactoryIssuer)._RulesIssuer._PrototypeIssuer - ConcatStrategy()._RulesIssuer._PrototypeIssuer));
                    }
                }
                else if (asset.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked((asset as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer - PrintStrategy()._ParamIssuer.m_ErrorIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((ulong)checked((asset as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer - ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }

            /// <summary>
            /// Unchecked multiplication of m_ItemIssuer or consumerIssuer. Products leave the range
            /// quickly: for a 32-bit field, 65536 * 65536 would wrap to 0 here. WriteStrategy is
            /// the checked counterpart.
            /// </summary>
            public override CollectionContainerMessage DeleteStrategy(CollectionContainerMessage operand)
            {
                if (operand.OrderCollection())
                {
                    operand = operand.InterruptCollection();
                }
                if (operand.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer * (operand as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer * (operand as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (operand.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer * (operand as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer * (operand as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Checked form of DeleteStrategy. A product outside the field's range throws
            /// OverflowException instead of wrapping, so 65536 * 65536 on a 32-bit field would
            /// throw.
            /// </summary>
            public override CollectionContainerMessage WriteStrategy(CollectionContainerMessage key)
            {
                if (key.OrderCollection())
                {
                    key = key.InterruptCollection();
                }
                if (key.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer * (key as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer * (key as FactoryIssuer)._RulesIssuer.consumerIssuer));
                    }
                }
                else if (key.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ItemIssuer * (key as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer.consumerIssuer * (key as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Checked multiplication over the second field pair (m_ErrorIssuer /
            /// _PrototypeIssuer). The final line again converts to ulong outside the checked block.
            /// </summary>
            public override CollectionContainerMessage AwakeStrategy(CollectionContainerMessage config)
            {
                if (config.OrderCollection())
                {
                    config = config.InterruptCollection();
                }
                if (config.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer * (config as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                    else
                    {
                        return new VisitorIssuer(checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer * (config as FactoryIssuer)._RulesIssuer._PrototypeIssuer));
                    }
                }
                else if (config.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(checked(PrintStrategy()._ParamIssuer.m_ErrorIssuer * (config as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer));
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((ulong)checked(ConcatStrategy()._RulesIssuer._PrototypeIssuer * (config as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Divides this value by the operand. For integer fields the quotient truncates toward
            /// zero, so 17 / 5 gives 3. A zero divisor throws DivideByZeroException whether or not
            /// the code runs checked.
            /// </summary>
            public override CollectionContainerMessage VisitStrategy(CollectionContainerMessage param)
            {
                if (param.OrderCollection())
                {
                    param = param.InterruptCollection();
                }
                if (param.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer / (param as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer / (param as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (param.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer / (param as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer / (param as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Reversed division: the operand is the dividend. With this value 17 and operand 5,
            /// the result is 5 / 17 = 0 for integer fields, and this value being zero raises
            /// DivideByZeroException.
            /// </summary>
            public CollectionContainerMessage CheckVal(CollectionContainerMessage v)
            {
                if (v.OrderCollection())
                {
                    v = v.InterruptCollection();
                }
                if (v.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((v as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer / PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer((v as FactoryIssuer)._RulesIssuer.consumerIssuer / ConcatStrategy()._RulesIssuer.consumerIssuer);
                    }
                }
                else if (v.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((v as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer / PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((v as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer / ConcatStrategy()._RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Division over the second field pair with this value as the dividend. No checked
            /// block is used here, and a zero divisor in the operand still throws
            /// DivideByZeroException for integer fields.
            /// </summary>
            public override CollectionContainerMessage RegisterStrategy(CollectionContainerMessage setup)
            {
                if (setup.OrderCollection())
                {
                    setup = setup.InterruptCollection();
                }
                if (setup.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ErrorIssuer / (setup as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer._PrototypeIssuer / (setup as FactoryIssuer)._RulesIssuer._PrototypeIssuer);
                    }
                }
                else if (setup.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ErrorIssuer / (setup as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // The quotient is converted to ulong after the division, outside any checked
                // expression.
                return new VisitorIssuer((ulong)(ConcatStrategy()._RulesIssuer._PrototypeIssuer / (setup as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }

            /// <summary>
            /// Reversed division over the second field pair: the operand's m_ErrorIssuer or
            /// _PrototypeIssuer divided by this value's, so this value being zero is what throws.
            /// </summary>
            public CollectionContainerMessage StopVal(CollectionContainerMessage task)
            {
                if (task.OrderCollection())
                {
                    task = task.InterruptCollection();
                }
                if (task.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((task as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer / PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer((task as FactoryIssuer)._RulesIssuer._PrototypeIssuer / ConcatStrategy()._RulesIssuer._PrototypeIssuer);
                    }
                }
                else if (task.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((task as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer / PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((ulong)((task as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer / ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Remainder of this value divided by the operand. For integer fields, 17 % 5 gives 2,
            /// the result takes the sign of the dividend, and a zero operand throws
            /// DivideByZeroException.
            /// </summary>
            public override CollectionContainerMessage NewStrategy(CollectionContainerMessage setup)
            {
                if (setup.OrderCollection())
                {
                    setup = setup.InterruptCollection();
                }
                if (setup.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer % (setup as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer % (setup as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (setup.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer % (setup as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer % (setup as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Reversed remainder with the operand as dividend. With this value 17 and operand 5, 5
            /// % 17 gives 5, since a smaller dividend is returned unchanged.
            /// </summary>
            public CollectionContainerMessage InstantiateVal(CollectionContainerMessage info)
            {
                if (info.OrderCollection())
                {
                    info = info.InterruptCollection();
                }
                if (info.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((info as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer % PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer((info as FactoryIssuer)._RulesIssuer.consumerIssuer % ConcatStrategy()._RulesIssuer.consumerIssuer);
                    }
                }
                else if (info.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((info as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer % PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((info as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer % ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Remainder over the second field pair (m_ErrorIssuer / _PrototypeIssuer), with this
            /// value as the dividend.
            /// </summary>
            public override CollectionContainerMessage LoginStrategy(CollectionContainerMessage last)
            {
                if (last.OrderCollection())
                {
                    last = last.InterruptCollection();
                }
                if (last.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ErrorIssuer % (last as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer._PrototypeIssuer % (last as FactoryIssuer)._RulesIssuer._PrototypeIssuer);
                    }
                }
                else if (last.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ErrorIssuer % (last as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // The remainder is computed first and then cast to ulong; the cast is not inside a
                // checked block.
                return new VisitorIssuer((ulong)(ConcatStrategy()._RulesIssuer._PrototypeIssuer % (last as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Reversed remainder over the second field pair: the operand's field modulo this
            /// value's, so a zero in this value throws.
            /// </summary>
            public CollectionContainerMessage PopVal(CollectionContainerMessage spec)
            {
                if (spec.OrderCollection())
                {
                    spec = spec.InterruptCollection();
                }
                if (spec.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((spec as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer % PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer((spec as FactoryIssuer)._RulesIssuer._PrototypeIssuer % ConcatStrategy()._RulesIssuer._PrototypeIssuer);
                    }
                }
                else if (spec.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer((spec as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ErrorIssuer % PrintStrategy()._ParamIssuer.m_ErrorIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                return new VisitorIssuer((ulong)((spec as VisitorIssuer).ConcatStrategy()._RulesIssuer._PrototypeIssuer % ConcatStrategy()._RulesIssuer._PrototypeIssuer));
            }
            /// <summary>
            /// Bitwise AND of m_ItemIssuer or consumerIssuer. Each result bit is set only where
            /// both inputs have it, so 12 &amp; 10 gives 8. Because AND cannot overflow, no checked
            /// form is needed.
            /// </summary>
            public override CollectionContainerMessage RateStrategy(CollectionContainerMessage ident)
            {
                if (ident.OrderCollection())
                {
                    ident = ident.InterruptCollection();
                }
                if (ident.QueryVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer & (ident as FactoryIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                    else
                    {
                        return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer & (ident as FactoryIssuer)._RulesIssuer.consumerIssuer);
                    }
                }
                else if (ident.InsertVal())
                {
                    if (IntPtr.Size == 8)
                    {
                        return new VisitorIssuer(PrintStrategy()._ParamIssuer.m_ItemIssuer & (ident as VisitorIssuer).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    }
                }
                else
                {
                    throw new AnnotationIssuer();
                }
                // Fallback for a VisitorIssuer operand outside a 64-bit process, ANDing the two
                // consumerIssuer values read through ConcatStrategy().
                return new VisitorIssuer(ConcatStrategy()._RulesIssuer.consumerIssuer & (ident as VisitorIssuer).ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
        }
    }
}
