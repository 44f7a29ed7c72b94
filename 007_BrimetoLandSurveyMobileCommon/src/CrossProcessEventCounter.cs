/*
 * Counts events across processes with a named semaphore. Increment raises the semaphore count, and
 * a timer started by Start polls that count. When the count has grown past the last value seen,
 * the timer raises CountIncremented with the change. Stop or Close ends the polling, and Close
 * stops the timer before releasing the handle.
 */
namespace Brimeto.LandSurveyMobile.Common
{
  using System;
  using System.Runtime.InteropServices;
  using System.Threading;

  public class CrossProcessEventCounter : WaitHandle
  {
    private int oldCount = 0;
    private bool handling = false;
    private object handlerLock = new object();
    // Event indicating that the Count has been incremented
    public event EventHandler CountIncremented;

    Timer eventTimer;
    
    public CrossProcessEventCounter(string name)
    {
      this.Handle = NativeMethods.CreateSemaphore(0, 100, int.MaxValue, name);
      // A zero handle means the named semaphore could not be created or opened, and the Win32
      // error code is put in the exception message.
      if (this.Handle == IntPtr.Zero)
      {
        throw new System.InvalidOperationException("CreateSemaphore failed: " + Marshal.GetLastWin32Error());
      }
    }

    private int Count
    {
      get
      {
        // Reads the count without changing it. With the semaphore at 4, the wait leaves 3, the
        // release reports 3 and restores 4, and ++ gives 4. If the wait fails, the last value seen
        // is returned.
        int count = oldCount;
        if (NativeMethods.WaitForSingleObject(this.Handle, 0) == NativeMethods.WAIT_OBJECT_0)
        {
          NativeMethods.ReleaseSemaphore(this.Handle, 1, out count);
          ++count;
        }

        return count;
      }
    }

    // Call to safely increment the event counter
    public void Increment()
    {
      int oldCount;
      NativeMethods.ReleaseSemaphore(this.Handle, 1, out oldCount);
    }

    public void Start(int rateMillisec)
    {
      lock (handlerLock)
      {
        // Resetting to 0 makes the first change after a start report a delta of 0.
        oldCount = 0;
        eventTimer = new Timer(TimerHandler, null, rateMillisec, rateMillisec);
      }
    }

    public void Stop()
    {
      lock (handlerLock)
      {
        if (eventTimer != null)
        {
          eventTimer.Dispose();
          eventTimer = null;
        }
      }
    }

    public override void Close()
    {
      // The timer is disposed first so that no tick queries the handle after it is closed.
      Stop();
      base.Close();
    }

    private void TimerHandler(object state)
    {
      // A tick that arrives while another is still handling returns at once instead of queuing
      // behind the lock.
      if (!handling && (eventTimer != null))
      {
        lock (handlerLock)
        {
          handling = true;

          int currentCount = Count;
          if (currentCount > oldCount)
          {
            int firstNewNotification = oldCount;

            // Update count so if event handler takes a while, we don't flood the message queue
            oldCount = currentCount;

            if (CountIncremented != null)
            {
              // Notify any receivers of the event
              int accumulatedCount = (firstNewNotification == 0) ? 0 : currentCount - firstNewNotification;
              // For example, oldCount 3 and currentCount 5 report a delta of 2.
              CountIncremented(this, accumulatedCount);
            }
          }

          handling = false;
        }
      }
    }

    /// <summary>
    /// Represents the method that will handle an EventCounter.CoundIncremented event.
    /// </summary>
    public delegate void EventHandler(object sender, int eventCountDelta);
  }
}
