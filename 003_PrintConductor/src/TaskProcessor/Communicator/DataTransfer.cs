/*
 * Runs a helper executable as a child process and trades string queries and replies with it
 * through window messages. Set creates a message window owned by this object and records the
 * executable path. Execute starts the helper on demand and waits for it to report its own window.
 * It then checks that the helper is idle, sends the query as UTF-16 text in WM_COPYDATA, and polls
 * until the message hook marks a result as ready. The polling thread, the window hook and a
 * thread-pool callback that fires on process exit all share connected, clientWindow, resultReady
 * and resultCode, which is why those fields are volatile.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;

using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;

using Microsoft.Win32.SafeHandles;

///////////////////////////////////////////////////////////////////////////////

namespace TaskProcessor.Communicator
{
///////////////////////////////////////////////////////////////////////////////

using Utils = global::Utils;

///////////////////////////////////////////////////////////////////////////////

public class DataTransfer : IDisposable
{

private string errorDetails;
private string exePath;
private string resultData;
private int timeout;
private bool tlVisible;
/// <summary>
/// Window created by fakeWindow. It is passed to the helper on the command line and as wParam of
/// every message so the helper can reply. Zero means Set has not run or Clear has reset it.
/// </summary>
private volatile IntPtr hostWindow;
/// <summary>
/// Helper's window, learned from WM_NOTIFY_OWNER_IAMREADY. It stays zero until then and
/// ForceCloseProcess resets it to zero.
/// </summary>
private volatile IntPtr clientWindow;
/// <summary>
/// Counts queries sent since the last unexpected exit. OnProcessExited runs KillKnownApps only when
/// this is nonzero, then resets it.
/// </summary>
private volatile int executeCount;
private volatile bool connected;
/// <summary>
/// Cleared just before a query is sent. It is set again by the hook on a final reply or by
/// ForceCloseProcess, and either one ends Execute's wait loop.
/// </summary>
private volatile bool resultReady;
/// <summary>
/// Left true except during StopProcess's orderly shutdown, so an exit during that shutdown is not
/// handled as a crash.
/// </summary>
private volatile bool killOnExit;
/// <summary>
/// Set by the hook for intermediate data. Execute clears it, restarts its timeout count and hands
/// resultData to OnCallback.
/// </summary>
private volatile bool callbackPending;
/// <summary>
/// Preset to rc_PluginTerminatedUnexpectedly before each query. If the helper dies and
/// ForceCloseProcess ends the wait without a reply, that preset value is what Execute reports.
/// </summary>
private volatile Utils.ERetcode resultCode;
private Utils.FakeWindow fakeWindow;
private Process process;
private RegisteredWaitHandle exitWaitHandle;
private ManualResetEvent exitEvent;
protected Utils.Logger log;

public bool ReadyForWork
{
  // Both parts are needed: connected is set only after the startup handshake, while clientWindow
  // is zeroed whenever the helper is killed.
  get { return connected && clientWindow != IntPtr.Zero; }
}

public string ErrorDetails
{
  get { return errorDetails; }
  set { errorDetails = value; }
}

//

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public DataTransfer()
  {
    errorDetails = "";
    hostWindow = IntPtr.Zero;
    clientWindow = IntPtr.Zero;

    // Starting with resultReady true means nothing counts as pending before the first query.
    resultReady = true;
    killOnExit = true;
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public void Dispose()
  {
    // Clear stops the helper before the process object is released. The window object goes last
    // because Clear still uses it.
    Clear();
    process?.Dispose();

    fakeWindow?.Dispose();
  }

//

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public void Set(
                Utils.Logger log,
                string       exeFile,
                bool         pathIsAbsolute,
                int          timeout,
                bool         tlVisible)
  {
    // The window object is reused across calls. Clear tears down any earlier helper and window
    // before a new window is created, so calling Set again starts over.
    if (fakeWindow == null)
    {
      fakeWindow = new Utils.FakeWindow();
    }

    Clear();

    hostWindow = fakeWindow.Create();
    // The hook must be in place before the helper starts, because the helper's ready message
    // arrives through it.
    fakeWindow.Hook = OnWindowMessage;

    this.log = log;

    // The task process stands beside this library.
    exePath = pathIsAbsolute ? exeFile : 
      Path.GetDirectoryName(Assembly.GetExecutingAssembly()
          .Location) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(19476) + exeFile;
    
    this.timeout = timeout;
    this.tlVisible = tlVisible;
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public void Clear()
  {
    StopProcess();

    // The guard makes fakeWindow.Clear run at most once for each window Create made.
    if (hostWindow != IntPtr.Zero)
    {
      hostWindow = IntPtr.Zero;

      fakeWindow?.Clear();
    }
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public Utils.ERetcode Execute(
                string      queryData,
                out string result)
  {
    result = "";

    // The helper is started on the first call or after it was stopped. StartProcess passes on
    // OnLoad's code, which may be a failure.
    if (!connected)
    {
      var ec = StartProcess();

      if (ec != Utils.ERetcode.rc_Ok)
      {
        log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(89876) + Utils.Func.GetErrorCodeString(ec) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7844));

        return ec;
      }

      // Even when ec is rc_Ok, a process exit while OnLoad ran can already have cleared connected.
      if (!connected)
      {
        log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(89916));

        return Utils.ERetcode.rc_ConnectFailed;
      }
    }

    // tcmd_IsReady

    if (!ReadyForWork)
    {
      log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(89954));

      return Utils.ERetcode.rc_ConnectFailed;
    }

    // Counts sleep time only, in milliseconds, so real waits run somewhat longer than the limits
    // suggest.
    int timer = 0;

    var n = (int)Utils.NativeMethods.SendMessage(
      clientWindow, Common.WM_HOW_ARE_YOU,
      hostWindow, IntPtr.Zero);

    // The helper answers WM_HOW_ARE_YOU with HOW_ARE_YOU_REPLY when it is idle. Any other reply gives it up to 2 s to
    // become ready, or it is killed.
    if (n != Common.HOW_ARE_YOU_REPLY)
    {
      log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(89996));

      timer = 0;

      do
      {
        Thread.Sleep(10);

        OnWaitForTL();

        // The limit is crossed on the 201st step (2010 > 2000). The loop runs at least once and
        // leaves as soon as ReadyForWork holds.
        if ((timer += 10) > 2000)
        {
          log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90052));
          
          ForceCloseProcess();
          
          return Utils.ERetcode.rc_ConnectFailed;
        }
      }
      while (!ReadyForWork);

      log?.Ok(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90104));
    }

    executeCount++;

    // Per-query state is reset before sending, so no leftovers from the previous reply are
    // mistaken for this one's.
    resultReady = false;

    resultCode = Utils.ERetcode.rc_PluginTerminatedUnexpectedly;
    callbackPending = false;

    timer = 0;

    ErrorDetails = "";

    var ptrOut = IntPtr.Zero;
    try
    {
      // Encoding.Unicode gives UTF-16 with no terminator, and cbData is a byte count; for example
      // "abc" becomes 6 bytes. Replies are decoded the same way.
      var bytes = Encoding.Unicode.GetBytes(
          queryData);

      ptrOut = 
        Marshal.AllocHGlobal(bytes.Length);

      // The buffer only has to outlive the SendMessage call, which returns after the receiver has
      // handled WM_COPYDATA. The finally block frees it.
      Marshal.Copy(bytes, 0, ptrOut, bytes.Length);

      var valQry = new Utils.NativeMethods.COPYDATASTRUCT();

      valQry.dwData = IntPtr.Zero;
      valQry.cbData = bytes.Length;
      valQry.lpData = ptrOut;

      // A zero return is only logged, and the wait below still runs, so a query the helper never
      // took ends in a timeout.
      if (Utils.NativeMethods.SendMessage(
            clientWindow, 74 /* WM_COPYDATA */,
            hostWindow, ref valQry) == IntPtr.Zero)
      {
        log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90130));
      }

      // Any nonzero last error is only logged and does not stop the wait.
      var le = Marshal.GetLastWin32Error();

      if (le != 0)
      {
        log?.Error(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90176), le));
      }
    }
    catch (Exception ex)
    {
      log?.Error(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90260), 
          ex));
    }
    finally
    {
      if (ptrOut != IntPtr.Zero)
      {
        Marshal.FreeHGlobal(ptrOut);
      }
    }

    // Polls every 10 ms until the hook or ForceCloseProcess (for example from the exit callback)
    // sets resultReady. timeout is in milliseconds and is compared with the summed sleeps.
    while (!resultReady)
    {
      Thread.Sleep(10);

      OnWaitForTL();

      if ((timer += 10) > timeout)
      {
        ForceCloseProcess();

        log?.Warning(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90326), timeout));

        return Utils.ERetcode.rc_PluginTimeout;
      }

      if (IsCancelling())
      {
        ForceCloseProcess();
        
        log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90388));

        return Utils.ERetcode.rc_Cancel;
      }

      // Intermediate data restarts the timer, so timeout limits each gap between messages rather
      // than the whole query.
      if (callbackPending)
      {
        callbackPending = false;
        timer = 0;

        OnCallback(resultData);
      }
    }

    // Stays rc_UndefinedError unless the reply parses as INI text. It is used only in the restart
    // branch below.
    var ec2 = Utils.ERetcode.rc_UndefinedError;

    if (!Utils.StringExtensions.IsNullOrEmpty(
          resultData))
    {
      var ini = new Utils.IniFile();

      if (ini.LoadFromString(
          resultData))
      {
        ec2 = (Utils.ERetcode)ini.GetInt(
            qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(
          84728), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90432),
            0x55457272, 0);

        var errBlob = ini.GetBlob(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84728), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90450));
        // A missing blob or a null conversion both become an empty string.
        var serr = (errBlob == null ? null : Utils.StringExtensions.ToUnicodeString(errBlob, "")) ?? "";

        if (!Utils.StringExtensions.IsNullOrEmpty(
            serr))
        {
          log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(
            90470) + serr + "]");
        }

        var detailsBlob = ini.GetBlob(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84728), 
          qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90512));
        var serrd = (detailsBlob == null ? null : Utils.StringExtensions.ToUnicodeString(detailsBlob, "")) ?? "";

        if (!Utils.StringExtensions.IsNullOrEmpty(serrd))
        {
          // ErrorDetails was emptied before sending, so it now holds only this query's details.
          ErrorDetails = serrd;
          
          log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90540) + serrd + 
          "]");
        }
      }
    }

    // The raw reply is handed back even when the code below reports failure.
    result = resultData;

    // After a crash code the helper is stopped so the next Execute starts a fresh one. StopProcess
    // does nothing if ForceCloseProcess already disconnected it.
    if (resultCode == Utils.ERetcode.rc_PluginTerminatedUnexpectedly ||
        resultCode == Utils.ERetcode.rc_PluginMayBeDamaged)
    {
      log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90582) + Utils.Func.GetErrorCodeString(resultCode) + "]");

      StopProcess();
    }
    else if (resultCode == Utils.ERetcode.rc_PluginRestartRequest)
    {
      log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90610));

      // restart process

      if (ec2 != Utils.ERetcode.rc_UndefinedError)
      {
        resultCode = ec2;
      }

      StopProcess();
    }
    else if (resultCode == Utils.ERetcode.rc_Ok &&
          Utils.StringExtensions.IsNullOrEmpty(result))
    {
      log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90668));

      resultCode = Utils.ERetcode.rc_InternalError;
    }

    return resultCode;
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
~DataTransfer()
  {
    // The finalizer takes the same path as Dispose's Clear, so it may still message and kill the
    // helper.
    Clear();
  }

//

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
void StopProcess()
  {
    // If the handshake never completed there is nothing to release; ForceCloseProcess handles
    // half-started helpers.
    if (!connected)
    {
      return;
    }

    log?.Warning(
      qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90712));

    killOnExit = false; // disable dead process kill

    Utils.NativeMethods.SendMessage(
      clientWindow, Common.WM_RELEASE_ALL,
      hostWindow, IntPtr.Zero);

    var timer = 0;

    // The helper is given up to about 1000 ms to unload itself, typically by sending WM_NOTIFY_OWNER_IAMCLOSING. After
    // that it is killed regardless.
    while (connected)
    {
      Thread.Sleep(10);

      OnWaitForTL();

      if ((timer += 10) > 1000)
      {
        break;
      }
    }

    // This runs whether or not the helper disconnected in time. If WM_NOTIFY_OWNER_IAMCLOSING
    // already led to ForceCloseProcess, this call finds nothing left to do.
    ForceCloseProcess();

    killOnExit = true;
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
public void ForceCloseProcess()
  {
    // Repeated calls are harmless: once connected is false and process is null, the body is
    // skipped.
    if (connected || process != null)
    {
      log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90750));

      // Unregistering first keeps OnProcessExited from running for this deliberate kill.
      if (exitWaitHandle != null)
      {
        exitWaitHandle.Unregister(exitEvent);

        exitWaitHandle = null;
        exitEvent = null;
      }

      Utils.Func.KillProcess(
          process, false);
      process = null;

      clientWindow = IntPtr.Zero;
      connected = false;
      // Setting resultReady releases any Execute loop that is waiting. resultCode is left as it
      // is, so that loop returns the preset crash code.
      resultReady = true;
    }
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
Utils.ERetcode StartProcess()
  {
    if (connected)
    {
      return Utils.ERetcode.rc_Ok;
    }

    log?.Log(
      qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90786) + exePath + "]");

    process = null;

    try
    {
      // The task process reads the host window handle and the visible flag (1 or 0) from its
      // command line, in this order.
      process = Process.Start(
        exePath,
        string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90816), hostWindow, tlVisible ? 1 : 0));
    }
    catch (Exception ex)
    {
      log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90834) + exePath + "] [start failed: " + 
          ex.Message + "]");

      return Utils.ERetcode.rc_ExeLaunchError;
    }

    // The event's handle is swapped for the process handle without taking ownership. The wait is
    // registered with no timeout and fires once, when the process exits.
    exitEvent = new ManualResetEvent(true);
    exitEvent.SafeWaitHandle = new SafeWaitHandle(
          process.Handle, false);

    exitWaitHandle = ThreadPool.RegisterWaitForSingleObject(
        exitEvent,
      OnProcessExited,
        this,
      -1, true);

    var timer = 0;

    // Waits for the handshake that fills clientWindow. A null process means the exit callback has
    // already run ForceCloseProcess. The limit allows about 5000 steps of 2 ms.
    while (clientWindow == IntPtr.Zero)
    {
      Thread.Sleep(2);

      OnWaitForTL();

      if (process == null)
      {
        log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90900) + exePath + "]");

        return Utils.ERetcode.rc_ExeLaunchError;
      }

      if ((timer += 2) > 10000)
      {
        log?.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90956));

        ForceCloseProcess();

        return Utils.ERetcode.rc_ConnectFailed;
      }
    }

    // connected becomes true only here, after the handshake; OnLoad's result is then returned.
    connected = true;

    log?.Ok(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(91032));

    return OnLoad();
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
void OnProcessExited(
      object state,
      bool   timedOut)
  {
    log?.Warning(
    qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(91064));

    // During StopProcess killOnExit is false, so cleanup is left to its own ForceCloseProcess
    // call.
    if (killOnExit)
    {
      ForceCloseProcess();

      // Extra cleanup happens only if a query was sent since the last cleanup.
      if (executeCount > 0)
      {
        KillKnownApps();
        executeCount = 0;
      }
    }
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
IntPtr OnWindowMessage(
      IntPtr hwnd,   int msg,    IntPtr 
    wParam,   IntPtr 
    lParam,        ref bool handled)
  {
      // For the handshake, the helper sends its window in wParam and echoes the host window in
      // lParam.
      if (msg == Common.WM_NOTIFY_OWNER_IAMREADY && lParam == hostWindow)
      {
        handled = true;
        clientWindow = wParam;
        return IntPtr.Zero;
      }

      // Every other message is accepted only from the current helper window, so messages from a
      // killed helper are dropped.
      if (wParam != clientWindow)
      {
        return IntPtr.Zero;
      }

      handled = true;
      switch (msg)
      {
        case 74 /* query result */:
          try
          {
            var obj = 
              Marshal.PtrToStructure(lParam, typeof(Utils.NativeMethods.COPYDATASTRUCT));

            var valQry = (Utils.NativeMethods.COPYDATASTRUCT)obj;

            // dwData carries the reply code. rc_NoErr_CallbackData marks intermediate data that
            // does not end the wait.
            var qec = (Utils.ERetcode)(int)valQry.dwData;
            if (qec == Utils.ERetcode.rc_NoErr_CallbackData)
            {
              callbackPending = true;
            }
            else
            {
              resultReady = true;
              resultCode = qec;
            }

            // Each message overwrites resultData. The byte count is halved to get characters; for
            // example 10 bytes gives 5 characters.
            resultData = 
              Marshal.PtrToStringUni(valQry.lpData, valQry.cbData / sizeof(char));
          }
          catch (Exception ex)
          {
            log?.Error(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(91104), 
          ex));
          }
          
          // Returning 1 tells the sender the data was accepted.
          return (IntPtr)1;
          
        // The helper is announcing its own shutdown, so its state is torn down at once.
        case Common.WM_NOTIFY_OWNER_IAMCLOSING /* process unloaded */:
          ForceCloseProcess();
          
          break;
          
        default:
    {
    break;
    }
        }
      
      return IntPtr.Zero;
  }

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
void KillKnownApps()
  {
    // Logs how many known applications were killed and their names. Child processes of this
    // process are then killed by its id.
    var cleaner = new Utils.KnownAppsCleaner();
    if (
        cleaner.KillAll() > 0)
    {
      log?.Warning(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(91190), cleaner.killedNames.Count));
      foreach (var kn in cleaner.killedNames)
      {
        log?.Warning(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90834) + kn + 
    "]");
      }
    }

    Utils.Win32.KillAllSubprocessesByPid(
      Utils.NativeMethods.GetCurrentProcessId());
  }

//

[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
protected virtual bool IsCancelling()
  {
    // By default cancellation never happens. An override returning true makes Execute kill the
    // helper and return rc_Cancel.
    return false;
  }

/// <summary>
/// Runs right after the handshake. A result other than rc_Ok is passed out through StartProcess to
/// Execute.
/// </summary>
[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
protected virtual Utils.ERetcode OnLoad()
  {
    return Utils.ERetcode.rc_Ok;
  }

/// <summary>
/// Receives each intermediate reply while Execute is still waiting. The default does nothing.
/// </summary>
[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
protected virtual void OnCallback(
    string clbData)
  {
  }

/// <summary>
/// Called on every polling step of every wait loop here. The default does nothing.
/// </summary>
[System.Runtime.CompilerServices.MethodImpl(
     System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
protected virtual void OnWaitForTL()
  {
  }

}

///////////////////////////////////////////////////////////////////////////////

}

///////////////////////////////////////////////////////////////////////////////
