/*
 * Gives the VisitorIssuer value kind its bitwise, shift, equality and ordering operations, and
 * defines reference kinds that stand for a container slot, an array element or a field. Each
 * binary operation first resolves an operand whose OrderCollection is true by calling
 * InterruptCollection. It then branches on QueryVal (read as FactoryIssuer) or InsertVal (read as
 * VisitorIssuer) and throws AnnotationIssuer for anything else. The number is read through
 * PrintStrategy()._ParamIssuer when IntPtr.Size is 8 and through the _RulesIssuer fields
 * otherwise, and every arithmetic result is a new VisitorIssuer. The reference kinds write through
 * ComputeStrategy and read back either by resolving the stored message or by wrapping the current
 * element or field value with PublishVal.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Reflection;

namespace PrintConductor.Dictionaries
{
    internal partial class FacadeIssuer
    {
        private partial class VisitorIssuer : PoolIssuer
        {
            /// <summary>
            /// Bitwise OR of this value with the operand, so 12 and 10 give 14 as a new
            /// VisitorIssuer. A reference operand is resolved first, so the OR sees its current
            /// contents. On 64-bit both sides come from _ParamIssuer.m_ItemIssuer; otherwise both
            /// come from _RulesIssuer.consumerIssuer, and the result is cast to long.
            /// </summary>
            public override CollectionContainerMessage CheckStrategy(CollectionContainerMessage first)
            {
                if (first.OrderCollection())
                {
                    first = first.InterruptCollection();
                }

                if (first.QueryVal())
                {
                    // Pointer size picks which stored field holds the number; a FactoryIssuer's
                    // 32-bit field is read straight from its _RulesIssuer without going through
                    // ConcatStrategy.
                    if (IntPtr.Size == 8)
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer | ((FactoryIssuer)first).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    else
                        return new VisitorIssuer(
                            (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer | ((FactoryIssuer)first)._RulesIssuer.consumerIssuer));
                }
                else if (first.InsertVal())
                {
                    // A VisitorIssuer operand in a 32-bit process has no return here, so control
                    // falls out of the if chain to the final return below.
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer | ((VisitorIssuer)first).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                }
                else
                    throw new AnnotationIssuer();

                // Reached only for a VisitorIssuer operand when IntPtr.Size is not 8, because
                // every other path has already returned or thrown.
                return new VisitorIssuer(
                    (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer | ((VisitorIssuer)first).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }

            /// <summary>
            /// Bitwise complement of this value alone, so no operand resolution or kind check is
            /// needed; complementing twice gives back the original number.
            /// </summary>
            public override CollectionContainerMessage StopStrategy()
            {
                if (IntPtr.Size == 8) 
                    return new VisitorIssuer(
                        ~this.PrintStrategy()._ParamIssuer.m_ItemIssuer);
                else
                    return new VisitorIssuer(
                        (long)~this.ConcatStrategy()._RulesIssuer.consumerIssuer);
            }
            /// <summary>
            /// Bitwise XOR with the same resolution and dispatch as CheckStrategy: 12 and 10 give
            /// 6, and a value XORed with an equal value gives 0.
            /// </summary>
            public override CollectionContainerMessage InstantiateStrategy(CollectionContainerMessage reference)
            {
                if (reference.OrderCollection())
                {
                    reference = reference.InterruptCollection();
                }

                if (reference.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer ^ ((FactoryIssuer)reference).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                    else
                        return new VisitorIssuer(
                            (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer ^ ((FactoryIssuer)reference)._RulesIssuer.consumerIssuer));
                }
                else if (reference.InsertVal())
                {
                    // Same fall-through as in CheckStrategy: the 32-bit VisitorIssuer case
                    // continues to the last return.
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer ^ ((VisitorIssuer)reference).PrintStrategy()._ParamIssuer.m_ItemIssuer);
                }
                else
                    throw new AnnotationIssuer();

                return new VisitorIssuer(
                    (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer ^ ((VisitorIssuer)reference).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Left shift of this value by the operand, so 3 shifted by 2 gives 12. For a
            /// FactoryIssuer the count comes from _RulesIssuer.consumerIssuer on either pointer
            /// size. For a VisitorIssuer on 64-bit it comes from _ParamIssuer.m_CallbackIssuer
            /// rather than m_ItemIssuer. C# masks a shift count to the left operand's width, so a
            /// count of 65 on a 64-bit value shifts by 1.
            /// </summary>
            public override CollectionContainerMessage OrderStrategy(CollectionContainerMessage instance)
            {
                if (instance.OrderCollection())
                {
                    instance = instance.InterruptCollection();
                }

                if (instance.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer << ((FactoryIssuer)instance)._RulesIssuer.consumerIssuer);
                    else
                        return new VisitorIssuer(
                            (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer << ((FactoryIssuer)instance)._RulesIssuer.consumerIssuer));
                }
                else if (instance.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer << ((VisitorIssuer)instance).PrintStrategy()._ParamIssuer.m_CallbackIssuer);
                }
                else
                    throw new AnnotationIssuer();

                // In the 32-bit VisitorIssuer case, both the shifted value and the count are read
                // as consumerIssuer.
                return new VisitorIssuer(
                    (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer << ((VisitorIssuer)instance).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Right shift of this value's m_ItemIssuer (consumerIssuer on 32-bit), with the count
            /// chosen as in OrderStrategy; 12 shifted right by 2 gives 3.
            /// </summary>
            public override CollectionContainerMessage CollectStrategy(CollectionContainerMessage operand)
            {
                if (operand.OrderCollection())
                {
                    operand = operand.InterruptCollection();
                }

                if (operand.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer >> ((FactoryIssuer)operand)._RulesIssuer.consumerIssuer);
                    else
                        return new VisitorIssuer(
                            (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer >> ((FactoryIssuer)operand)._RulesIssuer.consumerIssuer));
                }
                else if (operand.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ItemIssuer >> ((VisitorIssuer)operand).PrintStrategy()._ParamIssuer.m_CallbackIssuer);
                }
                else
                    throw new AnnotationIssuer();

                return new VisitorIssuer(
                    (long)(this.ConcatStrategy()._RulesIssuer.consumerIssuer >> ((VisitorIssuer)operand).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// A second right shift that differs from CollectStrategy only in the value being
            /// shifted: m_ErrorIssuer on 64-bit and _PrototypeIssuer on 32-bit, while the count
            /// fields stay the same. In C#, &gt;&gt; fills from the sign bit for signed types and
            /// with zeros for unsigned ones, so for a value with its top bit set the result depends
            /// on which of these fields is read.
            /// </summary>
            public override CollectionContainerMessage InvokeStrategy(CollectionContainerMessage i)
            {
                if (i.OrderCollection())
                {
                    i = i.InterruptCollection();
                }

                if (i.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ErrorIssuer >> ((FactoryIssuer)i)._RulesIssuer.consumerIssuer);
                    else
                        return new VisitorIssuer(
                            (long)(this.ConcatStrategy()._RulesIssuer._PrototypeIssuer >> ((FactoryIssuer)i)._RulesIssuer.consumerIssuer));
                }
                else if (i.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return new VisitorIssuer(
                            this.PrintStrategy()._ParamIssuer.m_ErrorIssuer >> ((VisitorIssuer)i).PrintStrategy()._ParamIssuer.m_CallbackIssuer);
                }
                else
                    throw new AnnotationIssuer();

                return new VisitorIssuer(
                    (long)(this.ConcatStrategy()._RulesIssuer._PrototypeIssuer >> ((VisitorIssuer)i).ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Reverses the operands: the given FactoryIssuer's _PrototypeIssuer is shifted right
            /// by this value's consumerIssuer. It reads through ConcatStrategy whatever the pointer
            /// size and does no resolution, so the argument must already be a concrete value.
            /// </summary>
            public CollectionContainerMessage OrderVal(FactoryIssuer first)
            {
                return new VisitorIssuer(
                    (long)(first._RulesIssuer._PrototypeIssuer >> this.ConcatStrategy()._RulesIssuer.consumerIssuer));
            }
            /// <summary>
            /// Also reversed: the argument's consumerIssuer is shifted right by this value's
            /// m_CallbackIssuer, read through PrintStrategy on any pointer size; 16 and 3 give 2.
            /// </summary>
            public CollectionContainerMessage CollectVal(FactoryIssuer init)
            {
                return new VisitorIssuer(
                    (long)(init._RulesIssuer.consumerIssuer >> this.PrintStrategy()._ParamIssuer.m_CallbackIssuer));
            }
            /// <summary>
            /// Left-shift counterpart of CollectVal, again with the argument as the shifted value:
            /// 1 and 4 give 16.
            /// </summary>
            public CollectionContainerMessage InvokeVal(FactoryIssuer info)
            {
                return new VisitorIssuer(
                    (long)(info._RulesIssuer.consumerIssuer << this.PrintStrategy()._ParamIssuer.m_CallbackIssuer));
            }
            /// <summary>
            /// The text comes from the m_RuleIssuer member, not from the pointer-size-dependent
            /// fields that the operators read.
            /// </summary>
            public override string ToString()
            {
                return m_RuleIssuer.ToString();
            }
            /// <summary>
            /// A VisitorIssuer is already a concrete value, so resolving it returns the same
            /// instance and code that resolves before reading gets it back unchanged.
            /// </summary>
            internal override CollectionContainerMessage InterruptCollection()
            {
                return this;
            }

            /// <summary>
            /// Always true for this kind; the equality tests below check this flag on the resolved
            /// operand before comparing numbers.
            /// </summary>
            internal override bool DestroyCollection()
            {
                return true;
            }

            /// <summary>
            /// Equality test. An operand whose AssetVal is true is unequal. A reference operand is
            /// asked instead, with this value as its argument, so the reference class's own rules
            /// decide. Anything else is resolved and compared by number only if it passes
            /// DestroyCollection and is of either numeric kind; every other case is false.
            /// </summary>
            internal override bool SetupCollection(CollectionContainerMessage task)
            {
                if (task.AssetVal())
                {
                    return false;
                }
                else if (task.OrderCollection())
                {
                    return (task as IteratorIssuer).SetupCollection(this);
                }
                else
                {
                    var inner_task = task.InterruptCollection();
                    if (inner_task.DestroyCollection())
                    {
                        if (inner_task.QueryVal())
                        {
                            if (IntPtr.Size == 8) 
                                return this.PrintStrategy()._ParamIssuer.m_ItemIssuer == ((FactoryIssuer)task).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                            else
                                return this.ConcatStrategy()._RulesIssuer.consumerIssuer == ((FactoryIssuer)task)._RulesIssuer.consumerIssuer;
                        }
                        if (inner_task.InsertVal())
                        {
                            if (IntPtr.Size == 8) 
                                return this.PrintStrategy()._ParamIssuer.m_ItemIssuer == ((VisitorIssuer)task).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                            else
                                return this.PrintStrategy()._ParamIssuer.m_ItemIssuer == ((VisitorIssuer)task).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                        }
                        return false;
                    }
                    return false;
                }
            }

            /// <summary>
            /// Inequality counterpart built the same way, comparing m_ErrorIssuer on 64-bit and
            /// _PrototypeIssuer on 32-bit with !=. It is not the plain negation of SetupCollection:
            /// when AssetVal is true, or when the resolved operand fails DestroyCollection or is of
            /// neither kind, it also returns false.
            /// </summary>
            internal override bool ManageCollection(CollectionContainerMessage first)
            {
                if (first.AssetVal())
                {
                    return false;
                }
                else if (first.OrderCollection())
                {
                    return (first as IteratorIssuer).ManageCollection(this);
                }
                else
                {
                    var inner_first = first.InterruptCollection();
                    if (inner_first.DestroyCollection())
                    {
                        if (inner_first.QueryVal())
                        {
                            if (IntPtr.Size == 8)
                                return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer != ((FactoryIssuer)first).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                            else
                                return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer != ((FactoryIssuer)first)._RulesIssuer._PrototypeIssuer;
                        }
                        if (inner_first.InsertVal())
                        {
                            if (IntPtr.Size == 8) 
                                return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer != ((VisitorIssuer)first).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                            else
                                return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer != ((VisitorIssuer)first).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                        }
                        return false;
                    }
                    return false;
                }
            }

            /// <summary>
            /// Greater-or-equal on m_ItemIssuer (consumerIssuer on 32-bit), so 7 against 7 is true.
            /// Like the arithmetic operators, it throws AnnotationIssuer for an operand of neither
            /// kind rather than returning false.
            /// </summary>
            public override bool FillStrategy(CollectionContainerMessage asset)
            {
                if (asset.OrderCollection())
                {
                    asset = asset.InterruptCollection();
                }

                if (asset.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer >= ((FactoryIssuer)asset).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer.consumerIssuer >= ((FactoryIssuer)asset)._RulesIssuer.consumerIssuer;
                }
                else if (asset.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer >= ((VisitorIssuer)asset).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                }
                else
                    throw new AnnotationIssuer();
                // Holds the 32-bit VisitorIssuer case, reached by falling out of the branch above.
                return this.ConcatStrategy()._RulesIssuer.consumerIssuer >= ((VisitorIssuer)asset).ConcatStrategy()._RulesIssuer.consumerIssuer;
            }

            /// <summary>
            /// Same greater-or-equal test as FillStrategy, but on m_ErrorIssuer (64-bit) or
            /// _PrototypeIssuer (32-bit); each ordering operator here comes in these two field
            /// variants.
            /// </summary>
            public override bool ListStrategy(CollectionContainerMessage spec)
            {
                if (spec.OrderCollection())
                {
                    spec = spec.InterruptCollection();
                }

                if (spec.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer >= ((FactoryIssuer)spec).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer >= ((FactoryIssuer)spec)._RulesIssuer._PrototypeIssuer;
                }
                else if (spec.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer >= ((VisitorIssuer)spec).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer >= ((VisitorIssuer)spec).ConcatStrategy()._RulesIssuer._PrototypeIssuer;
            }

            /// <summary>
            /// Strict greater-than on m_ItemIssuer or consumerIssuer: 7 against 5 is true, 5
            /// against 5 is false.
            /// </summary>
            public override bool SetupStrategy(CollectionContainerMessage first)
            {
                if (first.OrderCollection())
                {
                    first = first.InterruptCollection();
                }

                if (first.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer > ((FactoryIssuer)first).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer.consumerIssuer > ((FactoryIssuer)first)._RulesIssuer.consumerIssuer;
                }
                else if (first.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer > ((VisitorIssuer)first).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer.consumerIssuer > ((VisitorIssuer)first).ConcatStrategy()._RulesIssuer.consumerIssuer;
            }

            /// <summary>
            /// Strict greater-than on the m_ErrorIssuer or _PrototypeIssuer pair, the counterpart
            /// of SetupStrategy.
            /// </summary>
            public override bool ManageStrategy(CollectionContainerMessage spec)
            {
                if (spec.OrderCollection())
                {
                    spec = spec.InterruptCollection();
                }

                if (spec.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer > ((FactoryIssuer)spec).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer > ((FactoryIssuer)spec)._RulesIssuer._PrototypeIssuer;
                }
                else if (spec.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer > ((VisitorIssuer)spec).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer > ((VisitorIssuer)spec).ConcatStrategy()._RulesIssuer._PrototypeIssuer;
            }

            /// <summary>
            /// Less-or-equal on m_ItemIssuer or consumerIssuer: 5 against 7 and 7 against 7 are
            /// both true.
            /// </summary>
            public override bool ResetStrategy(CollectionContainerMessage def)
            {
                if (def.OrderCollection())
                {
                    def = def.InterruptCollection();
                }

                if (def.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer <= ((FactoryIssuer)def).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer.consumerIssuer <= ((FactoryIssuer)def)._RulesIssuer.consumerIssuer;
                }
                else if (def.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer <= ((VisitorIssuer)def).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer.consumerIssuer <= ((VisitorIssuer)def).ConcatStrategy()._RulesIssuer.consumerIssuer;
            }

            /// <summary>
            /// Less-or-equal on the m_ErrorIssuer or _PrototypeIssuer pair, the counterpart of
            /// ResetStrategy.
            /// </summary>
            public override bool InterruptStrategy(CollectionContainerMessage value)
            {
                if (value.OrderCollection())
                {
                    value = value.InterruptCollection();
                }

                if (value.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer <= ((FactoryIssuer)value).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer <= ((FactoryIssuer)value)._RulesIssuer._PrototypeIssuer;
                }
                else if (value.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer <= ((VisitorIssuer)value).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                }
                else
                    throw new AnnotationIssuer();

                // Final return for a 32-bit VisitorIssuer operand.
                return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer <= ((VisitorIssuer)value).ConcatStrategy()._RulesIssuer._PrototypeIssuer;
            }

            /// <summary>
            /// Strict less-than on m_ItemIssuer or consumerIssuer: 5 against 7 is true, 7 against 7
            /// is false.
            /// </summary>
            public override bool DestroyStrategy(CollectionContainerMessage v)
            {
                if (v.OrderCollection())
                {
                    v = v.InterruptCollection();
                }

                if (v.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer < ((FactoryIssuer)v).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer.consumerIssuer < ((FactoryIssuer)v)._RulesIssuer.consumerIssuer;
                }
                else if (v.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ItemIssuer < ((VisitorIssuer)v).PrintStrategy()._ParamIssuer.m_ItemIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer.consumerIssuer < ((VisitorIssuer)v).ConcatStrategy()._RulesIssuer.consumerIssuer;
            }

            /// <summary>
            /// Strict less-than on the m_ErrorIssuer or _PrototypeIssuer pair, the counterpart of
            /// DestroyStrategy.
            /// </summary>
            public override bool StartStrategy(CollectionContainerMessage first)
            {
                if (first.OrderCollection())
                {
                    first = first.InterruptCollection();
                }

                if (first.QueryVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer < ((FactoryIssuer)first).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                    else
                        return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer < ((FactoryIssuer)first)._RulesIssuer._PrototypeIssuer;
                }
                else if (first.InsertVal())
                {
                    if (IntPtr.Size == 8) 
                        return this.PrintStrategy()._ParamIssuer.m_ErrorIssuer < ((VisitorIssuer)first).PrintStrategy()._ParamIssuer.m_ErrorIssuer;
                }
                else
                    throw new AnnotationIssuer();
                return this.ConcatStrategy()._RulesIssuer._PrototypeIssuer < ((VisitorIssuer)first).ConcatStrategy()._RulesIssuer._PrototypeIssuer;
            }
        }

        /// <summary>
        /// Last-in, first-out holder of messages: ListVal pushes, SetupVal peeks, ManageVal pops
        /// and FillVal empties the list. It keeps the very instances pushed, with no resolution or
        /// copying.
        /// </summary>
        internal class DescriptorComparatorConsumer
        {
            /// <summary>
            /// The top of the stack is the last element, and insertion order is the only ordering
            /// kept.
            /// </summary>
            private List<CollectionContainerMessage> m_IdentifierIssuer = new List<CollectionContainerMessage>();
            public int count { get { return this.m_IdentifierIssuer.Count; } }
            public void FillVal()
            {
                this.m_IdentifierIssuer.Clear();
            }
            public void ListVal(CollectionContainerMessage ident)
            {
                this.m_IdentifierIssuer.Add(ident);
            }
            /// <summary>
            /// Peek: on an empty list the index is -1, and List&lt;T&gt; throws
            /// ArgumentOutOfRangeException.
            /// </summary>
            public CollectionContainerMessage SetupVal()
            {
                return this.m_IdentifierIssuer[this.m_IdentifierIssuer.Count - 1];
            }
            /// <summary>
            /// Pop: reads the top through SetupVal before removing it, so an empty list throws
            /// there, and the count check below runs only when an element exists.
            /// </summary>
            public CollectionContainerMessage ManageVal()
            {
                var ident = this.SetupVal();
                if (this.m_IdentifierIssuer.Count != 0)
                {
                    this.m_IdentifierIssuer.RemoveAt(this.m_IdentifierIssuer.Count - 1);
                }

                return ident;
            }
        }

        /// <summary>
        /// Base for messages that stand for a storage location rather than a value. OrderCollection
        /// is true here, and the operators above test it before calling InterruptCollection to read
        /// the current contents. Subclasses supply ComputeStrategy to write a message into the
        /// location and ReadStrategy for an IntPtr view.
        /// </summary>
        internal abstract class IteratorIssuer : FacadeIssuer.CollectionContainerMessage
        {
            /// <summary>
            /// All three subclasses in this file throw NotSupportedException from this method.
            /// </summary>
            internal abstract IntPtr ReadStrategy();
            internal abstract void ComputeStrategy(CollectionContainerMessage last);

            public IteratorIssuer()
            {
            }

            internal override bool OrderCollection()
            {
                return true;
            }

            internal override bool CollectCollection()
            {
                return true;
            }
        }

        /// <summary>
        /// A location made of an index into the _ContainerException list of an AttrModelVisitor.
        /// Reads and writes go through that list on each call, so two references with the same
        /// container and index see each other's writes.
        /// </summary>
        internal class ProccesorModelVisitor : IteratorIssuer
        {
            private AttrModelVisitor m_ServiceIssuer;
            internal int merchantIssuer;

            public ProccesorModelVisitor(int mean_i, AttrModelVisitor cont)
            {
                this.m_ServiceIssuer = cont;
                this.merchantIssuer = mean_i;
                // Sets the message kind to CALLSITE_IMPL, as the other reference classes here also
                // do.
                this.resolverIssuer = ApplyKind.CALLSITE_IMPL;
            }
            /// <summary>
            /// Assignment into this reference. Another reference of the same class is not copied as
            /// a value. Instead, this instance is rebound to the other's container and index, so
            /// both then name the same slot.
            /// </summary>
            internal override void StartCollection(CollectionContainerMessage ident)
            {
                if (ident is ProccesorModelVisitor)
                {
                    this.m_ServiceIssuer = ((ProccesorModelVisitor)ident).m_ServiceIssuer;
                    this.merchantIssuer = ((ProccesorModelVisitor)ident).merchantIssuer;
                    return;
                }

                // Looks up the entry at the same index in m_ProcIssuer.m_AttributeIssuer to read
                // its role flags.
                ContextIssuer parameter = this.m_ServiceIssuer.m_ProcIssuer.m_AttributeIssuer[this.merchantIssuer];

                // If the entry has any of the OutOf, RetVal or ref1VIssuer flags and the incoming
                // message is itself a reference, its current value is stored instead of the
                // reference. Otherwise the message is stored as given, which can leave a reference
                // of another class in the slot.
                if (ident is IteratorIssuer && (parameter.m_RoleIssuer & (tagRoleIssuer.OutOf | tagRoleIssuer.RetVal | tagRoleIssuer.ref1VIssuer)) > 0)
                {
                    var iter_ident = ident as IteratorIssuer;
                    var v = iter_ident.InterruptCollection();
                    ComputeStrategy(v);
                }
                else
                {
                    ComputeStrategy(ident);
                }
            }

            /// <summary>
            /// Writes without the rebinding rule of StartCollection, so even another reference of
            /// this class is stored in the slot as it is.
            /// </summary>
            internal override void InvokeCollection(CollectionContainerMessage info)
            {
                ComputeStrategy(info);
            }
            internal override IntPtr ReadStrategy()
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Replaces whatever message the slot held; the previous one is not consulted.
            /// </summary>
            internal override void ComputeStrategy(CollectionContainerMessage last)
            {
                this.m_ServiceIssuer._ContainerException[this.merchantIssuer] = last;
            }
            /// <summary>
            /// An empty slot converts to null without resolving; otherwise the resolved value does
            /// the conversion to type i.
            /// </summary>
            internal override object ListCollection(Type i)
            {
                if (this.m_ServiceIssuer._ContainerException[this.merchantIssuer] == null)
                {
                    return null;
                }

                return this.InterruptCollection().ListCollection(i);
            }

            /// <summary>
            /// A null slot reads as a new GetterIssuer around null. A filled slot is resolved in
            /// turn, so a chain of stored references ends at a value.
            /// </summary>
            internal override CollectionContainerMessage InterruptCollection()
            {
                if (this.m_ServiceIssuer._ContainerException[this.merchantIssuer] == null)
                {
                    return new GetterIssuer((object)null);
                }
                return this.m_ServiceIssuer._ContainerException[this.merchantIssuer].InterruptCollection();
            }

            /// <summary>
            /// Delegates to the resolved value, so an empty slot answers as a GetterIssuer of null
            /// does.
            /// </summary>
            internal override bool DestroyCollection()
            {
                return this.InterruptCollection().DestroyCollection();
            }

            /// <summary>
            /// Two slot references are equal when their indexes and owning containers match.
            /// Any operand that is not a reference of this kind is unequal.
            /// </summary>
            internal override bool SetupCollection(CollectionContainerMessage def)
            {
                if (def.OrderCollection())
                {
                    if (def is ProccesorModelVisitor)
                    {
                        var other = (ProccesorModelVisitor)def;
                        if (other.merchantIssuer != this.merchantIssuer)
                        {
                            return false;
                        }

                        if (other.m_ServiceIssuer != this.m_ServiceIssuer)
                        {
                            return false;
                        }

                        return true;
                    }
                    return false;
                }
                return false;
            }
            /// <summary>
            /// Exact negation of SetupCollection: true unless the operand is this same class with
            /// the same index and the same container instance.
            /// </summary>
            internal override bool ManageCollection(CollectionContainerMessage operand)
            {
                if (operand.OrderCollection())
                {
                    if (operand is ProccesorModelVisitor)
                    {
                        var other = (ProccesorModelVisitor)operand;
                        if (other.merchantIssuer != this.merchantIssuer)
                        {
                            return true;
                        }

                        if (other.m_ServiceIssuer != this.m_ServiceIssuer)
                        {
                            return true;
                        }

                        return false;
                    }
                    return true;
                }
                return true;
            }

            /// <summary>
            /// Answered by the resolved value, with an empty slot handled as in
            /// InterruptCollection.
            /// </summary>
            internal override bool ResetCollection()
            {
                return InterruptCollection().ResetCollection();
            }
        }

        /// <summary>
        /// A location made of one index into an Array held by reference; writes change that array
        /// instance, and anyone else holding the array sees them.
        /// </summary>
        internal class AccountIssuer : IteratorIssuer
        {
            private Array m_IndexerIssuer;
            internal int _DefinitionIssuer;
            public AccountIssuer(int def_Ptr, Array attr)
            {
                this.m_IndexerIssuer = attr;
                this._DefinitionIssuer = def_Ptr;
                this.resolverIssuer = ApplyKind.CALLSITE_IMPL;
            }
            internal override IntPtr ReadStrategy()
            {
                throw new NotSupportedException();
            }
            /// <summary>
            /// Same rebinding rule as ProccesorModelVisitor: a same-class operand makes this
            /// instance point at that operand's array and index, and anything else is written as a
            /// value.
            /// </summary>
            internal override void StartCollection(CollectionContainerMessage config)
            {
                if (config is AccountIssuer)
                {
                    this.m_IndexerIssuer = ((AccountIssuer)config).m_IndexerIssuer;
                    this._DefinitionIssuer = ((AccountIssuer)config)._DefinitionIssuer;
                    return;
                }

                this.ComputeStrategy(config);
            }

            internal override void InvokeCollection(CollectionContainerMessage param)
            {
                this.ComputeStrategy(param);
            }
            /// <summary>
            /// Converts the message to a plain object with ListCollection(null) and stores it with
            /// Array.SetValue. That call throws IndexOutOfRangeException for an index outside the
            /// array and InvalidCastException when the value does not fit the element type.
            /// </summary>
            internal override void ComputeStrategy(CollectionContainerMessage last)
            {
                this.m_IndexerIssuer.SetValue(last.ListCollection(null), this._DefinitionIssuer);
            }
            internal override object ListCollection(Type i)
            {
                return this.InterruptCollection().ListCollection(i);
            }

            /// <summary>
            /// Reads the element and wraps it with PublishVal using the array's declared element
            /// type rather than the stored object's runtime type; an object[] element holding 5 is
            /// wrapped with type object.
            /// </summary>
            internal override CollectionContainerMessage InterruptCollection()
            {
                Type type = this.m_IndexerIssuer.GetType().GetElementType();
                return CollectionContainerMessage.PublishVal(type, this.m_IndexerIssuer.GetValue(this._DefinitionIssuer));
            }
            internal override bool DestroyCollection()
            {
                return InterruptCollection().DestroyCollection();
            }
            /// <summary>
            /// Equal only to another AccountIssuer with the same index into the same array
            /// instance; arrays are compared by reference, so two arrays with equal contents still
            /// differ.
            /// </summary>
            internal override bool SetupCollection(CollectionContainerMessage def)
            {
                if (def.OrderCollection())
                {
                    if (def is AccountIssuer)
                    {
                        var other = (AccountIssuer)def;
                        if (other._DefinitionIssuer != this._DefinitionIssuer)
                        {
                            return false;
                        }

                        if (other.m_IndexerIssuer != this.m_IndexerIssuer)
                        {
                            return false;
                        }

                        return true;
                    }
                    return false;
                }
                return false;
            }
            /// <summary>
            /// Exact negation of SetupCollection for this class.
            /// </summary>
            internal override bool ManageCollection(CollectionContainerMessage operand)
            {
                if (operand.OrderCollection())
                {
                    if (operand is AccountIssuer)
                    {
                        var other = (AccountIssuer)operand;
                        if (other._DefinitionIssuer != this._DefinitionIssuer)
                        {
                            return true;
                        }

                        if (other.m_IndexerIssuer != this.m_IndexerIssuer)
                        {
                            return true;
                        }

                        return false;
                    }
                    return true;
                }
                return true;
            }

            internal override bool ResetCollection()
            {
                return InterruptCollection().ResetCollection();
            }
        }

        internal partial class CustomerIssuer : IteratorIssuer
        {
            /// <summary>
            /// The field that this reference reads and writes through reflection.
            /// </summary>
            internal System.Reflection.FieldInfo m_PublisherIssuer;
            /// <summary>
            /// The object that owns the field. It may itself be a message, which is then resolved
            /// to an object on every access rather than once.
            /// </summary>
            internal object _ParamsIssuer;
            public CustomerIssuer(System.Reflection.FieldInfo reference, object selection)
            {
                this.m_PublisherIssuer = reference;
                this._ParamsIssuer = selection;
                this.resolverIssuer = ApplyKind.CALLSITE_IMPL;
            }
            internal override IntPtr ReadStrategy()
            {
                throw new NotSupportedException();
            }
            /// <summary>
            /// When the target is a message, it is converted with ListCollection(null) at write
            /// time, so the field is set on whatever object the message holds at that moment. A
            /// non-message target, including null, is passed straight to FieldInfo.SetValue, where
            /// null works only for a static field.
            /// </summary>
            internal override void ComputeStrategy(CollectionContainerMessage asset)
            {
                if (this._ParamsIssuer != null && this._ParamsIssuer is CollectionContainerMessage)
                {
                    this.m_PublisherIssuer.SetValue(((CollectionContainerMessage)this._ParamsIssuer).ListCollection(null), asset.ListCollection(null));
                }
                else
                {
                    this.m_PublisherIssuer.SetValue(this._ParamsIssuer, asset.ListCollection(null));
                }
            }
            /// <summary>
            /// Same rebinding rule as the other reference classes: a same-class operand makes this
            /// instance share its field and target, and anything else is written into the field.
            /// </summary>
            internal override void StartCollection(CollectionContainerMessage ident)
            {
                if (ident is CustomerIssuer)
                {
                    this.m_PublisherIssuer = ((CustomerIssuer)ident).m_PublisherIssuer;
                    this._ParamsIssuer = ((CustomerIssuer)ident)._ParamsIssuer;
                    return;
                }
                this.ComputeStrategy(ident);
            }

            internal override void InvokeCollection(CollectionContainerMessage reference)
            {
                this.ComputeStrategy(reference);
            }
            internal override object ListCollection(Type v)
            {
                return InterruptCollection().ListCollection(v);
            }

            /// <summary>
            /// Reads the field from a target resolved the same way as in ComputeStrategy, and wraps
            /// the result with PublishVal using the field's declared type.
            /// </summary>
            internal override CollectionContainerMessage InterruptCollection()
            {
                if (this._ParamsIssuer != null && this._ParamsIssuer is CollectionContainerMessage)
                {
                    return CollectionContainerMessage.PublishVal(this.m_PublisherIssuer.FieldType, this.m_PublisherIssuer.GetValue(((CollectionContainerMessage)this._ParamsIssuer).ListCollection(null)));
                }

                return CollectionContainerMessage.PublishVal(this.m_PublisherIssuer.FieldType, this.m_PublisherIssuer.GetValue(this._ParamsIssuer));
            }
        }
    }
}
