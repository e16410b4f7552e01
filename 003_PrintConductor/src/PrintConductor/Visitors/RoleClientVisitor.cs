/*
 * Defines a cloneable record with public fields for its kind (Regular, CustomText or CustomInfo),
 * two flags, three strings and two integers, plus static and instance methods that take an
 * IniFile, names and an integer. In this code the two factories and Clone return null, the bool
 * methods return true, and the void methods do nothing, so no field is ever filled from the
 * IniFile. The static constructor calls StubCandidateLicense.ViewStrategy once, before the type is
 * first used.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Utils;

namespace PrintConductor.Visitors {
  public class RoleClientVisitor : ICloneable {
    public enum Type {
      Regular,
      CustomText,
      CustomInfo,
   }

    static RoleClientVisitor() {
      PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
    }
    /// <summary>
    /// NoInlining keeps the JIT from inlining this and each method below, so each stays a separate
    /// call.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public RoleClientVisitor() {
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static RoleClientVisitor PostAccount(IniFile info, string counter, string pool, int var12_High) {
      return null;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static RoleClientVisitor NewAccount(IniFile item, string ord, int position_third) {
      return null;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public object Clone() {
      return null;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool RemoveAccount(RoleClientVisitor param) {
      return true;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    bool CheckAccount(IniFile config, string col, string tag, int def2high) {
      return true;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    bool MoveAccount(IniFile ini, string visitor, int size_temp) {
      return true;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    void PushAccount(IniFile info, string second, int c) {
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static List<RoleClientVisitor> AddAccount(IniFile setup, string pol, string field, List<RoleClientVisitor> second2) {
      return null;
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static void GetAccount(IniFile key, string counter, string field, List<RoleClientVisitor> setup2) {
    }
    /// <summary>
    /// Unless assigned, account holds Regular, the enum's zero value.
    /// </summary>
    public Type account;
    public bool _Creator = false;
    public string queue = null;
    public string method = null;
    public string _Wrapper = null;
    public int _Predicate = 0;
    public bool error = false;
    public int m_Val = 0;
  }
}
