/*
 * Represents a tagged 32-bit integer value. managerIssuer names the kind (T_I1, T_U4, T_BOOLEAN,
 * T_CHAR and so on) and _RulesIssuer holds the payload, with the int-taking constructors writing
 * consumerIssuer and the uint-taking ones writing _PrototypeIssuer. ListCollection turns the
 * payload into a boxed CLR value, either of a requested type or of the type the tag implies. The
 * conversion methods build new FactoryIssuer, AnnotationContainerDic, InvocationComparatorConsumer
 * or VisitorIssuer values, some of them through checked narrowing casts. The arithmetic methods
 * first dereference a reference operand, then compute directly when the other operand is a
 * FactoryIssuer and otherwise hand the work to VisitorIssuer.
 */
using System;

namespace PrintConductor.Dictionaries {
    partial class FacadeIssuer {
        partial class FactoryIssuer : PoolIssuer {
            /// <summary>
            /// Payload storage: constructors write consumerIssuer for int inputs and
            /// _PrototypeIssuer for uint inputs, and the readers pick a field from managerIssuer or
            /// from the requested type.
            /// </summary>
            public ProxyIssuer _RulesIssuer;
            /// <summary>
            /// Kind tag for the payload; ComputeCollection, ListCollection and CustomizeStrategy
            /// branch on it to decide which field of _RulesIssuer to read.
            /// </summary>
            public BridgeException managerIssuer;

            /// <summary>
            /// Overwrites this value's payload and tag with those of another value. The cast throws
            /// InvalidCastException when ident is not a FactoryIssuer, and resolverIssuer is left
            /// unchanged.
            /// </summary>
            internal override void StartCollection (CollectionContainerMessage ident) {
                _RulesIssuer = ((FactoryIssuer)ident)._RulesIssuer;
                managerIssuer = ((FactoryIssuer)ident).managerIssuer;
            }

            /// <summary>
            /// Assignment for this kind of value is the same as StartCollection.
            /// </summary>
            internal override void InvokeCollection (CollectionContainerMessage key) {
                StartCollection (key);
            }

            /// <summary>
            /// Boolean form: true is stored as 1 and false as 0 in consumerIssuer, which is the
            /// field ComputeCollection reads for the T_BOOLEAN tag, so true reads back as non-zero.
            /// </summary>
            public FactoryIssuer (bool skipkey) {
                resolverIssuer = ApplyKind.Reference;
                if (skipkey) {
                    _RulesIssuer.consumerIssuer = 1;
                } else {
                    _RulesIssuer.consumerIssuer = 0;
                }

                managerIssuer = BridgeException.T_BOOLEAN;
            }

            /// <summary>
            /// Copy constructor used by PopStrategy; it copies resolverIssuer, managerIssuer and
            /// the consumerIssuer payload field.
            /// </summary>
            public FactoryIssuer (FactoryIssuer instance) {
                resolverIssuer = instance.resolverIssuer;
                _RulesIssuer.consumerIssuer = instance._RulesIssuer.consumerIssuer;
                managerIssuer = instance.managerIssuer;
            }

            public override PoolIssuer PopStrategy() {
                return new FactoryIssuer (this);
            }

            /// <summary>
            /// Plain int constructor tagged T_I4; this is why CountCollection, CustomizeStrategy
            /// and the signed arithmetic methods return T_I4 values whatever the operands' tags
            /// were.
            /// </summary>
            public FactoryIssuer (int removeITEMAt) {
                resolverIssuer = ApplyKind.Reference;
                _RulesIssuer.consumerIssuer = removeITEMAt;
                managerIssuer = BridgeException.T_I4;
            }

            /// <summary>
            /// Plain uint constructor tagged T_U4; CreateStrategy and CallStrategy use it for their
            /// unsigned results.
            /// </summary>
            public FactoryIssuer (uint indexOf_init) {
                resolverIssuer = ApplyKind.Reference;
                _RulesIssuer._PrototypeIssuer = indexOf_init;
                managerIssuer = BridgeException.T_U4;
            }

            /// <summary>
            /// Keeps an int payload under a tag the caller chooses; for example, FlushCollection
            /// stores the sbyte field widened to int under T_I1.
            /// </summary>
            public FactoryIssuer (int param, BridgeException selection) {
                resolverIssuer = ApplyKind.Reference;
                _RulesIssuer.consumerIssuer = param;
                managerIssuer = selection;
            }

            /// <summary>
            /// Keeps a uint payload under a tag the caller chooses, as RevertCollection and
            /// TestStrategy do for the byte and ushort fields.
            /// </summary>
            public FactoryIssuer (uint startspec, BridgeException visitor) {
                resolverIssuer = ApplyKind.Reference;
                _RulesIssuer._PrototypeIssuer = startspec;
                managerIssuer = visitor;
            }

            /// <summary>
            /// Zero test: signed, boolean and char tags look at consumerIssuer, and every other tag
            /// looks at _PrototypeIssuer. For example, a T_I4 holding 0 gives true and a T_U4
            /// holding 3 gives false.
            /// </summary>
            public override bool ComputeCollection() {
                switch (managerIssuer) {
                    case BridgeException.T_I1:
                    case BridgeException.T_I2:
                    case BridgeException.T_I4:
                    case BridgeException.T_I8:
                    case BridgeException.T_BOOLEAN:
                    case BridgeException.T_CHAR:
                        return _RulesIssuer.consumerIssuer == 0;
                }

                return _RulesIssuer._PrototypeIssuer == 0;
            }

            /// <summary>
            /// Truth value of the payload: true when it is non-zero.
            /// </summary>
            public override bool IncludeCollection() {
                return !ComputeCollection();
            }

            /// <summary>
            /// Converts to the kind named by spec by dispatching to the matching single-kind
            /// converter. T_INTPTR returns a plain copy, and any other tag, including T_I8 and
            /// T_U8, throws.
            /// </summary>
            public override CollectionContainerMessage RemoveCollection (BridgeException spec) {
                switch (spec) {
                    case BridgeException.T_I1:
                        return FlushCollection();
                    case BridgeException.T_U1:
                        return RevertCollection();
                    case BridgeException.T_I2:
                        return ValidateStrategy();
                    case BridgeException.T_U2:
                        return TestStrategy();
                    case BridgeException.T_I4:
                        return ConcatStrategy();
                    case BridgeException.T_U4:
                        return ForgotStrategy();
                    case BridgeException.T_BOOLEAN:
                        return CountCollection();
                    case BridgeException.T_CHAR:
                        return InterruptVal();
                    case BridgeException.T_INTPTR:
                        return PopStrategy();
                    default:
                        throw new Exception ("truncation not supported");
                }
            }

            /// <summary>
            /// Produces a boxed CLR value. A by-ref type is first replaced by its element type
            /// (int&amp; becomes int), and a concrete target type then picks the field and the
            /// conversion. A null target or object falls through to the tag-based switch below.
            /// </summary>
            internal override object ListCollection (Type init) {
                if (init != null && init.IsByRef) {
                    init = init.GetElementType();
                }

                if (init != null && init != typeof (object)) {
                    if (init == typeof (int)) {
                        return _RulesIssuer.consumerIssuer;
                    }

                    if (init == typeof (uint)) {
                        return _RulesIssuer._PrototypeIssuer;
                    }

                    if (init == typeof (short)) {
                        return _RulesIssuer._ProducerIssuer;
                    }

                    if (init == typeof (ushort)) {
                        return _RulesIssuer.readerIssuer;
                    }

                    if (init == typeof (byte)) {
                        return _RulesIssuer.m_SystemIssuer;
                    }

                    if (init == typeof (sbyte)) {
                        return _RulesIssuer.stubIssuer;
                    }

                    // Booleans are read through the zero test, so a payload of 5 yields true.
                    if (init == typeof (bool)) {
                        return !ComputeCollection();
                    }

                    if (init == typeof (long)) {
                        return Convert.ToInt64 (_RulesIssuer.consumerIssuer);
                    }

                    if (init == typeof (ulong)) {
                        return Convert.ToUInt64 (_RulesIssuer._PrototypeIssuer);
                    }

                    // The char cast maps the numeric payload to a character, e.g. 65 gives 'A'.
                    if (init == typeof (char)) {
                        return (char)_RulesIssuer.consumerIssuer;
                    }

                    if (init == typeof (IntPtr)) {
                        return new IntPtr (_RulesIssuer.consumerIssuer);
                    }

                    if (init == typeof (UIntPtr)) {
                        return new UIntPtr (_RulesIssuer._PrototypeIssuer);
                    }

                    // Enum targets are built by ResetVal from the field that matches the enum's
                    // underlying type.
                    if (init.IsEnum) {
                        return ResetVal (init);
                    }

                    // Any other requested type, such as string or double, is not handled and
                    // throws AnnotationIssuer.
                    throw new AnnotationIssuer();
                }

                // With no concrete target, the tag picks the result type: T_U2 returns
                // readerIssuer, T_I8 widens consumerIssuer to long, and tags not listed here
                // return consumerIssuer.
                switch (managerIssuer) {
                    case BridgeException.T_I1:
                        return _RulesIssuer.stubIssuer;
                    case BridgeException.T_U1:
                        return _RulesIssuer.m_SystemIssuer;
                    case BridgeException.T_I2:
                        return _RulesIssuer._ProducerIssuer;
                    case BridgeException.T_U2:
                        return _RulesIssuer.readerIssuer;
                    case BridgeException.T_I4:
                        return _RulesIssuer.consumerIssuer;
                    case BridgeException.T_U4:
                        return _RulesIssuer._PrototypeIssuer;
                    case BridgeException.T_I8:
                        return Convert.ToInt64 (_RulesIssuer.consumerIssuer);
                    case BridgeException.T_U8:
                        return Convert.ToUInt64 (_RulesIssuer._PrototypeIssuer);
                    case BridgeException.T_BOOLEAN:
                        return IncludeCollection();
                    case BridgeException.T_CHAR:
                        return (char)_RulesIssuer.consumerIssuer;
                    default:
                        return _RulesIssuer.consumerIssuer;
                }
            }

            /// <summary>
            /// Creates a value of the enum type task through Enum.ToObject, reading the payload
            /// field that matches its underlying type; an enum with underlying type byte, for
            /// example, reads m_SystemIssuer. Underlying types not listed fall back to
            /// consumerIssuer.
            /// </summary>
            internal object ResetVal (Type task) {
                var type = Enum.GetUnderlyingType (task);

                if (type == typeof (int)) {
                    return Enum.ToObject (task, _RulesIssuer.consumerIssuer);
                }

                if (type == typeof (uint)) {
                    return Enum.ToObject (task, _RulesIssuer._PrototypeIssuer);
                }

                if (type == typeof (short)) {
                    return Enum.ToObject (task, _RulesIssuer._ProducerIssuer);
                }

                if (type == typeof (ushort)) {
                    return Enum.ToObject (task, _RulesIssuer.readerIssuer);
                }

                if (type == typeof (byte)) {
                    return Enum.ToObject (task, _RulesIssuer.m_SystemIssuer);
                }

                if (type == typeof (sbyte)) {
                    return Enum.ToObject (task, _RulesIssuer.stubIssuer);
                }

                if (type == typeof (long)) {
                    return Enum.ToObject (task, Convert.ToInt64 (_RulesIssuer.consumerIssuer));
                }

                if (type == typeof (ulong)) {
                    return Enum.ToObject (task, Convert.ToUInt64 (_RulesIssuer._PrototypeIssuer));
                }

                if (type == typeof (char)) {
                    return Enum.ToObject (task, (ushort)_RulesIssuer.consumerIssuer);
                }

                return Enum.ToObject (task, _RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Normalizes to 0 or 1, with 1 for any non-zero payload; the int constructor tags the
            /// result T_I4.
            /// </summary>
            public override FactoryIssuer CountCollection() {
                return new FactoryIssuer (ComputeCollection() ? 0 : 1);
            }

            internal override bool ResetCollection() {
                return IncludeCollection();
            }

            /// <summary>
            /// FlushCollection through ForgotStrategy each put the field that belongs to the target
            /// kind into a new value under that kind's tag. No checked conversion is involved,
            /// unlike PostStrategy and the converters after it.
            /// </summary>
            public override FactoryIssuer FlushCollection() {
                return new FactoryIssuer ((int)_RulesIssuer.stubIssuer, BridgeException.T_I1);
            }

            /// <summary>
            /// The char conversion keeps consumerIssuer unchanged and re-tags it T_CHAR.
            /// </summary>
            public FactoryIssuer InterruptVal() {
                return new FactoryIssuer (_RulesIssuer.consumerIssuer, BridgeException.T_CHAR);
            }

            public override FactoryIssuer RevertCollection() {
                return new FactoryIssuer ((uint)_RulesIssuer.m_SystemIssuer, BridgeException.T_U1);
            }

            public override FactoryIssuer ValidateStrategy() {
                return new FactoryIssuer ((int)_RulesIssuer._ProducerIssuer, BridgeException.T_I2);
            }

            public override FactoryIssuer TestStrategy() {
                return new FactoryIssuer ((uint)_RulesIssuer.readerIssuer, BridgeException.T_U2);
            }

            public override FactoryIssuer ConcatStrategy() {
                return new FactoryIssuer (_RulesIssuer.consumerIssuer, BridgeException.T_I4);
            }

            public override FactoryIssuer ForgotStrategy() {
                return new FactoryIssuer (_RulesIssuer._PrototypeIssuer, BridgeException.T_U4);
            }

            /// <summary>
            /// 64-bit results move into an AnnotationContainerDic; the long cast sign-extends, so
            /// -1 stays -1.
            /// </summary>
            public override AnnotationContainerDic PrintStrategy() {
                return new AnnotationContainerDic ((long) _RulesIssuer.consumerIssuer, BridgeException.T_I8);
            }

            /// <summary>
            /// Widens the unsigned field to ulong under the T_U8 tag.
            /// </summary>
            public override AnnotationContainerDic EnableStrategy() {
                return new AnnotationContainerDic ((ulong)_RulesIssuer._PrototypeIssuer, BridgeException.T_U8);
            }

            /// <summary>
            /// AddStrategy through CancelStrategy are aliases that forward to the converters above,
            /// one for each signed and unsigned width.
            /// </summary>
            public override FactoryIssuer AddStrategy() {
                return FlushCollection();
            }

            public override FactoryIssuer PrepareStrategy() {
                return ValidateStrategy();
            }

            public override FactoryIssuer ChangeStrategy() {
                return ConcatStrategy();
            }

            public override AnnotationContainerDic VerifyStrategy() {
                return PrintStrategy();
            }

            public override FactoryIssuer UpdateStrategy() {
                return RevertCollection();
            }

            public override FactoryIssuer InitStrategy() {
                return TestStrategy();
            }

            public override FactoryIssuer CalculateStrategy() {
                return ForgotStrategy();
            }

            public override AnnotationContainerDic CancelStrategy() {
                return EnableStrategy();
            }

            /// <summary>
            /// PostStrategy through MoveStrategy check the range while narrowing. The checked cast
            /// throws OverflowException when the value does not fit: consumerIssuer 200 fails the
            /// sbyte cast, while 100 passes and is stored under T_I1.
            /// </summary>
            public override FactoryIssuer PostStrategy() {
                return new FactoryIssuer (checked ((sbyte)_RulesIssuer.consumerIssuer), BridgeException.T_I1);
            }

            public override FactoryIssuer SortStrategy() {
                return new FactoryIssuer (checked ((sbyte)_RulesIssuer._PrototypeIssuer), BridgeException.T_I1);
            }

            public override FactoryIssuer PatchStrategy() {
                return new FactoryIssuer (checked ((short)_RulesIssuer.consumerIssuer), BridgeException.T_I2);
            }

            public override FactoryIssuer SearchStrategy() {
                return new FactoryIssuer (checked ((short)_RulesIssuer._PrototypeIssuer), BridgeException.T_I2);
            }

            public override FactoryIssuer DefineStrategy() {
                return new FactoryIssuer (_RulesIssuer.consumerIssuer, BridgeException.T_I4);
            }

            /// <summary>
            /// A uint above int.MaxValue, such as 3000000000, throws here instead of becoming a
            /// negative int.
            /// </summary>
            public override FactoryIssuer CloneStrategy() {
                return new FactoryIssuer (checked ((int)_RulesIssuer._PrototypeIssuer), BridgeException.T_I4);
            }

            public override AnnotationContainerDic FindStrategy() {
                return new AnnotationContainerDic ((long)_RulesIssuer.consumerIssuer, BridgeException.T_I8);
            }

            public override AnnotationContainerDic SelectStrategy() {
                return new AnnotationContainerDic ((long)_RulesIssuer._PrototypeIssuer, BridgeException.T_I8);
            }

            /// <summary>
            /// Checks the byte range before storing the value as an int under T_U1: -1 or 256
            /// throws, while 255 is kept.
            /// </summary>
            public override FactoryIssuer ReflectStrategy() {
                return new FactoryIssuer ((int)checked ((byte)_RulesIssuer.consumerIssuer), BridgeException.T_U1);
            }

            public override FactoryIssuer MapStrategy() {
                return new FactoryIssuer ((int)checked ((byte)_RulesIssuer._PrototypeIssuer), BridgeException.T_U1);
            }

            public override FactoryIssuer LogoutStrategy() {
                return new FactoryIssuer ((int)checked ((ushort)_RulesIssuer.consumerIssuer), BridgeException.T_U2);
            }

            public override FactoryIssuer GetStrategy() {
                return new FactoryIssuer ((int)checked ((ushort)_RulesIssuer._PrototypeIssuer), BridgeException.T_U2);
            }

            /// <summary>
            /// A negative consumerIssuer throws; zero and positive values become a uint under T_U4.
            /// </summary>
            public override FactoryIssuer ConnectStrategy() {
                return new FactoryIssuer (checked ((uint)_RulesIssuer.consumerIssuer), BridgeException.T_U4);
            }

            public override FactoryIssuer ExcludeStrategy() {
                return new FactoryIssuer (_RulesIssuer._PrototypeIssuer, BridgeException.T_U4);
            }

            /// <summary>
            /// The checked ulong conversion makes a negative signed payload throw rather than
            /// become a large unsigned number.
            /// </summary>
            public override AnnotationContainerDic MoveStrategy() {
                return new AnnotationContainerDic (checked ((ulong)_RulesIssuer.consumerIssuer), BridgeException.T_U8);
            }

            public override AnnotationContainerDic RunStrategy() {
                return new AnnotationContainerDic ((ulong)_RulesIssuer._PrototypeIssuer, BridgeException.T_U8);
            }

            /// <summary>
            /// Float conversion is exact only up to 2^24, so 16777217 becomes 16777216. The double
            /// conversions below are exact for every 32-bit input.
            /// </summary>
            public override InvocationComparatorConsumer ViewStrategy() {
                return new InvocationComparatorConsumer(Convert.ToSingle (_RulesIssuer.consumerIssuer));
            }

            public override InvocationComparatorConsumer RestartStrategy() {
                return new InvocationComparatorConsumer (Convert.ToDouble (_RulesIssuer.consumerIssuer));
            }

            public override InvocationComparatorConsumer CompareStrategy() {
                return new InvocationComparatorConsumer (Convert.ToDouble (_RulesIssuer._PrototypeIssuer));
            }

            /// <summary>
            /// Builds a VisitorIssuer from the signed payload and picks the path by process
            /// bitness. On a 64-bit process (IntPtr.Size 8) the value comes from m_ItemIssuer of
            /// the T_I8 container; otherwise it is the T_I4 copy's consumerIssuer widened to long.
            /// </summary>
            public override VisitorIssuer CalcStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (VerifyStrategy()._ParamIssuer.m_ItemIssuer);
                }

                return new VisitorIssuer ((long)ChangeStrategy()._RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Unsigned counterpart of CalcStrategy: it reads m_ErrorIssuer of the T_U8 container
            /// on 64-bit processes and the T_U4 copy otherwise.
            /// </summary>
            public override VisitorIssuer PushStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (CancelStrategy()._ParamIssuer.m_ErrorIssuer);
                }

                return new VisitorIssuer ((ulong)CalculateStrategy()._RulesIssuer._PrototypeIssuer);
            }

            public override VisitorIssuer DisableStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (FindStrategy()._ParamIssuer.m_ItemIssuer);
                }

                return new VisitorIssuer ((long)DefineStrategy()._RulesIssuer.consumerIssuer);
            }

            /// <summary>
            /// Both paths throw OverflowException for a negative consumerIssuer, because
            /// MoveStrategy and ConnectStrategy are both checked.
            /// </summary>
            public override VisitorIssuer AssetStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (MoveStrategy()._ParamIssuer.m_ErrorIssuer);
                }

                return new VisitorIssuer ((ulong)ConnectStrategy()._RulesIssuer._PrototypeIssuer);
            }

            /// <summary>
            /// On a 32-bit process CloneStrategy throws for a _PrototypeIssuer above int.MaxValue,
            /// while the 64-bit path through SelectStrategy accepts it.
            /// </summary>
            public override VisitorIssuer QueryStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (SelectStrategy()._ParamIssuer.m_ItemIssuer);
                }

                return new VisitorIssuer ((long)CloneStrategy()._RulesIssuer.consumerIssuer);
            }

            public override VisitorIssuer InsertStrategy() {
                if (IntPtr.Size == 8) {
                    return new VisitorIssuer (RunStrategy()._ParamIssuer.m_ErrorIssuer);
                }

                return new VisitorIssuer ((ulong)ExcludeStrategy()._RulesIssuer._PrototypeIssuer);
            }

            /// <summary>
            /// Negation always returns a T_I4 value. Signed tags negate consumerIssuer, so 5 under
            /// T_I2 gives -5. Other tags negate _PrototypeIssuer through long and then narrow to
            /// int, so 7 gives -7.
            /// </summary>
            public override CollectionContainerMessage CustomizeStrategy() {
                switch (managerIssuer) {
                    case BridgeException.T_I1:
                    case BridgeException.T_I2:
                    case BridgeException.T_I4:
                    case BridgeException.T_BOOLEAN:
                    case BridgeException.T_CHAR:
                        return new FactoryIssuer (-(_RulesIssuer.consumerIssuer));
                }

                return new FactoryIssuer ((int)-(long)_RulesIssuer._PrototypeIssuer);
            }

            /// <summary>
            /// Addition. A reference operand is dereferenced first. Another FactoryIssuer
            /// (QueryVal) is added directly on consumerIssuer with no checked block, so 2 + 3 gives
            /// a T_I4 of 5. An operand accepted by InsertVal goes to VisitorIssuer.Add with this
            /// value as the argument, and anything else throws AnnotationIssuer.
            /// </summary>
            public override CollectionContainerMessage Add (CollectionContainerMessage param) {
                if (param.OrderCollection()) {
                    param = param.InterruptCollection();
                }

                if (param.QueryVal()) {
                    return new FactoryIssuer (_RulesIssuer.consumerIssuer + ((FactoryIssuer)param)._RulesIssuer.consumerIssuer);
                }

                if (!param.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)param).Add (this);
            }

            /// <summary>
            /// Same as Add, but the sum is checked, so int.MaxValue + 1 throws OverflowException.
            /// </summary>
            public override CollectionContainerMessage ResolveStrategy (CollectionContainerMessage setup) {
                if (setup.OrderCollection()) {
                    setup = setup.InterruptCollection();
                }

                if (setup.QueryVal()) {
                    return new FactoryIssuer (checked (_RulesIssuer.consumerIssuer + ((FactoryIssuer)setup)._RulesIssuer.consumerIssuer));
                }

                if (!setup.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)setup).ResolveStrategy (this);
            }

            /// <summary>
            /// Checked unsigned addition on _PrototypeIssuer with a T_U4 result; 4000000000 +
            /// 500000000 throws.
            /// </summary>
            public override CollectionContainerMessage CreateStrategy (CollectionContainerMessage asset) {
                if (asset.OrderCollection()) {
                    asset = asset.InterruptCollection();
                }

                if (asset.QueryVal()) {
                    return new FactoryIssuer (checked (_RulesIssuer._PrototypeIssuer + ((FactoryIssuer)asset)._RulesIssuer._PrototypeIssuer));
                }

                if (!asset.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)asset).CreateStrategy (this);
            }

            /// <summary>
            /// Subtraction on consumerIssuer without a checked block; operands that are not a
            /// FactoryIssuer go to VisitorIssuer.NewVal with this value passed in.
            /// </summary>
            public override CollectionContainerMessage PublishStrategy (CollectionContainerMessage reference) {
                if (reference.OrderCollection()) {
                    reference = reference.InterruptCollection();
                }

                if (reference.QueryVal()) {
                    return new FactoryIssuer (_RulesIssuer.consumerIssuer - ((FactoryIssuer)reference)._RulesIssuer.consumerIssuer);
                }

                if (!reference.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)reference).NewVal (this);
            }

            /// <summary>
            /// Checked signed subtraction, so int.MinValue - 1 throws; the fallback is
            /// VisitorIssuer.LoginVal.
            /// </summary>
            public override CollectionContainerMessage SetStrategy (CollectionContainerMessage value) {
                if (value.OrderCollection()) {
                    value = value.InterruptCollection();
                }

                if (value.QueryVal()) {
                    return new FactoryIssuer (checked (_RulesIssuer.consumerIssuer - ((FactoryIssuer)value)._RulesIssuer.consumerIssuer));
                }

                if (!value.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)value).LoginVal (this);
            }

            /// <summary>
            /// Checked unsigned subtraction: 3 - 5 throws OverflowException rather than wrapping
            /// around. The fallback is VisitorIssuer.RateVal.
            /// </summary>
            public override CollectionContainerMessage CallStrategy (CollectionContainerMessage first) {
                if (first.OrderCollection()) {
                    first = first.InterruptCollection();
                }

                if (first.QueryVal()) {
                    return new FactoryIssuer (checked (_RulesIssuer._PrototypeIssuer - ((FactoryIssuer)first)._RulesIssuer._PrototypeIssuer));
                }

                if (!first.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)first).RateVal (this);
            }

            /// <summary>
            /// Multiplication on consumerIssuer without a checked block, so 6 * 7 gives a T_I4 of
            /// 42; other accepted operands go to VisitorIssuer.DeleteStrategy.
            /// </summary>
            public override CollectionContainerMessage DeleteStrategy (CollectionContainerMessage def) {
                if (def.OrderCollection()) {
                    def = def.InterruptCollection();
                }

                if (def.QueryVal()) {
                    return new FactoryIssuer (_RulesIssuer.consumerIssuer * ((FactoryIssuer)def)._RulesIssuer.consumerIssuer);
                }

                if (!def.InsertVal()) {
                    throw new AnnotationIssuer();
                }

                return ((VisitorIssuer)def).DeleteStrategy (this);
            }
        }
    }
}
