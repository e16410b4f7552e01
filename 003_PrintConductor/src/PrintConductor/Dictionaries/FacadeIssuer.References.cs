/*
 * Implements reference values that stand for a storage location rather than a number.
 * CustomerIssuer compares references by m_PublisherIssuer and _ParamsIssuer, MockIssuer points at
 * one element of an AttrModelVisitor's _ThreadException array, and ParserIssuer wraps another
 * value together with a default conversion type. Reads such as ListCollection, DestroyCollection
 * and ResetCollection go through InterruptCollection, which follows the reference to the value it
 * currently holds. StartCollection either retargets the reference, when given one of the same
 * kind, or writes through it. Equality (SetupCollection) and inequality (ManageCollection) are
 * exact opposites and match only references of the same kind.
 */
using System;

namespace PrintConductor.Dictionaries {
    partial class FacadeIssuer {
        internal partial class CustomerIssuer : IteratorIssuer {
            /// <summary>
            /// Truth tests and ResetCollection act on the referenced value, not on the reference
            /// itself.
            /// </summary>
            internal override bool DestroyCollection() {
                return InterruptCollection().DestroyCollection ();
            }

            /// <summary>
            /// Two references are equal only when the other is also a CustomerIssuer reference with
            /// the same m_PublisherIssuer and _ParamsIssuer; a plain value never equals a
            /// reference.
            /// </summary>
            internal override bool SetupCollection (CollectionContainerMessage setup) {
                if (!setup.OrderCollection ()) {
                    return false;
                }

                if (!(setup is CustomerIssuer)) {
                    return false;
                }

                var i = (CustomerIssuer)setup;
                if (i.m_PublisherIssuer != m_PublisherIssuer) {
                    return false;
                }

                if (i._ParamsIssuer != _ParamsIssuer) {
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Exact negation of SetupCollection, so any operand that is not a reference compares
            /// unequal.
            /// </summary>
            internal override bool ManageCollection (CollectionContainerMessage first) {
                if (!first.OrderCollection ()) {
                    return true;
                }

                if (!(first is CustomerIssuer)) {
                    return true;
                }

                var i = (CustomerIssuer)first;
                if (i.m_PublisherIssuer != m_PublisherIssuer) {
                    return true;
                }

                if (i._ParamsIssuer != _ParamsIssuer) {
                    return true;
                }

                return false;
            }

            internal override bool ResetCollection() {
                return InterruptCollection().ResetCollection();
            }
        }

        /// <summary>
        /// Refers to slot exporterIssuer of queueIssuer._ThreadException; an index outside the
        /// array makes every access throw IndexOutOfRangeException.
        /// </summary>
        internal class MockIssuer : IteratorIssuer {
            private AttrModelVisitor queueIssuer;
            internal int exporterIssuer;

            public MockIssuer(int indexOf_item, AttrModelVisitor cust) {
                queueIssuer = cust;
                exporterIssuer = indexOf_item;
                resolverIssuer = ApplyKind.Assigned;
            }

            /// <summary>
            /// Given another slot reference, this one is retargeted to the same slot; given
            /// anything else, that value is stored into the slot.
            /// </summary>
            internal override void StartCollection (CollectionContainerMessage setup) {
                if (setup is MockIssuer) {
                    queueIssuer = ((MockIssuer)setup).queueIssuer;
                    exporterIssuer = ((MockIssuer)setup).exporterIssuer;
                } else {
                    ComputeStrategy(setup);
                }
            }

            /// <summary>
            /// Assignment always writes into the slot, even when the new value is itself a slot
            /// reference.
            /// </summary>
            internal override void InvokeCollection (CollectionContainerMessage ident) {
                ComputeStrategy (ident);
            }

            internal override void ComputeStrategy (CollectionContainerMessage i) {
                queueIssuer._ThreadException [exporterIssuer] = i;
            }

            /// <summary>
            /// An empty slot reads as null; otherwise the stored value is dereferenced and
            /// converted to asset.
            /// </summary>
            internal override object ListCollection (Type asset) {
                if (queueIssuer._ThreadException [exporterIssuer] == null) {
                    return null;
                }

                return InterruptCollection().ListCollection (asset);
            }

            /// <summary>
            /// Follows the chain: an empty slot yields a GetterIssuer wrapping null. Otherwise the
            /// stored value's own InterruptCollection runs, so a slot that holds another reference
            /// is resolved in turn.
            /// </summary>
            internal override CollectionContainerMessage InterruptCollection() {
                if (queueIssuer._ThreadException [exporterIssuer] == null) {
                    return new GetterIssuer ((object)null);
                }

                return queueIssuer._ThreadException [exporterIssuer].InterruptCollection();
            }

            internal override bool DestroyCollection() {
                return InterruptCollection().DestroyCollection ();
            }

            /// <summary>
            /// Two slot references are equal when their indexes and owning visitors match.
            /// </summary>
            internal override bool SetupCollection (CollectionContainerMessage init) {
                if (!init.OrderCollection ()) {
                    return false;
                }

                if (!(init is MockIssuer)) {
                    return false;
                }

                var w = (MockIssuer)init;
                return w.exporterIssuer == exporterIssuer && w.queueIssuer == queueIssuer;
            }

            internal override bool ManageCollection (CollectionContainerMessage i) {
                if (!i.OrderCollection ()) {
                    return true;
                }

                if (!(i is MockIssuer)) {
                    return true;
                }

                var w = (MockIssuer)i;
                return w.exporterIssuer != exporterIssuer || w.queueIssuer != queueIssuer;
            }

            internal override bool ResetCollection() {
                return InterruptCollection().ResetCollection();
            }
        }

        /// <summary>
        /// Wraps a target value together with a default Type; filterIssuer is used for conversion
        /// when the caller asks for no type or for object.
        /// </summary>
        internal class ParserIssuer : IteratorIssuer {
            private CollectionContainerMessage m_SerializerIssuer;
            private Type filterIssuer;

            public ParserIssuer(CollectionContainerMessage ident, Type token) {
                m_SerializerIssuer = ident;
                filterIssuer = token;
                resolverIssuer = ApplyKind.Assigned;
            }

            /// <summary>
            /// Another ParserIssuer replaces both fields; any other value is written into the
            /// current target through the target's StartCollection.
            /// </summary>
            internal override void StartCollection (CollectionContainerMessage reference) {
                if (reference is ParserIssuer) {
                    filterIssuer = ((ParserIssuer)reference).filterIssuer;
                    m_SerializerIssuer = ((ParserIssuer)reference).m_SerializerIssuer;
                } else {
                    m_SerializerIssuer.StartCollection (reference);
                }
            }

            internal override void InvokeCollection (CollectionContainerMessage task) {
                ComputeStrategy (task);
            }

            /// <summary>
            /// Unlike StartCollection, this rebinds the wrapper to task instead of writing into the
            /// old target.
            /// </summary>
            internal override void ComputeStrategy (CollectionContainerMessage task) {
                m_SerializerIssuer = task;
            }

            internal override object ListCollection (Type item) {
                if (m_SerializerIssuer == null) {
                    return null;
                }

                // For example, with filterIssuer set to int and item null, the target is asked for
                // an int.
                if (item == null || item == typeof(Object)) {
                    return m_SerializerIssuer.ListCollection (filterIssuer);
                }

                return m_SerializerIssuer.ListCollection (item);
            }

            internal override CollectionContainerMessage InterruptCollection() {
                if (m_SerializerIssuer == null) {
                    return new GetterIssuer ((object)null);
                }

                return m_SerializerIssuer.InterruptCollection();
            }

            internal override bool DestroyCollection() {
                return InterruptCollection().DestroyCollection ();
            }

            /// <summary>
            /// Equal when both are ParserIssuer with the same filterIssuer and either both targets
            /// are null or the targets are equal by their own SetupCollection.
            /// </summary>
            internal override bool SetupCollection (CollectionContainerMessage last) {
                if (!last.OrderCollection ()) {
                    return false;
                }

                if (!(last is ParserIssuer)) {
                    return false;
                }

                var s = (ParserIssuer)last;

                if (s.filterIssuer != filterIssuer) {
                    return false;
                }

                if (m_SerializerIssuer == null) {
                    return s.m_SerializerIssuer == null ? true : false;
                }

                if (s.m_SerializerIssuer == null) {
                    return false;
                }

                return m_SerializerIssuer.SetupCollection (s.m_SerializerIssuer);
            }

            /// <summary>
            /// Mirrors SetupCollection: a null target is unequal only to a non-null one, and two
            /// non-null targets defer to the target's ManageCollection.
            /// </summary>
            internal override bool ManageCollection (CollectionContainerMessage i) {
                if (!i.OrderCollection ()) {
                    return true;
                }

                if (!(i is ParserIssuer)) {
                    return true;
                }

                var s = (ParserIssuer)i;

                if (s.filterIssuer != filterIssuer) {
                    return true;
                }

                if (m_SerializerIssuer == null) {
                    return s.m_SerializerIssuer == null ? false : true;
                }

                if (s.m_SerializerIssuer == null) {
                    return true;
                }

                return m_SerializerIssuer.ManageCollection (s.m_SerializerIssuer);
            }

            internal override bool ResetCollection() {
                return InterruptCollection().ResetCollection();
            }
        }
    }
}
