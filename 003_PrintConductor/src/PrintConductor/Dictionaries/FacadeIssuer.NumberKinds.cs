/*
 * Gives two value holders nested in FacadeIssuer their arithmetic, bitwise, comparison, equality
 * and conversion behaviour. FactoryIssuer holds a pair of integral fields in _RulesIssuer, and
 * InvocationComparatorConsumer holds a double plus a kind tag in broadcasterIssuer. Each binary
 * member first unwraps an operand whose OrderCollection() is true through InterruptCollection().
 * It then computes directly when the operand is its own kind, and throws AnnotationIssuer when the
 * operand fails the type test. In FactoryIssuer, an operand that passes InsertVal() is cast to
 * VisitorIssuer and called back with this, so the operands reach it in reversed order. Conversions
 * out of the double come in an unchecked family and a checked family, and the pointer-sized ones
 * choose their path by IntPtr.Size.
 */
using System;

using FCUtils;



namespace PrintConductor.Dictionaries
{
  internal partial class FacadeIssuer  {
    private partial class FactoryIssuer : FacadeIssuer.PoolIssuer  {
      /// <summary>
      /// Multiplies the consumerIssuer fields when the operand is a FactoryIssuer. Each operator
      /// below follows the same four steps: unwrap, handle the same kind, reject operands failing
      /// InsertVal(), otherwise delegate.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage WriteStrategy (FacadeIssuer.CollectionContainerMessage instance) {
        // The unwrapped value replaces the parameter, so the QueryVal() and InsertVal() tests
        // below see the wrapped value, not the wrapper.
        if (instance.OrderCollection())
          instance = instance.InterruptCollection();

        // The checked context turns a product that does not fit the field type into an
        // OverflowException instead of a wrapped value.
        if (instance.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer * ((FacadeIssuer.FactoryIssuer)instance)._RulesIssuer.consumerIssuer ));

        if (!instance.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        // The product is commutative, so the VisitorIssuer's same-named member can take this as
        // its argument even though the operands arrive reversed.
        return ((FacadeIssuer.VisitorIssuer)instance).WriteStrategy(this);
      }

      /// <summary>
      /// Same as WriteStrategy, but multiplies _PrototypeIssuer, the field that ToString prints for
      /// SByte, Short and Int.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage AwakeStrategy (FacadeIssuer.CollectionContainerMessage key) {
        if (key.OrderCollection())
          key = key.InterruptCollection();

        if (key.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer._PrototypeIssuer * ((FacadeIssuer.FactoryIssuer)key)._RulesIssuer._PrototypeIssuer ));

        if (!key.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)key).AwakeStrategy(this);
      }

      /// <summary>
      /// Integer quotient of the consumerIssuer fields, truncated toward zero (7 / 2 gives 3). A
      /// zero divisor throws DivideByZeroException whether or not the context is checked.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage VisitStrategy (FacadeIssuer.CollectionContainerMessage key) {
        if (key.OrderCollection())
          key = key.InterruptCollection();

        if (key.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer / ((FacadeIssuer.FactoryIssuer)key)._RulesIssuer.consumerIssuer ));

        if (!key.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        // Division is not commutative, and this is passed as the argument, so the call goes to
        // CheckVal rather than a same-named member.
        return ((FacadeIssuer.VisitorIssuer)key).CheckVal(this);
      }

      /// <summary>
      /// Quotient over _PrototypeIssuer. Like VisitStrategy it hands reversed operands to a
      /// separately named member, here StopVal.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage RegisterStrategy (FacadeIssuer.CollectionContainerMessage config) {
        if (config.OrderCollection())
          config = config.InterruptCollection();

        if (config.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer._PrototypeIssuer / ((FacadeIssuer.FactoryIssuer)config)._RulesIssuer._PrototypeIssuer ));

        if (!config.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)config).StopVal(this);
      }

      /// <summary>
      /// Remainder of the consumerIssuer fields, for example 7 % 3 gives 1. The sign of a nonzero
      /// result follows the left operand, and a zero divisor throws.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage NewStrategy (FacadeIssuer.CollectionContainerMessage value) {
        if (value.OrderCollection())
          value = value.InterruptCollection();

        if (value.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer % ((FacadeIssuer.FactoryIssuer)value)._RulesIssuer.consumerIssuer ));

        if (!value.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)value).InstantiateVal(this);
      }

      /// <summary>
      /// Remainder over _PrototypeIssuer. Reversed operands go to PopVal.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage LoginStrategy (FacadeIssuer.CollectionContainerMessage setup) {
        if (setup.OrderCollection())
          setup = setup.InterruptCollection();

        if (setup.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer._PrototypeIssuer % ((FacadeIssuer.FactoryIssuer)setup)._RulesIssuer._PrototypeIssuer ));

        if (!setup.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)setup).PopVal(this);
      }

      /// <summary>
      /// Bitwise AND, for example 6 &amp; 3 gives 2. checked has no effect on bitwise operators, so
      /// this never overflows.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage RateStrategy (FacadeIssuer.CollectionContainerMessage instance) {
        if (instance.OrderCollection())
          instance = instance.InterruptCollection();

        if (instance.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer & ((FacadeIssuer.FactoryIssuer)instance)._RulesIssuer.consumerIssuer ));

        if (!instance.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)instance).RateStrategy(this);
      }

      /// <summary>
      /// Bitwise OR, for example 6 | 3 gives 7. The VisitorIssuer's same-named member receives the
      /// reversed pair, since OR is commutative.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage CheckStrategy (FacadeIssuer.CollectionContainerMessage task) {
        if (task.OrderCollection())
          task = task.InterruptCollection();

        if (task.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer | ((FacadeIssuer.FactoryIssuer)task)._RulesIssuer.consumerIssuer ));

        if (!task.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)task).CheckStrategy(this);
      }

      /// <summary>
      /// Unary complement of consumerIssuer. With no operand there is no unwrap or type test, and
      /// ~0 yields a value with every bit set.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage StopStrategy() {
        return new FacadeIssuer.FactoryIssuer(~this._RulesIssuer.consumerIssuer);
      }

      /// <summary>
      /// Bitwise XOR, for example 6 ^ 3 gives 5. Like AND and OR, it cannot raise an overflow.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage InstantiateStrategy (FacadeIssuer.CollectionContainerMessage info) {
        if (info.OrderCollection())
          info = info.InterruptCollection();

        if (info.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer ^ ((FacadeIssuer.FactoryIssuer)info)._RulesIssuer.consumerIssuer ));

        if (!info.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)info).InstantiateStrategy(this);
      }

      /// <summary>
      /// Left shift by the operand's consumerIssuer, for example 1 &lt;&lt; 3 gives 8. checked does
      /// not catch bits shifted out. C# masks the count to its low five bits for a 32-bit left
      /// operand or six bits for a 64-bit one, so a count of 33 on a 32-bit value shifts by 1.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage OrderStrategy (FacadeIssuer.CollectionContainerMessage param) {
        if (param.OrderCollection())
          param = param.InterruptCollection();

        if (param.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer << ((FacadeIssuer.FactoryIssuer)param)._RulesIssuer.consumerIssuer ));

        if (!param.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)param).InvokeVal(this);
      }

      /// <summary>
      /// Right shift of consumerIssuer. For a signed field type the vacated high bits copy the sign
      /// bit, and for an unsigned one they are zero.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage CollectStrategy (FacadeIssuer.CollectionContainerMessage reference) {
        if (reference.OrderCollection())
          reference = reference.InterruptCollection();

        if (reference.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer.consumerIssuer >> ((FacadeIssuer.FactoryIssuer)reference)._RulesIssuer.consumerIssuer ));

        if (!reference.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)reference).CollectVal(this);
      }

      /// <summary>
      /// Shifts _PrototypeIssuer but takes the count from the operand's consumerIssuer. This
      /// differs from CollectStrategy only in which field is shifted, so the two can give different
      /// bits when the field types differ in signedness.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage InvokeStrategy (FacadeIssuer.CollectionContainerMessage instance) {
        if (instance.OrderCollection())
          instance = instance.InterruptCollection();

        if (instance.QueryVal())
          return new FacadeIssuer.FactoryIssuer(checked( this._RulesIssuer._PrototypeIssuer >> ((FacadeIssuer.FactoryIssuer)instance)._RulesIssuer.consumerIssuer ));

        if (!instance.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)instance).OrderVal(this);
      }

      /// <summary>
      /// Picks the field to print from the kind tag: consumerIssuer for Byte, UShort, UInt and
      /// Decimal, and _PrototypeIssuer for SByte, Short, Int and any other kind.
      /// </summary>
      public override string ToString() {
        switch (this.managerIssuer) {
          case FacadeIssuer.BridgeException.Byte:
            return this._RulesIssuer.consumerIssuer.ToString();

          case FacadeIssuer.BridgeException.SByte:
            return this._RulesIssuer._PrototypeIssuer.ToString();

          case FacadeIssuer.BridgeException.UShort:
            return this._RulesIssuer.consumerIssuer.ToString();

          case FacadeIssuer.BridgeException.Short:
            return this._RulesIssuer._PrototypeIssuer.ToString();

          case FacadeIssuer.BridgeException.UInt:
            return this._RulesIssuer.consumerIssuer.ToString();

          case FacadeIssuer.BridgeException.Int:
            return this._RulesIssuer._PrototypeIssuer.ToString();

          // Decimal is tested inside default. Every remaining kind breaks out to the final return.
          default:
            if (( this.managerIssuer == FacadeIssuer.BridgeException.Decimal ))
              return this._RulesIssuer.consumerIssuer.ToString();

          break;
        }

        return this._RulesIssuer._PrototypeIssuer.ToString();
      }

      /// <summary>
      /// A FactoryIssuer wraps nothing, so unwrapping returns the same instance.
      /// </summary>
      internal override FacadeIssuer.CollectionContainerMessage InterruptCollection() {
        return this;
      }

      internal override bool DestroyCollection() {
        return true;
      }

      /// <summary>
      /// Equality test on consumerIssuer. AssetVal operands go to GetterIssuer and OrderCollection
      /// operands go to IteratorIssuer, each with this as argument.
      /// </summary>
      internal override bool SetupCollection (FacadeIssuer.CollectionContainerMessage other) {
        if (other.AssetVal())
          return ((FacadeIssuer.GetterIssuer)other).SetupCollection(this);

        if (other.OrderCollection())
          return ((FacadeIssuer.IteratorIssuer)other).SetupCollection(this);

        // After the wrapper cases, the operand is unwrapped once more, and the checks below use
        // the result.
        FacadeIssuer.CollectionContainerMessage cCM = other.InterruptCollection();

        // Operands whose DestroyCollection() is false, or whose CustomizeVal() is true, are never
        // equal to this value.
        if( !cCM.DestroyCollection() ) return false;

        if( cCM.CustomizeVal() ) return false;

        if (cCM.QueryVal())
          return this._RulesIssuer.consumerIssuer == ((FacadeIssuer.FactoryIssuer)cCM)._RulesIssuer.consumerIssuer;

        // Equality is symmetric, so the VisitorIssuer's same-named member can judge the reversed
        // pair.
        return ((FacadeIssuer.VisitorIssuer)cCM).SetupCollection(this);
      }

      /// <summary>
      /// Returns the argument as a PoolIssuer, unwrapping it once if it is not one and its
      /// OrderCollection() is true. The result is null when neither form is a PoolIssuer.
      /// </summary>
      private static FacadeIssuer.PoolIssuer DestroyVal (FacadeIssuer.CollectionContainerMessage param) {
        FacadeIssuer.PoolIssuer cCM = param as FacadeIssuer.PoolIssuer;

        if (( cCM == null ) && param.OrderCollection())
          cCM = param.InterruptCollection() as FacadeIssuer.PoolIssuer;

        return cCM;
      }

      /// <summary>
      /// Inequality test. As in SetupCollection, AssetVal operands are handed to the
      /// GetterIssuer.
      /// </summary>
      internal override bool ManageCollection (FacadeIssuer.CollectionContainerMessage config) {
        if (config.AssetVal())
          return ((FacadeIssuer.GetterIssuer)config).ManageCollection(this);

        // Wrapped operands go to IteratorIssuer, mirroring SetupCollection.
        if (config.OrderCollection())
          return ((FacadeIssuer.IteratorIssuer)config).ManageCollection(this);

        FacadeIssuer.CollectionContainerMessage cCM = config.InterruptCollection();

        // These early exits return false here as well as in SetupCollection, so for such operands
        // neither the equality nor the inequality test holds.
        if( !cCM.DestroyCollection() ) return false;

        if( cCM.CustomizeVal() ) return false;

        // The inequality compares _PrototypeIssuer, while the equality in SetupCollection compares
        // consumerIssuer.
        if (cCM.QueryVal())
          return this._RulesIssuer._PrototypeIssuer != ((FacadeIssuer.FactoryIssuer)cCM)._RulesIssuer._PrototypeIssuer;

        return ((FacadeIssuer.VisitorIssuer)cCM).ManageCollection(this);
      }

      /// <summary>
      /// a &gt;= b on consumerIssuer, for example 5 &gt;= 5 is true. For a VisitorIssuer operand
      /// the pair is reversed, so the call goes to ResetStrategy (&lt;=), because a &gt;= b is b
      /// &lt;= a.
      /// </summary>
      public override bool FillStrategy (FacadeIssuer.CollectionContainerMessage res) {
        if (res.OrderCollection())
          res = res.InterruptCollection();

        if (res.QueryVal())
          return this._RulesIssuer.consumerIssuer >= ((FacadeIssuer.FactoryIssuer)res)._RulesIssuer.consumerIssuer;

        if (!res.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)res).ResetStrategy(this);
      }

      /// <summary>
      /// &gt;= over _PrototypeIssuer. Reversed operands go to InterruptStrategy, the &lt;= over the
      /// same field.
      /// </summary>
      public override bool ListStrategy (FacadeIssuer.CollectionContainerMessage param) {
        if (param.OrderCollection())
          param = param.InterruptCollection();

        if (param.QueryVal())
          return this._RulesIssuer._PrototypeIssuer >= ((FacadeIssuer.FactoryIssuer)param)._RulesIssuer._PrototypeIssuer;

        if (!param.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)param).InterruptStrategy(this);
      }

      /// <summary>
      /// Strict &gt; on consumerIssuer, for example 5 &gt; 5 is false. Reversed operands go to
      /// DestroyStrategy (&lt;).
      /// </summary>
      public override bool SetupStrategy (FacadeIssuer.CollectionContainerMessage info) {
        if (info.OrderCollection())
          info = info.InterruptCollection();

        if (info.QueryVal())
          return this._RulesIssuer.consumerIssuer > ((FacadeIssuer.FactoryIssuer)info)._RulesIssuer.consumerIssuer;

        if (!info.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)info).DestroyStrategy(this);
      }

      /// <summary>
      /// Strict &gt; on _PrototypeIssuer, mirrored through StartStrategy.
      /// </summary>
      public override bool ManageStrategy (FacadeIssuer.CollectionContainerMessage def) {
        if (def.OrderCollection())
          def = def.InterruptCollection();

        if (def.QueryVal())
          return this._RulesIssuer._PrototypeIssuer > ((FacadeIssuer.FactoryIssuer)def)._RulesIssuer._PrototypeIssuer;

        if (!def.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)def).StartStrategy(this);
      }

      /// <summary>
      /// &lt;= on consumerIssuer, mirrored through FillStrategy (&gt;=).
      /// </summary>
      public override bool ResetStrategy (FacadeIssuer.CollectionContainerMessage def) {
        if (def.OrderCollection())
          def = def.InterruptCollection();

        if (def.QueryVal())
          return this._RulesIssuer.consumerIssuer <= ((FacadeIssuer.FactoryIssuer)def)._RulesIssuer.consumerIssuer;

        if (!def.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)def).FillStrategy(this);
      }

      /// <summary>
      /// &lt;= on _PrototypeIssuer, mirrored through ListStrategy.
      /// </summary>
      public override bool InterruptStrategy (FacadeIssuer.CollectionContainerMessage i) {
        if (i.OrderCollection())
          i = i.InterruptCollection();

        if (i.QueryVal())
          return this._RulesIssuer._PrototypeIssuer <= ((FacadeIssuer.FactoryIssuer)i)._RulesIssuer._PrototypeIssuer;

        if (!i.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)i).ListStrategy(this);
      }

      /// <summary>
      /// Strict &lt; on consumerIssuer, mirrored through SetupStrategy (&gt;).
      /// </summary>
      public override bool DestroyStrategy (FacadeIssuer.CollectionContainerMessage key) {
        if (key.OrderCollection())
          key = key.InterruptCollection();

        if (key.QueryVal())
          return this._RulesIssuer.consumerIssuer < ((FacadeIssuer.FactoryIssuer)key)._RulesIssuer.consumerIssuer;

        if (!key.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)key).SetupStrategy(this);
      }

      /// <summary>
      /// Strict &lt; on _PrototypeIssuer, mirrored through ManageStrategy.
      /// </summary>
      public override bool StartStrategy (FacadeIssuer.CollectionContainerMessage config) {
        if (config.OrderCollection())
          config = config.InterruptCollection();

        if (config.QueryVal())
          return this._RulesIssuer._PrototypeIssuer < ((FacadeIssuer.FactoryIssuer)config)._RulesIssuer._PrototypeIssuer;

        if (!config.InsertVal())
          throw new FacadeIssuer.AnnotationIssuer();

        return ((FacadeIssuer.VisitorIssuer)config).ManageStrategy(this);
      }
    }

    private partial class InvocationComparatorConsumer : FacadeIssuer.PoolIssuer  {
      /// <summary>
      /// Holds the value for both float and double kinds. A float is widened exactly on the way in,
      /// so the stored double equals the float.
      /// </summary>
      public double _MethodIssuer;

      /// <summary>
      /// Kind tag. The single-argument constructors set it to Float or Double, while the
      /// two-argument ones accept any kind.
      /// </summary>
      public FacadeIssuer.BridgeException broadcasterIssuer;

      /// <summary>
      /// Copies the value and kind from another instance, leaving resolverIssuer unchanged. The
      /// cast throws InvalidCastException if value is some other type.
      /// </summary>
      internal override void StartCollection (FacadeIssuer.CollectionContainerMessage value) {
        this._MethodIssuer = ((FacadeIssuer.InvocationComparatorConsumer)value)._MethodIssuer;
        this.broadcasterIssuer = ((FacadeIssuer.InvocationComparatorConsumer)value).broadcasterIssuer;
      }

      internal override void InvokeCollection (FacadeIssuer.CollectionContainerMessage config) {
        this.StartCollection(config);
      }

      /// <summary>
      /// A double with no kind given is tagged Double.
      /// </summary>
      public InvocationComparatorConsumer (double res) {
        this.resolverIssuer = FacadeIssuer.ApplyKind.InstantiateVal;
        this.broadcasterIssuer = FacadeIssuer.BridgeException.Double;
        this._MethodIssuer = res;
      }

      /// <summary>
      /// Unlike StartCollection, the copy constructor also takes resolverIssuer from the source.
      /// </summary>
      public InvocationComparatorConsumer (FacadeIssuer.InvocationComparatorConsumer asset) {
        this.resolverIssuer = asset.resolverIssuer;
        this.broadcasterIssuer = asset.broadcasterIssuer;
        this._MethodIssuer = asset._MethodIssuer;
      }

      /// <summary>
      /// Returns an independent copy built by the copy constructor.
      /// </summary>
      public override FacadeIssuer.PoolIssuer PopStrategy() {
        return new FacadeIssuer.InvocationComparatorConsumer(this);
      }

      public InvocationComparatorConsumer (double info, FacadeIssuer.BridgeException ivk) {
        this.resolverIssuer = FacadeIssuer.ApplyKind.InstantiateVal;
        this._MethodIssuer = info;
        this.broadcasterIssuer = ivk;
      }

      public InvocationComparatorConsumer (float def) {
        this.resolverIssuer = FacadeIssuer.ApplyKind.InstantiateVal;
        this._MethodIssuer = def;
        this.broadcasterIssuer = FacadeIssuer.BridgeException.Float;
      }

      public InvocationComparatorConsumer (float param, FacadeIssuer.BridgeException connection) {
        this.resolverIssuer = FacadeIssuer.ApplyKind.InstantiateVal;
        this._MethodIssuer = param;
        this.broadcasterIssuer = connection;
      }

      /// <summary>
      /// Zero test on the double: -0.0 counts as zero because it compares equal to 0, and NaN does
      /// not because it compares unequal to everything.
      /// </summary>
      public override bool ComputeCollection() {
        return this._MethodIssuer == 0;
      }

      public override bool IncludeCollection() {
        return !this.ComputeCollection();
      }

      /// <summary>
      /// Prints the stored double even for a Float kind, so a float such as 0.1f shows the digits
      /// of its widened double value.
      /// </summary>
      public override string ToString() {
        return this._MethodIssuer.ToString();
      }

      /// <summary>
      /// Dispatches to the unchecked converter for each listed target kind, with Decimal routed to
      /// the 0/1 result of CountCollection.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage RemoveCollection (FacadeIssuer.BridgeException key) {
        switch (key) {
          case FacadeIssuer.BridgeException.Byte:
            return this.FlushCollection();

          case FacadeIssuer.BridgeException.SByte:
            return this.RevertCollection();

          case FacadeIssuer.BridgeException.UShort:
            return this.ValidateStrategy();

          case FacadeIssuer.BridgeException.Short:
            return this.TestStrategy();

          case FacadeIssuer.BridgeException.UInt:
            return this.ConcatStrategy();

          case FacadeIssuer.BridgeException.Int:
            return this.ForgotStrategy();

          case FacadeIssuer.BridgeException.ULong:
            return this.PrintStrategy();

          case FacadeIssuer.BridgeException.Long:
            return this.EnableStrategy();

          case FacadeIssuer.BridgeException.Float:
            return this.ViewStrategy();

          case FacadeIssuer.BridgeException.Double:
            return this.RestartStrategy();

          case FacadeIssuer.BridgeException.Decimal:
            return this.CountCollection();

          // Any kind not listed above, including custom values of the enum, is rejected here.
          default:
            throw new Exception( "truncation not supported" );
        }
      }

      /// <summary>
      /// Returns the value boxed for a requested CLR type, unwrapping a by-ref type to its element
      /// type first.
      /// </summary>
      internal override object ListCollection (Type instance) {
        if ((( instance != null ) && instance.IsByRef))
          instance = instance.GetElementType();

        if (instance == typeof(float))
          return (float)this._MethodIssuer;

        if (instance == typeof(double))
          return this._MethodIssuer;

        // With no target or an object target, a Float-tagged value comes back as a boxed float,
        // for example 2.5 becomes 2.5f. Every other request gets the double.
        if ((( instance == null ) || instance == typeof(object)) && (( this.broadcasterIssuer == FacadeIssuer.BridgeException.Float )))
          return (float)this._MethodIssuer;

        return this._MethodIssuer;
      }

      /// <summary>
      /// Collapses the value to 1 or 0: any nonzero value, NaN included, gives 1.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer CountCollection() {
        return new FacadeIssuer.FactoryIssuer((this.IncludeCollection() ? 1 : 0));
      }

      internal override bool ResetCollection() {
        return this.IncludeCollection();
      }

      /// <summary>
      /// Unchecked truncation toward zero through sbyte, so 3.7 gives 3 and -3.7 gives -3. In an
      /// unchecked context, a value outside the sbyte range yields an unspecified result rather
      /// than an exception.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer FlushCollection() {
        return new FacadeIssuer.FactoryIssuer((int)(sbyte)this._MethodIssuer, FacadeIssuer.BridgeException.Byte);
      }

      /// <summary>
      /// Same truncation through byte, stored as uint and tagged SByte.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer RevertCollection() {
        return new FacadeIssuer.FactoryIssuer((uint)(byte)this._MethodIssuer, FacadeIssuer.BridgeException.SByte);
      }

      /// <summary>
      /// ValidateStrategy, TestStrategy, ConcatStrategy and ForgotStrategy repeat the pattern
      /// through short, ushort, int and uint, each without overflow checks.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer ValidateStrategy() {
        return new FacadeIssuer.FactoryIssuer((int)(short)this._MethodIssuer, FacadeIssuer.BridgeException.UShort);
      }

      public override FacadeIssuer.FactoryIssuer TestStrategy() {
        return new FacadeIssuer.FactoryIssuer((uint)(ushort)this._MethodIssuer, FacadeIssuer.BridgeException.Short);
      }

      public override FacadeIssuer.FactoryIssuer ConcatStrategy() {
        return new FacadeIssuer.FactoryIssuer((int)this._MethodIssuer, FacadeIssuer.BridgeException.UInt);
      }

      public override FacadeIssuer.FactoryIssuer ForgotStrategy() {
        return new FacadeIssuer.FactoryIssuer((uint)this._MethodIssuer, FacadeIssuer.BridgeException.Int);
      }

      /// <summary>
      /// Unchecked 64-bit conversions: long here and ulong in EnableStrategy, both producing
      /// AnnotationContainerDic rather than FactoryIssuer.
      /// </summary>
      public override FacadeIssuer.AnnotationContainerDic PrintStrategy() {
        return new FacadeIssuer.AnnotationContainerDic((long)this._MethodIssuer, FacadeIssuer.BridgeException.ULong);
      }

      public override FacadeIssuer.AnnotationContainerDic EnableStrategy() {
        return new FacadeIssuer.AnnotationContainerDic((ulong)this._MethodIssuer, FacadeIssuer.BridgeException.Long);
      }

      /// <summary>
      /// AddStrategy through CancelStrategy only forward to the unchecked converters above, so
      /// changing a converter changes its alias too.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer AddStrategy() {
        return this.FlushCollection();
      }

      public override FacadeIssuer.FactoryIssuer PrepareStrategy() {
        return this.ValidateStrategy();
      }

      public override FacadeIssuer.FactoryIssuer ChangeStrategy() {
        return this.ConcatStrategy();
      }

      public override FacadeIssuer.AnnotationContainerDic VerifyStrategy() {
        return this.PrintStrategy();
      }

      public override FacadeIssuer.FactoryIssuer UpdateStrategy() {
        return this.RevertCollection();
      }

      public override FacadeIssuer.FactoryIssuer InitStrategy() {
        return this.TestStrategy();
      }

      public override FacadeIssuer.FactoryIssuer CalculateStrategy() {
        return this.ForgotStrategy();
      }

      public override FacadeIssuer.AnnotationContainerDic CancelStrategy() {
        return this.EnableStrategy();
      }

      /// <summary>
      /// Checked form of FlushCollection: -3.7 still gives -3, but 200.0 throws OverflowException
      /// because it lies outside the sbyte range.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer PostStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((sbyte)this._MethodIssuer)), FacadeIssuer.BridgeException.Byte);
      }

      /// <summary>
      /// Identical to PostStrategy. Each checked converter below exists twice in the same way.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer SortStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((sbyte)this._MethodIssuer)), FacadeIssuer.BridgeException.Byte);
      }

      /// <summary>
      /// Checked conversion through short, tagged UShort, for example 40000.0 throws.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer PatchStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((short)this._MethodIssuer)), FacadeIssuer.BridgeException.UShort);
      }

      public override FacadeIssuer.FactoryIssuer SearchStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((short)this._MethodIssuer)), FacadeIssuer.BridgeException.UShort);
      }

      /// <summary>
      /// Checked conversion to int, for example 3e9 throws OverflowException.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer DefineStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)this._MethodIssuer), FacadeIssuer.BridgeException.UInt);
      }

      public override FacadeIssuer.FactoryIssuer CloneStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)this._MethodIssuer), FacadeIssuer.BridgeException.UInt);
      }

      /// <summary>
      /// Checked conversion to long, wrapped in AnnotationContainerDic.
      /// </summary>
      public override FacadeIssuer.AnnotationContainerDic FindStrategy() {
        return new FacadeIssuer.AnnotationContainerDic(checked((long)this._MethodIssuer), FacadeIssuer.BridgeException.ULong);
      }

      public override FacadeIssuer.AnnotationContainerDic SelectStrategy() {
        return new FacadeIssuer.AnnotationContainerDic(checked((long)this._MethodIssuer), FacadeIssuer.BridgeException.ULong);
      }

      /// <summary>
      /// Checked conversion through byte, so negative values below -1 and values from 256 up throw.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer ReflectStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((byte)this._MethodIssuer)), FacadeIssuer.BridgeException.SByte);
      }

      public override FacadeIssuer.FactoryIssuer MapStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((byte)this._MethodIssuer)), FacadeIssuer.BridgeException.SByte);
      }

      /// <summary>
      /// Checked conversion through ushort, tagged Short.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer LogoutStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((ushort)this._MethodIssuer)), FacadeIssuer.BridgeException.Short);
      }

      public override FacadeIssuer.FactoryIssuer GetStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((int)((ushort)this._MethodIssuer)), FacadeIssuer.BridgeException.Short);
      }

      /// <summary>
      /// Checked conversion to uint, for example -1.0 throws while -0.5 truncates to 0.
      /// </summary>
      public override FacadeIssuer.FactoryIssuer ConnectStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((uint)this._MethodIssuer), FacadeIssuer.BridgeException.Int);
      }

      public override FacadeIssuer.FactoryIssuer ExcludeStrategy() {
        return new FacadeIssuer.FactoryIssuer(checked((uint)this._MethodIssuer), FacadeIssuer.BridgeException.Int);
      }

      /// <summary>
      /// Checked conversion to ulong.
      /// </summary>
      public override FacadeIssuer.AnnotationContainerDic MoveStrategy() {
        return new FacadeIssuer.AnnotationContainerDic(checked((ulong)this._MethodIssuer), FacadeIssuer.BridgeException.Long);
      }

      public override FacadeIssuer.AnnotationContainerDic RunStrategy() {
        return new FacadeIssuer.AnnotationContainerDic(checked((ulong)this._MethodIssuer), FacadeIssuer.BridgeException.Long);
      }

      /// <summary>
      /// Narrows to float with rounding. Magnitudes beyond the float range become infinity rather
      /// than throwing.
      /// </summary>
      public override FacadeIssuer.InvocationComparatorConsumer ViewStrategy() {
        return new FacadeIssuer.InvocationComparatorConsumer((float)this._MethodIssuer, FacadeIssuer.BridgeException.Float);
      }

      public override FacadeIssuer.InvocationComparatorConsumer RestartStrategy() {
        return new FacadeIssuer.InvocationComparatorConsumer((double)this._MethodIssuer, FacadeIssuer.BridgeException.Double);
      }

      /// <summary>
      /// Uses the kind-less constructor, so the copy is always tagged Double.
      /// </summary>
      public override FacadeIssuer.InvocationComparatorConsumer CompareStrategy() {
        return new FacadeIssuer.InvocationComparatorConsumer((double)this._MethodIssuer);
      }

      /// <summary>
      /// Pointer-sized result: a 64-bit process takes the long from VerifyStrategy, and a 32-bit
      /// one takes the int from ChangeStrategy widened to long. Both paths are unchecked.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer CalcStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.VerifyStrategy()._ParamIssuer.m_ItemIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((long)this.ChangeStrategy()._RulesIssuer.consumerIssuer);
      }

      /// <summary>
      /// Unsigned counterpart of CalcStrategy: ulong from CancelStrategy on 64-bit, and uint from
      /// CalculateStrategy on 32-bit.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer PushStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.CancelStrategy()._ParamIssuer.m_ErrorIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((ulong)this.CalculateStrategy()._RulesIssuer._PrototypeIssuer);
      }

      /// <summary>
      /// Checked variant. A value of 3e9 converts on a 64-bit process but throws OverflowException
      /// on a 32-bit one, where DefineStrategy narrows to int.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer DisableStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.FindStrategy()._ParamIssuer.m_ItemIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((long)this.DefineStrategy()._RulesIssuer.consumerIssuer);
      }

      /// <summary>
      /// Checked unsigned variant, using ulong on 64-bit and uint on 32-bit.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer AssetStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.MoveStrategy()._ParamIssuer.m_ErrorIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((ulong)this.ConnectStrategy()._RulesIssuer._PrototypeIssuer);
      }

      /// <summary>
      /// Same result as DisableStrategy, through SelectStrategy and CloneStrategy.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer QueryStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.SelectStrategy()._ParamIssuer.m_ItemIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((long)this.CloneStrategy()._RulesIssuer.consumerIssuer);
      }

      /// <summary>
      /// Same result as AssetStrategy, through RunStrategy and ExcludeStrategy.
      /// </summary>
      public override FacadeIssuer.VisitorIssuer InsertStrategy() {
        if (IntPtr.Size == 8)
          return new FacadeIssuer.VisitorIssuer(this.RunStrategy()._ParamIssuer.m_ErrorIssuer);
        else
          return new FacadeIssuer.VisitorIssuer((ulong)this.ExcludeStrategy()._RulesIssuer._PrototypeIssuer);
      }

      /// <summary>
      /// Negation that keeps a Float tag. Any other kind, including one passed to the two-argument
      /// constructors, comes back tagged Double.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage CustomizeStrategy() {
        if (this.broadcasterIssuer == FacadeIssuer.BridgeException.Float)
          return new FacadeIssuer.InvocationComparatorConsumer((float)(-this._MethodIssuer));
        else
          return new FacadeIssuer.InvocationComparatorConsumer((double)(-this._MethodIssuer));
      }

      /// <summary>
      /// Floating-point sum with no overflow check: 1e308 + 1e308 gives positive infinity.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage Add (FacadeIssuer.CollectionContainerMessage reference) {
        if (reference.OrderCollection())
          reference = reference.InterruptCollection();

        // Only operands passing ResolveVal() are accepted, and the cast that follows assumes they
        // are InvocationComparatorConsumer.
        if( !reference.ResolveVal() )
          throw new FacadeIssuer.AnnotationIssuer();

        // The result uses the double constructor, so two Float operands such as 1.5f and 2.25f
        // yield 3.75 tagged Double.
        return new FacadeIssuer.InvocationComparatorConsumer((this._MethodIssuer + ((FacadeIssuer.InvocationComparatorConsumer)reference)._MethodIssuer));
      }

      /// <summary>
      /// Same sum as Add, with the same ResolveVal() gate and Double-tagged result.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage ResolveStrategy (FacadeIssuer.CollectionContainerMessage v) {
        if (v.OrderCollection())
          v = v.InterruptCollection();

        if( !v.ResolveVal() )
          throw new FacadeIssuer.AnnotationIssuer();

        return new FacadeIssuer.InvocationComparatorConsumer((this._MethodIssuer + ((FacadeIssuer.InvocationComparatorConsumer)v)._MethodIssuer));
      }

      /// <summary>
      /// A third copy of the same sum.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage CreateStrategy (FacadeIssuer.CollectionContainerMessage last) {
        if (last.OrderCollection())
          last = last.InterruptCollection();

        if( !last.ResolveVal() )
          throw new FacadeIssuer.AnnotationIssuer();

        return new FacadeIssuer.InvocationComparatorConsumer((this._MethodIssuer + ((FacadeIssuer.InvocationComparatorConsumer)last)._MethodIssuer));
      }

      /// <summary>
      /// Difference of the two doubles, this minus the operand, so 5.0 and 7.5 give -2.5 tagged
      /// Double.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage PublishStrategy (FacadeIssuer.CollectionContainerMessage ident) {
        if (ident.OrderCollection())
          ident = ident.InterruptCollection();

        if( !ident.ResolveVal() )
          throw new FacadeIssuer.AnnotationIssuer();

        return new FacadeIssuer.InvocationComparatorConsumer((this._MethodIssuer - ((FacadeIssuer.InvocationComparatorConsumer)ident)._MethodIssuer));
      }

      /// <summary>
      /// Same subtraction as PublishStrategy, with the same gate and the operand order kept as
      /// given.
      /// </summary>
      public override FacadeIssuer.CollectionContainerMessage SetStrategy (FacadeIssuer.CollectionContainerMessage instance) {
        if (instance.OrderCollection())
          instance = instance.InterruptCollection();

        if( !instance.ResolveVal() )
          throw new FacadeIssuer.AnnotationIssuer();

        return new FacadeIssuer.InvocationComparatorConsumer((this._MethodIssuer - ((FacadeIssuer.InvocationComparatorConsumer)instance)._MethodIssuer));
      }
    }
  }
}
