/*
 * Implements the bitwise, shift and comparison operators for one interpreted integer value kind,
 * plus a value stack and two reference kinds that read and write through a slot. Each binary
 * operator first dereferences its operand if PopRecord reports a reference. It then picks the
 * operand's concrete kind with CreateModel or LogoutModel and throws BridgeInterpreter for any
 * other kind. IntPtr.Size decides which stored field pair is read, MapRecord().m_BaseInterpreter
 * on 64-bit or ManageRecord()._IndexerInterpreter on 32-bit. The reference kinds share
 * AdapterWrapperStructBuilder: reads go through ExcludeRecord and writes go through
 * CustomizeConfiguration. One kind targets an entry of an owner's m_MethodSingleton, the other an
 * element of an Array.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Reflection.Emit;
namespace PrintConductor.Serialization
{
	internal partial class ReponseInterpreter
	{
		private partial class RuleInterpreter : ParamInterpreter
		{
			/// <summary>
			/// Bitwise AND of this value and the operand, returned as a new RuleInterpreter so
			/// neither input changes. For example, 12 &amp; 10 gives 8. The same dereference, kind
			/// dispatch and word-size selection steps are repeated by every two-operand operator
			/// below.
			/// </summary>
			public override MapMethodClass VisitConfiguration(MapMethodClass asset)
			{
				// A reference operand is replaced by the value it points at, so the kind checks
				// below see that value and not the reference wrapper.
				if (asset.PopRecord())
				{
					asset = asset.ExcludeRecord();
				}
				if (asset.CreateModel())
				{
					// On 64-bit processes the MapRecord().m_BaseInterpreter fields are combined
					// directly. Otherwise the ManageRecord() fields are combined and the result is
					// widened to long for the constructor.
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter & ((CodeImporterDef)asset).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter & ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter));
				}
				// A RuleInterpreter operand returns here only on 64-bit. On 32-bit, control leaves
				// this block and reaches the final return, which reads the ManageRecord fields of
				// both sides.
				if (asset.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter & ((RuleInterpreter)asset).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
				}
				else
				{
					// Only CodeImporterDef and RuleInterpreter operands are supported. Any other
					// kind fails here instead of producing a result.
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter & ((RuleInterpreter)asset).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Bitwise OR, using the same dispatch as the AND above. For example, 12 | 10 gives 14.
			/// </summary>
			public override MapMethodClass ChangeConfiguration(MapMethodClass last)
			{
				if (last.PopRecord())
				{
					last = last.ExcludeRecord();
				}
				if (last.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter | ((CodeImporterDef)last).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter | ((CodeImporterDef)last)._IndexerInterpreter._AnnotationInterpreter));
				}
				if (last.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter | ((RuleInterpreter)last).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter | ((RuleInterpreter)last).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Unary bitwise complement, so it takes no operand and needs no kind dispatch. For
			/// example, ~5 gives -6 and ~0 gives -1 in two's complement.
			/// </summary>
			public override MapMethodClass AssetConfiguration()
			{
				if (IntPtr.Size == 8)
				{
					return new RuleInterpreter(~MapRecord().m_BaseInterpreter.publisherInterpreter);
				}
				return new RuleInterpreter((long)(~ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Bitwise XOR with the same dispatch. For example, 12 ^ 10 gives 6, and XOR of a value
			/// with itself gives 0.
			/// </summary>
			public override MapMethodClass PushConfiguration(MapMethodClass config)
			{
				if (config.PopRecord())
				{
					config = config.ExcludeRecord();
				}
				if (config.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter ^ ((CodeImporterDef)config).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter ^ ((CodeImporterDef)config)._IndexerInterpreter._AnnotationInterpreter));
				}
				if (config.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter ^ ((RuleInterpreter)config).MapRecord().m_BaseInterpreter.publisherInterpreter);
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter ^ ((RuleInterpreter)config).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Left shift of this value. The shift count comes from the operand's
			/// _AnnotationInterpreter for a CodeImporterDef, and from
			/// m_BaseInterpreter.errorInterpreter for a RuleInterpreter on 64-bit. For example, 3
			/// &lt;&lt; 2 gives 12.
			/// </summary>
			public override MapMethodClass PopConfiguration(MapMethodClass operand)
			{
				if (operand.PopRecord())
				{
					operand = operand.ExcludeRecord();
				}
				if (operand.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter << ((CodeImporterDef)operand)._IndexerInterpreter._AnnotationInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter << ((CodeImporterDef)operand)._IndexerInterpreter._AnnotationInterpreter));
				}
				if (operand.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						// The count here is read from errorInterpreter, not publisherInterpreter,
						// unlike the left-hand side.
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter << ((RuleInterpreter)operand).MapRecord().m_BaseInterpreter.errorInterpreter);
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter << ((RuleInterpreter)operand).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Right shift with the same operand handling as the left shift above. For example, 12
			/// &gt;&gt; 2 gives 3.
			/// </summary>
			public override MapMethodClass ConcatConfiguration(MapMethodClass asset)
			{
				if (asset.PopRecord())
				{
					asset = asset.ExcludeRecord();
				}
				if (asset.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter >> ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter >> ((CodeImporterDef)asset)._IndexerInterpreter._AnnotationInterpreter));
				}
				if (asset.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.publisherInterpreter >> ((RuleInterpreter)asset).MapRecord().m_BaseInterpreter.errorInterpreter);
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter._AnnotationInterpreter >> ((RuleInterpreter)asset).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Right shift like the method above, except that the left side is read from
			/// policyInterpreter (64-bit) or paramsInterpreter (32-bit) instead of the publisher
			/// and annotation fields.
			/// </summary>
			public override MapMethodClass SetupConfiguration(MapMethodClass setup)
			{
				if (setup.PopRecord())
				{
					setup = setup.ExcludeRecord();
				}
				if (setup.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.policyInterpreter >> ((CodeImporterDef)setup)._IndexerInterpreter._AnnotationInterpreter);
					}
					return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter.paramsInterpreter >> ((CodeImporterDef)setup)._IndexerInterpreter._AnnotationInterpreter));
				}
				if (setup.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return new RuleInterpreter(MapRecord().m_BaseInterpreter.policyInterpreter >> ((RuleInterpreter)setup).MapRecord().m_BaseInterpreter.errorInterpreter);
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return new RuleInterpreter((long)(ManageRecord()._IndexerInterpreter.paramsInterpreter >> ((RuleInterpreter)setup).ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Reversed-operand shift: the CodeImporterDef's paramsInterpreter is shifted right by
			/// this value's annotation field. There is no dereference, kind check or word-size
			/// branch, so the caller must already hold a CodeImporterDef.
			/// </summary>
			public MapMethodClass PopException(CodeImporterDef reference)
			{
				return new RuleInterpreter((long)(reference._IndexerInterpreter.paramsInterpreter >> ManageRecord()._IndexerInterpreter._AnnotationInterpreter));
			}

			/// <summary>
			/// Reversed-operand right shift of the reference's _AnnotationInterpreter by this
			/// value's errorInterpreter. For example, 16 &gt;&gt; 3 gives 2.
			/// </summary>
			public MapMethodClass ConcatException(CodeImporterDef reference)
			{
				return new RuleInterpreter((long)(reference._IndexerInterpreter._AnnotationInterpreter >> MapRecord().m_BaseInterpreter.errorInterpreter));
			}

			/// <summary>
			/// Reversed-operand left shift with the same fields as ConcatException. For example, 1
			/// &lt;&lt; 4 gives 16.
			/// </summary>
			public MapMethodClass SetupException(CodeImporterDef reference)
			{
				return new RuleInterpreter((long)(reference._IndexerInterpreter._AnnotationInterpreter << MapRecord().m_BaseInterpreter.errorInterpreter));
			}

			public override string ToString()
			{
				return m_StubInterpreter.ToString();
			}

			/// <summary>
			/// This kind is already a value, so dereferencing it yields the same instance. That is
			/// why the reference kinds can call ExcludeRecord without checking what they reach.
			/// </summary>
			internal override MapMethodClass ExcludeRecord()
			{
				return this;
			}

			internal override bool InsertRecord()
			{
				return true;
			}

			/// <summary>
			/// Equality test. A value that reports CheckModel is never equal. A reference argument
			/// is handled by the reference's own QueryRecord with this value as its argument, so
			/// the comparison runs from that side. Unlike the arithmetic operators, an unsupported
			/// kind yields false instead of throwing.
			/// </summary>
			internal override bool QueryRecord(MapMethodClass task)
			{
				if (task.CheckModel())
				{
					return false;
				}
				if (task.PopRecord())
				{
					return ((AdapterWrapperStructBuilder)task).QueryRecord(this);
				}
				// Only a dereferenced value reporting InsertRecord is compared. Anything else
				// yields false at the end.
				MapMethodClass mapMethodClass = task.ExcludeRecord();
				if (mapMethodClass.InsertRecord())
				{
					if (mapMethodClass.CreateModel())
					{
						if (IntPtr.Size == 8)
						{
							return MapRecord().m_BaseInterpreter.publisherInterpreter == ((CodeImporterDef)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
						}
						return ManageRecord()._IndexerInterpreter._AnnotationInterpreter == ((CodeImporterDef)task)._IndexerInterpreter._AnnotationInterpreter;
					}
					if (mapMethodClass.LogoutModel())
					{
						if (IntPtr.Size == 8)
						{
							return MapRecord().m_BaseInterpreter.publisherInterpreter == ((RuleInterpreter)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
						}
						// This 32-bit branch reads the same MapRecord fields as the 64-bit one
						// above it.
						return MapRecord().m_BaseInterpreter.publisherInterpreter == ((RuleInterpreter)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
					return false;
				}
				return false;
			}

			/// <summary>
			/// Inequality test with the same routing as QueryRecord. It compares the
			/// policyInterpreter/paramsInterpreter pair, while QueryRecord compares the
			/// publisherInterpreter/_AnnotationInterpreter pair.
			/// </summary>
			internal override bool ReflectRecord(MapMethodClass info)
			{
				if (info.CheckModel())
				{
					return false;
				}
				if (info.PopRecord())
				{
					return ((AdapterWrapperStructBuilder)info).ReflectRecord(this);
				}
				MapMethodClass mapMethodClass = info.ExcludeRecord();
				if (mapMethodClass.InsertRecord())
				{
					if (mapMethodClass.CreateModel())
					{
						if (IntPtr.Size == 8)
						{
							return !(MapRecord().m_BaseInterpreter.policyInterpreter == ((CodeImporterDef)info).MapRecord().m_BaseInterpreter.policyInterpreter);
						}
						return !(ManageRecord()._IndexerInterpreter.paramsInterpreter == ((CodeImporterDef)info)._IndexerInterpreter.paramsInterpreter);
					}
					if (mapMethodClass.LogoutModel())
					{
						if (IntPtr.Size == 8)
						{
							return !(MapRecord().m_BaseInterpreter.policyInterpreter == ((RuleInterpreter)info).MapRecord().m_BaseInterpreter.policyInterpreter);
						}
						return !(MapRecord().m_BaseInterpreter.policyInterpreter == ((RuleInterpreter)info).MapRecord().m_BaseInterpreter.policyInterpreter);
					}
					return false;
				}
				return false;
			}

			/// <summary>
			/// Greater-than-or-equal on the publisher/annotation fields. For example, 5 &gt;= 5 is
			/// true. The three methods after it that use these fields differ only in the operator.
			/// </summary>
			public override bool InstantiateConfiguration(MapMethodClass task)
			{
				if (task.PopRecord())
				{
					task = task.ExcludeRecord();
				}
				if (task.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter >= ((CodeImporterDef)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
					return ManageRecord()._IndexerInterpreter._AnnotationInterpreter >= ((CodeImporterDef)task)._IndexerInterpreter._AnnotationInterpreter;
				}
				if (task.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter >= ((RuleInterpreter)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter._AnnotationInterpreter >= ((RuleInterpreter)task).ManageRecord()._IndexerInterpreter._AnnotationInterpreter;
			}

			/// <summary>
			/// Greater-than-or-equal like InstantiateConfiguration, but on the
			/// policyInterpreter/paramsInterpreter pair. The other policy-field comparisons below
			/// follow the same pattern.
			/// </summary>
			public override bool ValidateConfiguration(MapMethodClass last)
			{
				if (last.PopRecord())
				{
					last = last.ExcludeRecord();
				}
				if (last.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter >= ((CodeImporterDef)last).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
					return ManageRecord()._IndexerInterpreter.paramsInterpreter >= ((CodeImporterDef)last)._IndexerInterpreter.paramsInterpreter;
				}
				if (last.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter >= ((RuleInterpreter)last).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter.paramsInterpreter >= ((RuleInterpreter)last).ManageRecord()._IndexerInterpreter.paramsInterpreter;
			}

			/// <summary>
			/// Strict greater-than on the publisher/annotation fields. For example, 5 &gt; 5 is
			/// false while 6 &gt; 5 is true.
			/// </summary>
			public override bool QueryConfiguration(MapMethodClass spec)
			{
				if (spec.PopRecord())
				{
					spec = spec.ExcludeRecord();
				}
				if (spec.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter > ((CodeImporterDef)spec).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
					return ManageRecord()._IndexerInterpreter._AnnotationInterpreter > ((CodeImporterDef)spec)._IndexerInterpreter._AnnotationInterpreter;
				}
				if (spec.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter > ((RuleInterpreter)spec).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter._AnnotationInterpreter > ((RuleInterpreter)spec).ManageRecord()._IndexerInterpreter._AnnotationInterpreter;
			}

			/// <summary>
			/// Strict greater-than on the policy/params fields.
			/// </summary>
			public override bool ReflectConfiguration(MapMethodClass v)
			{
				if (v.PopRecord())
				{
					v = v.ExcludeRecord();
				}
				if (v.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter > ((CodeImporterDef)v).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
					return ManageRecord()._IndexerInterpreter.paramsInterpreter > ((CodeImporterDef)v)._IndexerInterpreter.paramsInterpreter;
				}
				if (v.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter > ((RuleInterpreter)v).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter.paramsInterpreter > ((RuleInterpreter)v).ManageRecord()._IndexerInterpreter.paramsInterpreter;
			}

			/// <summary>
			/// Less-than-or-equal on the publisher/annotation fields. For example, 4 &lt;= 5 and 5
			/// &lt;= 5 are both true.
			/// </summary>
			public override bool RestartConfiguration(MapMethodClass instance)
			{
				if (instance.PopRecord())
				{
					instance = instance.ExcludeRecord();
				}
				if (instance.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter <= ((CodeImporterDef)instance).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
					return ManageRecord()._IndexerInterpreter._AnnotationInterpreter <= ((CodeImporterDef)instance)._IndexerInterpreter._AnnotationInterpreter;
				}
				if (instance.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter <= ((RuleInterpreter)instance).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter._AnnotationInterpreter <= ((RuleInterpreter)instance).ManageRecord()._IndexerInterpreter._AnnotationInterpreter;
			}

			/// <summary>
			/// Less-than-or-equal on the policy/params fields.
			/// </summary>
			public override bool ExcludeConfiguration(MapMethodClass instance)
			{
				if (instance.PopRecord())
				{
					instance = instance.ExcludeRecord();
				}
				if (instance.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter <= ((CodeImporterDef)instance).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
					return ManageRecord()._IndexerInterpreter.paramsInterpreter <= ((CodeImporterDef)instance)._IndexerInterpreter.paramsInterpreter;
				}
				if (instance.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter <= ((RuleInterpreter)instance).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter.paramsInterpreter <= ((RuleInterpreter)instance).ManageRecord()._IndexerInterpreter.paramsInterpreter;
			}

			/// <summary>
			/// Strict less-than on the publisher/annotation fields. For example, 5 &lt; 5 is false.
			/// </summary>
			public override bool InsertConfiguration(MapMethodClass task)
			{
				if (task.PopRecord())
				{
					task = task.ExcludeRecord();
				}
				if (task.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter < ((CodeImporterDef)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
					return ManageRecord()._IndexerInterpreter._AnnotationInterpreter < ((CodeImporterDef)task)._IndexerInterpreter._AnnotationInterpreter;
				}
				if (task.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.publisherInterpreter < ((RuleInterpreter)task).MapRecord().m_BaseInterpreter.publisherInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter._AnnotationInterpreter < ((RuleInterpreter)task).ManageRecord()._IndexerInterpreter._AnnotationInterpreter;
			}

			/// <summary>
			/// Strict less-than on the policy/params fields, with the same operand dispatch and
			/// BridgeInterpreter failure as the others.
			/// </summary>
			public override bool EnableConfiguration(MapMethodClass asset)
			{
				if (asset.PopRecord())
				{
					asset = asset.ExcludeRecord();
				}
				if (asset.CreateModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter < ((CodeImporterDef)asset).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
					return ManageRecord()._IndexerInterpreter.paramsInterpreter < ((CodeImporterDef)asset)._IndexerInterpreter.paramsInterpreter;
				}
				if (asset.LogoutModel())
				{
					if (IntPtr.Size == 8)
					{
						return MapRecord().m_BaseInterpreter.policyInterpreter < ((RuleInterpreter)asset).MapRecord().m_BaseInterpreter.policyInterpreter;
					}
				}
				else
				{
					throw new BridgeInterpreter();
				}
				return ManageRecord()._IndexerInterpreter.paramsInterpreter < ((RuleInterpreter)asset).ManageRecord()._IndexerInterpreter.paramsInterpreter;
			}
		}

		/// <summary>
		/// A last-in, first-out stack of values backed by a List, where the end of the list is the
		/// top of the stack.
		/// </summary>
		internal class RegWrapperItem
		{
			/// <summary>
			/// Holds the stacked values in push order. Index Count - 1 is the top.
			/// </summary>
			private List<MapMethodClass> _ValInterpreter = new List<MapMethodClass>();

			public int Count
			{
				get
				{
					return _ValInterpreter.Count;
				}
			}

			/// <summary>
			/// Empties the stack without returning anything.
			/// </summary>
			public void InstantiateException()
			{
				_ValInterpreter.Clear();
			}

			/// <summary>
			/// Pushes a value onto the top. Null and duplicate entries are accepted as they are.
			/// </summary>
			public void ValidateException(MapMethodClass setup)
			{
				_ValInterpreter.Add(setup);
			}

			/// <summary>
			/// Peeks at the top without removing it. On an empty stack the index is -1 and List
			/// throws ArgumentOutOfRangeException.
			/// </summary>
			public MapMethodClass QueryException()
			{
				return _ValInterpreter[_ValInterpreter.Count - 1];
			}

			public MapMethodClass ReflectException()
			{
				// The peek happens first, so popping an empty stack throws there before the Count
				// check is reached.
				MapMethodClass result = QueryException();
				if (_ValInterpreter.Count != 0)
				{
					_ValInterpreter.RemoveAt(_ValInterpreter.Count - 1);
				}
				return result;
			}
		}

		/// <summary>
		/// Base for reference kinds: a value that points at a storage location instead of holding
		/// data itself. Reads are dereferenced through ExcludeRecord and writes are stored through
		/// CustomizeConfiguration.
		/// </summary>
		internal abstract class AdapterWrapperStructBuilder : MapMethodClass
		{
			/// <summary>
			/// Returning true marks this object as a reference. The operators above rely on that
			/// flag to dereference operands before use.
			/// </summary>
			internal override bool PopRecord()
			{
				return true;
			}

			internal override bool ConcatRecord()
			{
				return true;
			}

			/// <summary>
			/// Both reference kinds shown throw NotSupportedException from this method.
			/// </summary>
			internal abstract nint ConnectConfiguration();

			/// <summary>
			/// Writes a value into the location this reference points at.
			/// </summary>
			internal abstract void CustomizeConfiguration(MapMethodClass task);
		}

		/// <summary>
		/// Reference to one entry, at index m_AccountInterpreter, of the m_MethodSingleton
		/// collection owned by a RulesStatusSchema. Reads and writes go straight to that owner's
		/// entry.
		/// </summary>
		internal class PoolInterpreter : AdapterWrapperStructBuilder
		{
			/// <summary>
			/// Owner whose m_MethodSingleton holds the target entry, and whose
			/// importerSingleton._WorkerInterpreter supplies per-index flags for EnableRecord.
			/// </summary>
			private RulesStatusSchema m_ProducerInterpreter;

			/// <summary>
			/// Index of the target entry. The same index is used in m_MethodSingleton and in
			/// _WorkerInterpreter.
			/// </summary>
			internal int m_AccountInterpreter;

			public PoolInterpreter(int instance_Z, RulesStatusSchema second)
			{
				m_ProducerInterpreter = second;
				m_AccountInterpreter = instance_Z;
				// Sets the kind tag inherited from the base, the same tag that
				// QueueStrategySerializer uses.
				_InterceptorInterpreter = MethodSignatureFields._ValInterpreter;
			}

			/// <summary>
			/// Assignment from another PoolInterpreter retargets this reference to the same owner
			/// and index instead of writing a value.
			/// </summary>
			internal override void EnableRecord(MapMethodClass spec)
			{
				if (spec is PoolInterpreter)
				{
					m_ProducerInterpreter = ((PoolInterpreter)spec).m_ProducerInterpreter;
					m_AccountInterpreter = ((PoolInterpreter)spec).m_AccountInterpreter;
					return;
				}
				ConfigInterpreter configInterpreter = m_ProducerInterpreter.importerSingleton._WorkerInterpreter[m_AccountInterpreter];
				// If the assigned value is itself a reference and the entry's m_TaskInterpreter
				// has any bit of the mask 0xE2 set in its low byte, the value it points at is
				// stored. Otherwise the reference object itself is stored.
				if (spec is AdapterWrapperStructBuilder && ((byte)configInterpreter.m_TaskInterpreter & 0xE2) > 0)
				{
					AdapterWrapperStructBuilder adapterWrapperStructBuilder = spec as AdapterWrapperStructBuilder;
					MapMethodClass mapMethodClass = adapterWrapperStructBuilder.ExcludeRecord();
					CustomizeConfiguration(mapMethodClass);
					return;
				}
				CustomizeConfiguration(spec);
			}

			/// <summary>
			/// Stores without the retargeting and flag checks of EnableRecord, so a reference
			/// argument is stored as is.
			/// </summary>
			internal override void SetupRecord(MapMethodClass v)
			{
				CustomizeConfiguration(v);
			}

			internal override nint ConnectConfiguration()
			{
				throw new NotSupportedException();
			}

			/// <summary>
			/// Overwrites the owner's entry, so every PoolInterpreter with the same owner and index
			/// sees the new value.
			/// </summary>
			internal override void CustomizeConfiguration(MapMethodClass ident)
			{
				m_ProducerInterpreter.m_MethodSingleton[m_AccountInterpreter] = ident;
			}

			/// <summary>
			/// An empty (null) entry converts to null without being dereferenced. Otherwise the
			/// value is converted to the requested type.
			/// </summary>
			internal override object ValidateRecord(Type def)
			{
				if (m_ProducerInterpreter.m_MethodSingleton[m_AccountInterpreter] == null)
				{
					return null;
				}
				return ExcludeRecord().ValidateRecord(def);
			}

			/// <summary>
			/// Each call reads the entry again, so a write made through another reference is seen.
			/// </summary>
			internal override MapMethodClass ExcludeRecord()
			{
				if (m_ProducerInterpreter.m_MethodSingleton[m_AccountInterpreter] == null)
				{
					// An empty entry reads as a fresh CandidateInterpreter built with null, so
					// callers always get a value object.
					return new CandidateInterpreter(null);
				}
				// ExcludeRecord is called on the stored value too, so a chain of references
				// collapses to the final value.
				return m_ProducerInterpreter.m_MethodSingleton[m_AccountInterpreter].ExcludeRecord();
			}

			/// <summary>
			/// Answers for the value the entry currently holds, not for the reference itself.
			/// </summary>
			internal override bool InsertRecord()
			{
				return ExcludeRecord().InsertRecord();
			}

			/// <summary>
			/// Two slot references are equal only when the slot indices and m_ProducerInterpreter
			/// match. A non-reference or a different reference kind is never equal.
			/// </summary>
			internal override bool QueryRecord(MapMethodClass instance)
			{
				if (instance.PopRecord())
				{
					if (instance is PoolInterpreter)
					{
						PoolInterpreter poolInterpreter = (PoolInterpreter)instance;
						if (poolInterpreter.m_AccountInterpreter == m_AccountInterpreter && poolInterpreter.m_ProducerInterpreter == m_ProducerInterpreter)
						{
							return true;
						}
						return false;
					}
					return false;
				}
				return false;
			}

			/// <summary>
			/// Exact negation of QueryRecord: anything other than a PoolInterpreter with the same
			/// index and owner counts as different.
			/// </summary>
			internal override bool ReflectRecord(MapMethodClass param)
			{
				if (param.PopRecord())
				{
					if (param is PoolInterpreter)
					{
						PoolInterpreter poolInterpreter = (PoolInterpreter)param;
						if (poolInterpreter.m_AccountInterpreter != m_AccountInterpreter || poolInterpreter.m_ProducerInterpreter != m_ProducerInterpreter)
						{
							return true;
						}
						return false;
					}
					return true;
				}
				return true;
			}

			internal override bool RestartRecord()
			{
				return ExcludeRecord().RestartRecord();
			}
		}

		/// <summary>
		/// Reference to one element, at index _IssuerInterpreter, of an Array. Reads wrap the
		/// current element and writes store into the array itself.
		/// </summary>
		internal class QueueStrategySerializer : AdapterWrapperStructBuilder
		{
			/// <summary>
			/// The target array. Its element type decides how values are converted on write and
			/// wrapped on read.
			/// </summary>
			private Array _PrototypeInterpreter;

			/// <summary>
			/// Element index in the target array, checked by Array only when it is read or written.
			/// </summary>
			internal int _IssuerInterpreter;

			public QueueStrategySerializer(int remove_ASSETAt, Array ivk)
			{
				_PrototypeInterpreter = ivk;
				_IssuerInterpreter = remove_ASSETAt;
				_InterceptorInterpreter = MethodSignatureFields._ValInterpreter;
			}

			internal override nint ConnectConfiguration()
			{
				throw new NotSupportedException();
			}

			/// <summary>
			/// Assignment from the same kind retargets to that array and index. Any other value is
			/// stored into the element, with no flag check of the kind PoolInterpreter makes.
			/// </summary>
			internal override void EnableRecord(MapMethodClass res)
			{
				if (res is QueueStrategySerializer)
				{
					_PrototypeInterpreter = ((QueueStrategySerializer)res)._PrototypeInterpreter;
					_IssuerInterpreter = ((QueueStrategySerializer)res)._IssuerInterpreter;
				}
				else
				{
					CustomizeConfiguration(res);
				}
			}

			internal override void SetupRecord(MapMethodClass res)
			{
				CustomizeConfiguration(res);
			}

			/// <summary>
			/// The value is converted to the array's element type before the store. Array.SetValue
			/// throws if the index is out of range or the value does not fit the element type.
			/// </summary>
			internal override void CustomizeConfiguration(MapMethodClass ident)
			{
				_PrototypeInterpreter.SetValue(ident.ValidateRecord(_PrototypeInterpreter.GetType().GetElementType()), _IssuerInterpreter);
			}

			internal override object ValidateRecord(Type param)
			{
				return ExcludeRecord().ValidateRecord(param);
			}

			/// <summary>
			/// Reads the element on every call and wraps it with ViewModel for the element type. A
			/// later write through any reference to this element is seen on the next read.
			/// </summary>
			internal override MapMethodClass ExcludeRecord()
			{
				Type param = _PrototypeInterpreter.GetType().GetElementType();
				object target = _PrototypeInterpreter.GetValue(_IssuerInterpreter);
				return ViewModel(param, target);
			}

			internal override bool InsertRecord()
			{
				return ExcludeRecord().InsertRecord();
			}

			/// <summary>
			/// Two element references are equal only when the index matches and both point at the
			/// same array instance.
			/// </summary>
			internal override bool QueryRecord(MapMethodClass item)
			{
				if (item.PopRecord())
				{
					if (item is QueueStrategySerializer)
					{
						QueueStrategySerializer queueStrategySerializer = (QueueStrategySerializer)item;
						if (queueStrategySerializer._IssuerInterpreter != _IssuerInterpreter)
						{
							return false;
						}
						// This is a reference comparison of the Array objects, so two distinct
						// arrays with equal contents count as different.
						if (queueStrategySerializer._PrototypeInterpreter != _PrototypeInterpreter)
						{
							return false;
						}
						return true;
					}
					return false;
				}
				return false;
			}

			internal override bool ReflectRecord(MapMethodClass asset)
			{
				if (asset.PopRecord())
				{
					if (asset is QueueStrategySerializer)
					{
						QueueStrategySerializer queueStrategySerializer = (QueueStrategySerializer)asset;
						if (queueStrategySerializer._IssuerInterpreter != _IssuerInterpreter)
						{
							return true;
						}
						if (queueStrategySerializer._PrototypeInterpreter != _PrototypeInterpreter)
						{
							return true;
						}
						return false;
					}
					return true;
				}
				return true;
			}

			internal override bool RestartRecord()
			{
				return ExcludeRecord().RestartRecord();
			}
		}

		internal partial class VisitorInterpreter : AdapterWrapperStructBuilder
		{
			/// <summary>
			/// Field descriptor paired with adapterInterpreter in this reference kind.
			/// </summary>
			internal FieldInfo composerInterpreter;

			/// <summary>
			/// Object paired with composerInterpreter.
			/// </summary>
			internal object adapterInterpreter;
		}
	}
}
