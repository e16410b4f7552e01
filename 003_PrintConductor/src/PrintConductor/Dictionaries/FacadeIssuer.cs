/*
 * Holds a tagged numeric value and converts or combines it on request. PoolIssuer declares the
 * full set of conversions, arithmetic and comparisons, and AnnotationContainerDic implements the
 * conversion and arithmetic members that follow here for a value stored either in a signed long
 * slot (tag 7) or an unsigned ulong slot (tag 8) of _ParamIssuer. RemoveCollection and
 * ListCollection choose a conversion from a requested tag or CLR Type. Each conversion and
 * arithmetic method returns a new FactoryIssuer, AnnotationContainerDic,
 * InvocationComparatorConsumer or VisitorIssuer, and none of them changes the receiver. Arithmetic
 * methods first normalise the other operand through OrderCollection/InterruptCollection and
 * CustomizeVal, then cast it to AnnotationContainerDic to read its slot.
 */
using System;

#nullable disable
namespace PrintConductor.Dictionaries;

internal partial class FacadeIssuer
{
	/// <summary>
	/// Abstract contract for a numeric value: conversions that take no argument return a value of
	/// another kind, binary operations take the other operand as a CollectionContainerMessage, and
	/// the bool-returning members at the end answer a test against one operand.
	/// </summary>
	private abstract class PoolIssuer : CollectionContainerMessage
	{

		public abstract bool ComputeCollection();

		public abstract bool IncludeCollection();

		public abstract CollectionContainerMessage RemoveCollection(BridgeException key);

		public abstract FactoryIssuer CountCollection();

		public abstract FactoryIssuer FlushCollection();

		public abstract FactoryIssuer RevertCollection();

		public abstract FactoryIssuer ValidateStrategy();

		public abstract FactoryIssuer TestStrategy();

		public abstract FactoryIssuer ConcatStrategy();

		public abstract FactoryIssuer ForgotStrategy();

		public abstract AnnotationContainerDic PrintStrategy();

		public abstract AnnotationContainerDic EnableStrategy();

		public abstract FactoryIssuer AddStrategy();

		public abstract FactoryIssuer PrepareStrategy();

		public abstract FactoryIssuer ChangeStrategy();

		public abstract AnnotationContainerDic VerifyStrategy();

		public abstract FactoryIssuer UpdateStrategy();

		public abstract FactoryIssuer InitStrategy();

		public abstract FactoryIssuer CalculateStrategy();

		public abstract AnnotationContainerDic CancelStrategy();

		public abstract FactoryIssuer PostStrategy();

		public abstract FactoryIssuer SortStrategy();

		public abstract FactoryIssuer PatchStrategy();

		public abstract FactoryIssuer SearchStrategy();

		public abstract FactoryIssuer DefineStrategy();

		public abstract FactoryIssuer CloneStrategy();

		public abstract AnnotationContainerDic FindStrategy();

		public abstract AnnotationContainerDic SelectStrategy();

		public abstract FactoryIssuer ReflectStrategy();

		public abstract FactoryIssuer MapStrategy();

		public abstract FactoryIssuer LogoutStrategy();

		public abstract FactoryIssuer GetStrategy();

		public abstract FactoryIssuer ConnectStrategy();

		public abstract FactoryIssuer ExcludeStrategy();

		public abstract AnnotationContainerDic MoveStrategy();

		public abstract AnnotationContainerDic RunStrategy();

		public abstract InvocationComparatorConsumer ViewStrategy();

		public abstract InvocationComparatorConsumer RestartStrategy();

		public abstract InvocationComparatorConsumer CompareStrategy();

		public abstract VisitorIssuer CalcStrategy();

		public abstract VisitorIssuer PushStrategy();

		public abstract VisitorIssuer DisableStrategy();

		public abstract VisitorIssuer AssetStrategy();

		public abstract VisitorIssuer QueryStrategy();

		public abstract VisitorIssuer InsertStrategy();

		public abstract CollectionContainerMessage CustomizeStrategy();

		public abstract CollectionContainerMessage Add(CollectionContainerMessage spec);

		public abstract CollectionContainerMessage ResolveStrategy(CollectionContainerMessage last);

		public abstract CollectionContainerMessage CreateStrategy(CollectionContainerMessage info);

		public abstract CollectionContainerMessage PublishStrategy(CollectionContainerMessage instance);

		public abstract CollectionContainerMessage SetStrategy(CollectionContainerMessage config);

		public abstract CollectionContainerMessage CallStrategy(CollectionContainerMessage setup);

		public abstract CollectionContainerMessage DeleteStrategy(CollectionContainerMessage item);

		public abstract CollectionContainerMessage WriteStrategy(CollectionContainerMessage operand);

		public abstract CollectionContainerMessage AwakeStrategy(CollectionContainerMessage setup);

		public abstract CollectionContainerMessage VisitStrategy(CollectionContainerMessage asset);

		public abstract CollectionContainerMessage RegisterStrategy(CollectionContainerMessage ident);

		public abstract CollectionContainerMessage NewStrategy(CollectionContainerMessage init);

		public abstract CollectionContainerMessage LoginStrategy(CollectionContainerMessage last);

		public abstract CollectionContainerMessage RateStrategy(CollectionContainerMessage ident);

		public abstract CollectionContainerMessage CheckStrategy(CollectionContainerMessage config);

		public abstract CollectionContainerMessage StopStrategy();

		public abstract CollectionContainerMessage InstantiateStrategy(CollectionContainerMessage ident);

		public abstract PoolIssuer PopStrategy();

		public abstract CollectionContainerMessage OrderStrategy(CollectionContainerMessage setup);

		public abstract CollectionContainerMessage CollectStrategy(CollectionContainerMessage key);

		public abstract CollectionContainerMessage InvokeStrategy(CollectionContainerMessage res);

		public abstract bool FillStrategy(CollectionContainerMessage res);

		public abstract bool ListStrategy(CollectionContainerMessage first);

		public abstract bool SetupStrategy(CollectionContainerMessage init);

		public abstract bool ManageStrategy(CollectionContainerMessage setup);

		public abstract bool ResetStrategy(CollectionContainerMessage v);

		public abstract bool InterruptStrategy(CollectionContainerMessage v);

		public abstract bool DestroyStrategy(CollectionContainerMessage reference);

		public abstract bool StartStrategy(CollectionContainerMessage spec);

		/// <summary>
		/// Every subclass answers true here unless it overrides this again.
		/// </summary>
		internal override bool FillCollection()
		{
			return true;
		}
	}
	private partial class AnnotationContainerDic : PoolIssuer
	{
		/// <summary>
		/// Payload holder whose slots are read under different numeric views; ListCollection pairs
		/// tag 1 with the sbyte slot, 2 byte, 3 short, 4 ushort, 5 int, 6 uint, 7 long and 8 ulong.
		/// </summary>
		public InterceptorComparatorConsumer _ParamIssuer;

		/// <summary>
		/// Tag that tells which slot of _ParamIssuer is meaningful; the constructors here set only
		/// 7 or 8, or copy another instance's tag.
		/// </summary>
		public BridgeException _MessageIssuer;

		/// <summary>
		/// Overwrites this instance's payload and tag with those of info; resolverIssuer is not
		/// copied. The cast throws InvalidCastException when info is not an AnnotationContainerDic.
		/// </summary>
		internal override void StartCollection(CollectionContainerMessage info)
		{
			_ParamIssuer = ((AnnotationContainerDic)(object)info)._ParamIssuer;
			_MessageIssuer = ((AnnotationContainerDic)(object)info)._MessageIssuer;
		}

		internal override void InvokeCollection(CollectionContainerMessage init)
		{
			StartCollection(init);
		}

		/// <summary>
		/// Stores a signed 64-bit value under tag 7. resolverIssuer is set to 2 by every
		/// constructor that does not copy it.
		/// </summary>
		public AnnotationContainerDic(long init_max)
		{
			resolverIssuer = (ApplyKind)2;
			_ParamIssuer.m_ItemIssuer = init_max;
			_MessageIssuer = (BridgeException)7;
		}

		/// <summary>
		/// Copy constructor: copies resolverIssuer, the long slot and the tag, so the copy compares
		/// and converts like the source.
		/// </summary>
		public AnnotationContainerDic(AnnotationContainerDic v)
		{
			resolverIssuer = v.resolverIssuer;
			_ParamIssuer.m_ItemIssuer = v._ParamIssuer.m_ItemIssuer;
			_MessageIssuer = v._MessageIssuer;
		}

		/// <summary>
		/// Returns a fresh copy, so callers can mutate the result without touching this instance.
		/// </summary>
		public override PoolIssuer PopStrategy()
		{
			return new AnnotationContainerDic(this);
		}

		public AnnotationContainerDic(long spec, BridgeException visitor)
		{
			resolverIssuer = (ApplyKind)2;
			_ParamIssuer.m_ItemIssuer = spec;
			_MessageIssuer = visitor;
		}

		/// <summary>
		/// Stores an unsigned 64-bit value under tag 8, writing only the ulong slot.
		/// </summary>
		public AnnotationContainerDic(ulong instancecounter)
		{
			resolverIssuer = (ApplyKind)2;
			_ParamIssuer.m_ErrorIssuer = instancecounter;
			_MessageIssuer = (BridgeException)8;
		}

		public AnnotationContainerDic(ulong end_instance, BridgeException attr)
		{
			resolverIssuer = (ApplyKind)2;
			_ParamIssuer.m_ErrorIssuer = end_instance;
			_MessageIssuer = attr;
		}

		/// <summary>
		/// Zero test that reads the slot matching the tag: for new AnnotationContainerDic(0L) the
		/// tag is 7 and m_ItemIssuer is 0, so it returns true; every tag other than 7, including 8,
		/// tests the ulong slot.
		/// </summary>
		public override bool ComputeCollection()
		{
			if (_MessageIssuer == (BridgeException)7)
			{
				return _ParamIssuer.m_ItemIssuer == 0;
			}
			return _ParamIssuer.m_ErrorIssuer == 0;
		}

		public override bool IncludeCollection()
		{
			return !ComputeCollection();
		}

		/// <summary>
		/// Converts to the kind named by key: tags 1 to 6 build a FactoryIssuer from the matching
		/// narrow slot, 7 and 8 build a new AnnotationContainerDic, 11 yields the 0/1 truth value,
		/// 15 a char-like value and 16 an exact copy.
		/// </summary>
		public override CollectionContainerMessage RemoveCollection(BridgeException key)
		{
			BridgeException bridgeException = key;
			switch (bridgeException)
			{
			case (BridgeException)1:
				return FlushCollection();
			case (BridgeException)2:
				return RevertCollection();
			case (BridgeException)3:
				return ValidateStrategy();
			case (BridgeException)4:
				return TestStrategy();
			case (BridgeException)5:
				return ConcatStrategy();
			case (BridgeException)6:
				return ForgotStrategy();
			case (BridgeException)7:
				return PrintStrategy();
			case (BridgeException)8:
				return EnableStrategy();
			case (BridgeException)11:
				return CountCollection();
			// Any tag not listed (for example 9, 10, 12 to 14, or above 16) throws here.
			default:
				throw new Exception("truncation not supported");
			case (BridgeException)15:
				return WriteVal();
			case (BridgeException)16:
				return PopStrategy();
			}
		}

		/// <summary>
		/// Boxes the value for a requested CLR type; a null or object request falls through to the
		/// switch on the stored tag below.
		/// </summary>
		internal override object ListCollection(Type value)
		{
			// A by-ref type such as Int64& is replaced by its element type, so ref and out
			// parameters get the same answer as the plain type.
			if ((object)value != null && value.IsByRef)
			{
				value = value.GetElementType();
			}
			if ((object)value != null && (object)value != typeof(object))
			{
				if ((object)value == typeof(int))
				{
					return _ParamIssuer.m_CallbackIssuer;
				}
				if ((object)value == typeof(uint))
				{
					return _ParamIssuer._InitializerIssuer;
				}
				if ((object)value == typeof(short))
				{
					return _ParamIssuer._AttrIssuer;
				}
				if ((object)value == typeof(ushort))
				{
					return _ParamIssuer.parameterIssuer;
				}
				if ((object)value == typeof(byte))
				{
					return _ParamIssuer.printerIssuer;
				}
				if ((object)value == typeof(sbyte))
				{
					return _ParamIssuer.m_ProccesorIssuer;
				}
				// bool answers whether the value is non-zero, using the tag-aware test rather than
				// any single slot.
				if ((object)value == typeof(bool))
				{
					return !ComputeCollection();
				}
				if ((object)value == typeof(long))
				{
					return _ParamIssuer.m_ItemIssuer;
				}
				if ((object)value == typeof(ulong))
				{
					return _ParamIssuer.m_ErrorIssuer;
				}
				// char is built from the long slot by an unchecked cast, keeping only its low 16
				// bits: 65601 (0x10041) becomes 'A'.
				if ((object)value == typeof(char))
				{
					return (char)_ParamIssuer.m_ItemIssuer;
				}
				// Enum types are resolved by their underlying type in DeleteVal; any other type
				// (string, float, decimal) throws AnnotationIssuer.
				if (!value.IsEnum)
				{
					throw new AnnotationIssuer();
				}
				return DeleteVal(value);
			}
			// With no usable type, the stored tag decides the boxed type: tag 7 boxes a long, tag
			// 8 a ulong, tag 11 a bool from IncludeCollection.
			switch (_MessageIssuer)
			{
			case (BridgeException)1:
				return _ParamIssuer.m_ProccesorIssuer;
			case (BridgeException)2:
				return _ParamIssuer.printerIssuer;
			case (BridgeException)3:
				return _ParamIssuer._AttrIssuer;
			case (BridgeException)4:
				return _ParamIssuer.parameterIssuer;
			case (BridgeException)5:
				return _ParamIssuer.m_CallbackIssuer;
			case (BridgeException)6:
				return _ParamIssuer._InitializerIssuer;
			case (BridgeException)7:
				return _ParamIssuer.m_ItemIssuer;
			case (BridgeException)8:
				return _ParamIssuer.m_ErrorIssuer;
			case (BridgeException)11:
				return IncludeCollection();
			// Unknown tags box the long slot rather than throwing, unlike RemoveCollection.
			default:
				return _ParamIssuer.m_ItemIssuer;
			case (BridgeException)15:
				return (char)_ParamIssuer.m_CallbackIssuer;
			}
		}

		/// <summary>
		/// Picks the slot whose numeric view matches the enum's underlying type and wraps it with
		/// Enum.ToObject; ListCollection calls it only after confirming IsEnum.
		/// </summary>
		internal object DeleteVal(Type item)
		{
			Type underlyingType = Enum.GetUnderlyingType(item);
			if ((object)underlyingType == typeof(int))
			{
				return Enum.ToObject(item, _ParamIssuer.m_CallbackIssuer);
			}
			if ((object)underlyingType == typeof(uint))
			{
				return Enum.ToObject(item, _ParamIssuer._InitializerIssuer);
			}
			if ((object)underlyingType == typeof(short))
			{
				return Enum.ToObject(item, _ParamIssuer._AttrIssuer);
			}
			if ((object)underlyingType == typeof(ushort))
			{
				return Enum.ToObject(item, _ParamIssuer.parameterIssuer);
			}
			if ((object)underlyingType == typeof(byte))
			{
				return Enum.ToObject(item, _ParamIssuer.printerIssuer);
			}
			if ((object)underlyingType == typeof(sbyte))
			{
				return Enum.ToObject(item, _ParamIssuer.m_ProccesorIssuer);
			}
			if ((object)underlyingType == typeof(long))
			{
				return Enum.ToObject(item, _ParamIssuer.m_ItemIssuer);
			}
			if ((object)underlyingType == typeof(ulong))
			{
				return Enum.ToObject(item, _ParamIssuer.m_ErrorIssuer);
			}
			// A char-based underlying type reads the int slot truncated to 16 bits.
			if ((object)underlyingType == typeof(char))
			{
				return Enum.ToObject(item, (ushort)_ParamIssuer.m_CallbackIssuer);
			}
			return Enum.ToObject(item, _ParamIssuer.m_ItemIssuer);
		}

		/// <summary>
		/// Truth value as a FactoryIssuer: 0 when the value is zero, 1 otherwise, so 5L gives 1.
		/// </summary>
		public override FactoryIssuer CountCollection()
		{
			return new FactoryIssuer(ComputeCollection() ? 0 : 1);
		}

		internal override bool ResetCollection()
		{
			return IncludeCollection();
		}

		/// <summary>
		/// Tag 15 carries a char-like value. It is built from the ushort view, so the full 16-bit
		/// code point is kept.
		/// </summary>
		public FactoryIssuer WriteVal()
		{
			return new FactoryIssuer((int)_ParamIssuer.parameterIssuer, (BridgeException)(byte)15);
		}

		/// <summary>
		/// The six methods from here through ForgotStrategy build a FactoryIssuer from one narrow
		/// slot, stamped with that slot's tag (1 to 6); RemoveCollection reaches them by those
		/// tags.
		/// </summary>
		public override FactoryIssuer FlushCollection()
		{
			return new FactoryIssuer((int)_ParamIssuer.m_ProccesorIssuer, (BridgeException)(byte)1);
		}

		public override FactoryIssuer RevertCollection()
		{
			return new FactoryIssuer((uint)_ParamIssuer.printerIssuer, (BridgeException)(byte)2);
		}

		public override FactoryIssuer ValidateStrategy()
		{
			return new FactoryIssuer((int)_ParamIssuer._AttrIssuer, (BridgeException)(byte)3);
		}

		public override FactoryIssuer TestStrategy()
		{
			return new FactoryIssuer((uint)_ParamIssuer.parameterIssuer, (BridgeException)(byte)4);
		}

		public override FactoryIssuer ConcatStrategy()
		{
			return new FactoryIssuer(_ParamIssuer.m_CallbackIssuer, (BridgeException)(byte)5);
		}

		public override FactoryIssuer ForgotStrategy()
		{
			return new FactoryIssuer(_ParamIssuer._InitializerIssuer, (BridgeException)(byte)6);
		}

		/// <summary>
		/// Tags 7 and 8 produce AnnotationContainerDic copies of the long or ulong slot rather than
		/// FactoryIssuer values.
		/// </summary>
		public override AnnotationContainerDic PrintStrategy()
		{
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer, (BridgeException)(byte)7);
		}

		public override AnnotationContainerDic EnableStrategy()
		{
			return new AnnotationContainerDic(_ParamIssuer.m_ErrorIssuer, (BridgeException)(byte)8);
		}

		/// <summary>
		/// AddStrategy through CancelStrategy are aliases that delegate to the tagged conversions
		/// above with no further change.
		/// </summary>
		public override FactoryIssuer AddStrategy()
		{
			return FlushCollection();
		}

		public override FactoryIssuer PrepareStrategy()
		{
			return ValidateStrategy();
		}

		public override FactoryIssuer ChangeStrategy()
		{
			return ConcatStrategy();
		}

		public override AnnotationContainerDic VerifyStrategy()
		{
			return PrintStrategy();
		}

		public override FactoryIssuer UpdateStrategy()
		{
			return RevertCollection();
		}

		public override FactoryIssuer InitStrategy()
		{
			return TestStrategy();
		}

		public override FactoryIssuer CalculateStrategy()
		{
			return ForgotStrategy();
		}

		public override AnnotationContainerDic CancelStrategy()
		{
			return EnableStrategy();
		}

		/// <summary>
		/// From here to ExcludeStrategy each method converts a 64-bit slot to a narrower type with
		/// a checked cast: 100 becomes FactoryIssuer(100, tag 1), while 200 throws
		/// OverflowException because it exceeds sbyte.MaxValue.
		/// </summary>
		public override FactoryIssuer PostStrategy()
		{
			return new FactoryIssuer((int)checked((sbyte)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)1);
		}

		public override FactoryIssuer SortStrategy()
		{
			return new FactoryIssuer((int)checked((sbyte)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)1);
		}

		public override FactoryIssuer PatchStrategy()
		{
			return new FactoryIssuer((int)checked((short)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)3);
		}

		public override FactoryIssuer SearchStrategy()
		{
			return new FactoryIssuer((int)checked((short)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)3);
		}

		/// <summary>
		/// Long-to-int conversion; values outside int's range, such as 3000000000, throw
		/// OverflowException.
		/// </summary>
		public override FactoryIssuer DefineStrategy()
		{
			return new FactoryIssuer(checked((int)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)5);
		}

		public override FactoryIssuer CloneStrategy()
		{
			return new FactoryIssuer(checked((int)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)5);
		}

		public override AnnotationContainerDic FindStrategy()
		{
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer, (BridgeException)(byte)7);
		}

		/// <summary>
		/// A ulong above long.MaxValue throws OverflowException; anything else is re-tagged as a
		/// signed long (tag 7).
		/// </summary>
		public override AnnotationContainerDic SelectStrategy()
		{
			return new AnnotationContainerDic(checked((long)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)7);
		}

		public override FactoryIssuer ReflectStrategy()
		{
			return new FactoryIssuer((int)checked((byte)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)2);
		}

		public override FactoryIssuer MapStrategy()
		{
			return new FactoryIssuer((int)checked((byte)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)2);
		}

		public override FactoryIssuer LogoutStrategy()
		{
			return new FactoryIssuer((int)checked((ushort)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)4);
		}

		public override FactoryIssuer GetStrategy()
		{
			return new FactoryIssuer((int)checked((ushort)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)4);
		}

		public override FactoryIssuer ConnectStrategy()
		{
			return new FactoryIssuer(checked((uint)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)6);
		}

		public override FactoryIssuer ExcludeStrategy()
		{
			return new FactoryIssuer(checked((uint)_ParamIssuer.m_ErrorIssuer), (BridgeException)(byte)6);
		}

		/// <summary>
		/// A negative long throws OverflowException here; 42 becomes a ulong under tag 8.
		/// </summary>
		public override AnnotationContainerDic MoveStrategy()
		{
			return new AnnotationContainerDic(checked((ulong)_ParamIssuer.m_ItemIssuer), (BridgeException)(byte)8);
		}

		public override AnnotationContainerDic RunStrategy()
		{
			return new AnnotationContainerDic(_ParamIssuer.m_ErrorIssuer, (BridgeException)(byte)8);
		}

		/// <summary>
		/// Floating-point views use plain casts, so large magnitudes round: 16777217 becomes
		/// 16777216f because float keeps 24 bits of mantissa.
		/// </summary>
		public override InvocationComparatorConsumer ViewStrategy()
		{
			return new InvocationComparatorConsumer((float)_ParamIssuer.m_ItemIssuer);
		}

		public override InvocationComparatorConsumer RestartStrategy()
		{
			return new InvocationComparatorConsumer((double)_ParamIssuer.m_ItemIssuer);
		}

		public override InvocationComparatorConsumer CompareStrategy()
		{
			return new InvocationComparatorConsumer((double)_ParamIssuer.m_ErrorIssuer);
		}

		/// <summary>
		/// IntPtr.Size is 8 in a 64-bit process, where the full long passes through a tag-7 copy;
		/// otherwise the value comes from the int slot via ChangeStrategy's FactoryIssuer, read
		/// through its _RulesIssuer.consumerIssuer.
		/// </summary>
		public override VisitorIssuer CalcStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(VerifyStrategy()._ParamIssuer.m_ItemIssuer);
			}
			return new VisitorIssuer((long)ChangeStrategy()._RulesIssuer.consumerIssuer);
		}

		public override VisitorIssuer PushStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(CancelStrategy()._ParamIssuer.m_ErrorIssuer);
			}
			return new VisitorIssuer((ulong)CalculateStrategy()._RulesIssuer._PrototypeIssuer);
		}

		/// <summary>
		/// The 32-bit path goes through DefineStrategy, so a long outside int's range throws
		/// OverflowException there, while the 64-bit path accepts it.
		/// </summary>
		public override VisitorIssuer DisableStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(FindStrategy()._ParamIssuer.m_ItemIssuer);
			}
			return new VisitorIssuer((long)DefineStrategy()._RulesIssuer.consumerIssuer);
		}

		/// <summary>
		/// Both paths use checked conversions: the 64-bit path rejects negative longs and the
		/// 32-bit path rejects values outside uint's range.
		/// </summary>
		public override VisitorIssuer AssetStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(MoveStrategy()._ParamIssuer.m_ErrorIssuer);
			}
			return new VisitorIssuer((ulong)ConnectStrategy()._RulesIssuer._PrototypeIssuer);
		}

		public override VisitorIssuer QueryStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(SelectStrategy()._ParamIssuer.m_ItemIssuer);
			}
			return new VisitorIssuer((long)CloneStrategy()._RulesIssuer.consumerIssuer);
		}

		/// <summary>
		/// On a 32-bit process, ulong values above uint.MaxValue throw OverflowException before
		/// widening back to ulong.
		/// </summary>
		public override VisitorIssuer InsertStrategy()
		{
			if (IntPtr.Size == 8)
			{
				return new VisitorIssuer(_ParamIssuer.m_ErrorIssuer);
			}
			return new VisitorIssuer((ulong)checked((uint)_ParamIssuer.m_ErrorIssuer));
		}

		/// <summary>
		/// Negates the long slot without a checked context, so long.MinValue stays long.MinValue;
		/// the result is always tagged 7.
		/// </summary>
		public override CollectionContainerMessage CustomizeStrategy()
		{
			return new AnnotationContainerDic(-_ParamIssuer.m_ItemIssuer);
		}

		/// <summary>
		/// Adds the long slots without overflow checking, so long.MaxValue + 1 wraps to
		/// long.MinValue; ResolveStrategy is the checked version.
		/// </summary>
		public override CollectionContainerMessage Add(CollectionContainerMessage last)
		{
			// When the operand reports true here, it is replaced by the InterruptCollection result
			// before it is used.
			if (last.OrderCollection())
			{
				last = last.InterruptCollection();
			}
			// An operand that fails this test throws AnnotationIssuer before any arithmetic or
			// cast happens.
			if (!last.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// The direct cast throws InvalidCastException if the normalised operand is not an
			// AnnotationContainerDic.
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer + ((AnnotationContainerDic)(object)last)._ParamIssuer.m_ItemIssuer);
		}

		public override CollectionContainerMessage ResolveStrategy(CollectionContainerMessage config)
		{
			if (config.OrderCollection())
			{
				config = config.InterruptCollection();
			}
			if (!config.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Checked sum: long.MaxValue + 1 throws OverflowException instead of wrapping.
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ItemIssuer + ((AnnotationContainerDic)(object)config)._ParamIssuer.m_ItemIssuer));
		}

		public override CollectionContainerMessage CreateStrategy(CollectionContainerMessage param)
		{
			if (param.OrderCollection())
			{
				param = param.InterruptCollection();
			}
			if (!param.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// The ulong-slot variants (here and in CallStrategy, AwakeStrategy, RegisterStrategy
			// and LoginStrategy) return a tag-8 value built from the ulong constructor; the long
			// variants return tag 7.
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ErrorIssuer + ((AnnotationContainerDic)(object)param)._ParamIssuer.m_ErrorIssuer));
		}

		public override CollectionContainerMessage PublishStrategy(CollectionContainerMessage res)
		{
			if (res.OrderCollection())
			{
				res = res.InterruptCollection();
			}
			if (!res.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Unchecked difference of the long slots; SetStrategy is the checked version, and
			// CallStrategy subtracts ulong slots, so 3 - 5 there throws OverflowException.
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer - ((AnnotationContainerDic)(object)res)._ParamIssuer.m_ItemIssuer);
		}

		public override CollectionContainerMessage SetStrategy(CollectionContainerMessage ident)
		{
			if (ident.OrderCollection())
			{
				ident = ident.InterruptCollection();
			}
			if (!ident.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ItemIssuer - ((AnnotationContainerDic)(object)ident)._ParamIssuer.m_ItemIssuer));
		}

		public override CollectionContainerMessage CallStrategy(CollectionContainerMessage config)
		{
			if (config.OrderCollection())
			{
				config = config.InterruptCollection();
			}
			if (!config.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ErrorIssuer - ((AnnotationContainerDic)(object)config)._ParamIssuer.m_ErrorIssuer));
		}

		public override CollectionContainerMessage DeleteStrategy(CollectionContainerMessage res)
		{
			if (res.OrderCollection())
			{
				res = res.InterruptCollection();
			}
			if (!res.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Unchecked product wraps on overflow; WriteStrategy and AwakeStrategy multiply with
			// checking and throw OverflowException instead.
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer * ((AnnotationContainerDic)(object)res)._ParamIssuer.m_ItemIssuer);
		}

		public override CollectionContainerMessage WriteStrategy(CollectionContainerMessage init)
		{
			if (init.OrderCollection())
			{
				init = init.InterruptCollection();
			}
			if (!init.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ItemIssuer * ((AnnotationContainerDic)(object)init)._ParamIssuer.m_ItemIssuer));
		}

		public override CollectionContainerMessage AwakeStrategy(CollectionContainerMessage i)
		{
			if (i.OrderCollection())
			{
				i = i.InterruptCollection();
			}
			if (!i.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			return new AnnotationContainerDic(checked(_ParamIssuer.m_ErrorIssuer * ((AnnotationContainerDic)(object)i)._ParamIssuer.m_ErrorIssuer));
		}

		public override CollectionContainerMessage VisitStrategy(CollectionContainerMessage spec)
		{
			if (spec.OrderCollection())
			{
				spec = spec.InterruptCollection();
			}
			if (!spec.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Integer division truncates toward zero, so -7 / 2 gives -3; a zero divisor throws
			// DivideByZeroException, as it does in RegisterStrategy.
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer / ((AnnotationContainerDic)(object)spec)._ParamIssuer.m_ItemIssuer);
		}

		public override CollectionContainerMessage RegisterStrategy(CollectionContainerMessage reference)
		{
			if (reference.OrderCollection())
			{
				reference = reference.InterruptCollection();
			}
			if (!reference.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			return new AnnotationContainerDic(_ParamIssuer.m_ErrorIssuer / ((AnnotationContainerDic)(object)reference)._ParamIssuer.m_ErrorIssuer);
		}

		public override CollectionContainerMessage NewStrategy(CollectionContainerMessage item)
		{
			if (item.OrderCollection())
			{
				item = item.InterruptCollection();
			}
			if (!item.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Remainder takes the dividend's sign, so -7 % 2 gives -1; a zero divisor throws
			// DivideByZeroException.
			return new AnnotationContainerDic(_ParamIssuer.m_ItemIssuer % ((AnnotationContainerDic)(object)item)._ParamIssuer.m_ItemIssuer);
		}

		public override CollectionContainerMessage LoginStrategy(CollectionContainerMessage last)
		{
			if (last.OrderCollection())
			{
				last = last.InterruptCollection();
			}
			if (!last.CustomizeVal())
			{
				throw new AnnotationIssuer();
			}
			// Unsigned remainder on the ulong slots, returned under tag 8; 10 % 3 gives 1.
			return new AnnotationContainerDic(_ParamIssuer.m_ErrorIssuer % ((AnnotationContainerDic)(object)last)._ParamIssuer.m_ErrorIssuer);
		}
	}
}
