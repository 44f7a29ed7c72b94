namespace Brimeto.LandSurveyMobile.Common
{
  using System;
  using System.Collections;
  using System.Diagnostics;
  using System.Runtime.InteropServices;

  /// <summary>
  /// Each instance owns one named event; the name is built from the application name, so two apps
  /// with different names never see each other.
  /// </summary>
  public class SingleApplication
  {
    // Variables
    private string appName;
    private IntPtr namedEventHandle;

    public SingleApplication(string applicationName)
    {
      namedEventHandle = IntPtr.Zero;
      appName = applicationName;
    }

    /// <summary>
    /// The event handle is held open for the process lifetime so later starts find the name;
    /// closing it here lets the next launch become the first instance again.
    /// </summary>
    ~SingleApplication()
    {
      if (namedEventHandle != IntPtr.Zero)
      {
        NativeMethods.CloseHandle(namedEventHandle);
        namedEventHandle = IntPtr.Zero;
      }
    }

    /// <summary>
    /// Detect instance and if there is one showit to the foreground and return true
    /// </summary>
    /// <returns>true if this application already running</returns>
    public bool SwitchToCurrentInstance()
    {
      // Stays 0 when the handle was already created, so a second call on the same object always
      // reports no other instance.
      int lastError = 0;

      // If the named event already exists (error 183), another instance is running.
      if (namedEventHandle == IntPtr.Zero)
      {
        namedEventHandle = NativeMethods.CreateEvent(IntPtr.Zero, true, false, "Brimeto_SingleApplicationEvent_" + appName);
        lastError = Marshal.GetLastWin32Error();
      }

      // If another instance detect it and show to user
      if (lastError == NativeMethods.ERROR_ALREADY_EXISTS)
      {
        // Get current instance
        Process currentInstance = GetCurrentInstanceWindowHandle(appName);

        // If an instance was running
        if (currentInstance != null && currentInstance.MainWindowHandle != IntPtr.Zero)
        {
          // Restore app window
          NativeMethods.ShowWindow(currentInstance.MainWindowHandle, 9);
          NativeMethods.SetForegroundWindow(currentInstance.MainWindowHandle);
        }
        // Returns true even when no window could be found or restored, so callers still exit as
        // the second instance.
        return true;
      }
      else if (lastError != 0)
      {
        // Any other nonzero error is raised in hexadecimal, for example 5 becomes "5" and 1450
        // becomes "5aa".
        throw new ApplicationException("Error occured accessing event: " + lastError.ToString("x"));
      }
      else
      {
        return false;    // no other instance
      }
    }

    // Determines if prior instance is running, if so window handle is returned
    private static Process GetCurrentInstanceWindowHandle(string programName)
    {
      // Matching is by executable name from the snapshot, and the current process id is excluded
      // so the first instance never finds itself.
      Process currentProcess = Process.GetCurrentProcess();

      try
      {
        ProcessEx[] runningProcesses = ProcessEx.GetProcesses();

        foreach (ProcessEx process in runningProcesses)
        {
          Process runningProcess = Process.GetProcessById((int)process.ProcessId);
          string runningProcessName = process.ProcessName;

          // Ignore myself(the current instance)
          if ((runningProcess.Id != currentProcess.Id) && (runningProcessName.CompareTo(programName) == 0))
          {
            // If the processes are within the same assembly, consider them the same process
            // Use the process that is already running
            return runningProcess;
          }
        }
      }
      catch (Exception)
      {}

      // Also reached when the snapshot fails or any lookup throws, so callers must handle null.
      return null;
    }

    /// <summary>
    /// Emulates .NET 2.0 System.Diagnostics.Process class - at least the used used portions.
    /// </summary>
    private class ProcessEx
    {
      private string processName;
      private uint threadCount;
      private uint baseAddress;
      private uint processId;

      public ProcessEx()
      {
        threadCount=0;
        baseAddress=0;
        processId=0;
      }

      private ProcessEx(uint id, string procName, uint theThreadCount, uint theBaseAddress)
      {
        processId = id;
        processName = procName;
        threadCount = theThreadCount;
        baseAddress = theBaseAddress;
      }

      public override string ToString()
      {
        return processName;
      }

      public uint ProcessId
      {get{return processId;}}

      public uint BaseAddress
      {get{return baseAddress;}}

      public uint ThreadCount
      {get{return threadCount;}}

      public string ProcessName
      {get{return processName;}}

      public static ProcessEx[] GetProcesses()
      {
        ArrayList procList = new ArrayList();
        IntPtr snapshot = NativeMethods.CreateToolhelp32Snapshot(NativeMethods.SnapshotFlags.Process, 0);
        // A failed snapshot handle is zero or negative here, and then the method returns null
        // rather than an empty array.
        if (snapshot.ToInt32() > 0)
        {
          try
          {
            NativeMethods.PROCESSENTRY32 procInfo = new NativeMethods.PROCESSENTRY32();
            // The native call rejects the structure unless dwSize is set before the first call.
            procInfo.dwSize = (uint)Marshal.SizeOf(typeof(NativeMethods.PROCESSENTRY32));
            IntPtr retval = NativeMethods.Process32First(snapshot, ref procInfo);
            // Enumeration continues only while the call returns exactly 1; any other value ends
            // the list.
            while (retval.ToInt32() == 1)
            {
              ProcessEx proc = new ProcessEx(procInfo.th32ProcessID, procInfo.szExeFile, procInfo.cntThreads, procInfo.th32MemoryBase);
              procList.Add(proc);
              retval = NativeMethods.Process32Next(snapshot, ref procInfo);
            } // Iterating through current processes...
            return procList.ToArray(typeof(ProcessEx)) as ProcessEx[];
          } // Inner try block
          catch (Exception)
          {}
          finally
          {
            // The snapshot is closed on every path, including the early return from inside the
            // try.
            NativeMethods.CloseToolhelp32Snapshot(snapshot);
          }
        }
        return null;

      }
    }
  }
}
