using System;
using System.Windows.Threading;
namespace ImpressionScribe
{
  // This class works to debounce events
  // Whenever an event function calls this, it will wait until it hasn't been called for X milliseconds before executing the function
  // In other words, this will execute the function only after the call to the debounce has stopped being called for a certain amount of time
  //
  // E.g. ConnectServerManager subscribes to StateData.ProjectPropsChanged
  // These events can fire many times in quick succession.
  // Each event debounces the update, which starts a timer for 100ms (or whatever amount of time the developer chooses)
  // If another event happens before the timer has elapsed, the new function replaces the old one, and the timer starts over.
  // Therefore, only the last function call of such a burst is executed.
  //
  // This class may also be used to throttle - ie, run the function ONCE every X milliseconds, no more
  // The arguments in this case work in opposite ways (interval should be a shorter time, etc)
  // E.g. Throttle(100, (p) => ...) will execute once every 100ms at most, even if the function is called 1000 times per second

  public class DebounceDispatcher
  {
    #region Private Properties
    /// <summary>
    /// One timer per instance is shared by Debounce, Throttle and Cancel, so any call replaces
    /// whatever another scheduled.
    /// </summary>
    private DispatcherTimer timer;
    /// <summary>
    /// Starts a year back so the first Throttle waits the full interval.
    /// </summary>
    DateTime timerStarted { get; set; } = DateTime.UtcNow.AddYears(-1);
    #endregion

    #region Public Methods
    public void Debounce(int interval, Action<object> action, object param = null,
                  DispatcherPriority priority = DispatcherPriority.ApplicationIdle,
                  Dispatcher disp = null)
    {
      // kill pending timer and pending ticks
      timer?.Stop();
      timer = null;

      // Ticks run on the calling thread's dispatcher unless one is given.
      if (disp == null)
        disp = Dispatcher.CurrentDispatcher;

      // timer is recreated for each event and effectively
      // resets the timeout. Action only fires after timeout has fully
      // elapsed without other events firing in between
      timer = new DispatcherTimer(TimeSpan.FromMilliseconds(interval), priority, (s, e) =>
      {
        if (timer == null)
          return;

        timer?.Stop();
        // The timer is nulled before the action runs, so an action that debounces again starts a
        // fresh timer.
        timer = null;
        action.Invoke(param);

      }, disp);

      timer.Start();
    }
    public void Throttle(int interval, Action<object> action, object param = null,
              DispatcherPriority priority = DispatcherPriority.ApplicationIdle,
              Dispatcher disp = null)
    {
      // kill pending timer and pending ticks
      timer?.Stop();
      timer = null;

      if (disp == null)
        disp = Dispatcher.CurrentDispatcher;

      // if timeout is not up yet - adjust timeout to fire
      // with potentially new Action parameters           
      DateTime now = DateTime.UtcNow;
      // Example: with interval 100 and the current interval begun 30 ms ago, the timer fires in 70 ms. A call
      // 150 ms later keeps the full 100.
      if (now.Subtract(timerStarted).TotalMilliseconds < interval)
        interval -= (int)now.Subtract(timerStarted).TotalMilliseconds;
      else
        timerStarted = now;

      timer = new DispatcherTimer(TimeSpan.FromMilliseconds(interval), priority, (s, e) =>
      {
        if (timer == null)
          return;

        timer?.Stop();
        timer = null;
        action.Invoke(param);
      }, disp);

      timer.Start();
    }
    public void Cancel()
    {
      // kill pending timer and pending ticks
      timer?.Stop();
      timer = null;
    }
    #endregion
  }
}
