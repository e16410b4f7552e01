/*
 * Extends XmlLogger with a set of entry points and runs one BroadcasterStruct step, once, before
 * the type is first used.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Utils;

using PrintConductor.Properties;
using PrintConductor.Serialization;
using PrintConductor.Structs;
namespace PrintConductor.Shared
{
  public class GlobalClient : XmlLogger
  {
      private InterpreterMerchantProperty m_ClassClient;
    /// <summary>
    /// NoInlining makes the JIT keep each of these methods as a separate call rather than folding
    /// it into its callers.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void InstantiateInstance()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public void PatchInstance()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal void PopInstance(string config)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal void FillInstance()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal void MoveInstance(InfoBridgeStruct first)
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal void OrderInstance(IniFile i, string pred)
    {
    }

    /// <summary>
    /// The runtime runs this once, before the first instance is created or static member accessed.
    /// </summary>
    static GlobalClient()
    {
        BroadcasterStruct.InterruptError();
    }
  }
}
