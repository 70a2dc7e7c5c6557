using System;
using System.Windows.Threading;

namespace Aufgaben.Classes
{
    /// <summary>
    /// One-shot delay: <see cref="Run"/> (re)starts it, and after the delay <see cref="OnRaise"/>
    /// fires once on the thread that created it (the UI thread).
    /// </summary>
    public class TimerNotifier
    {
        private readonly DispatcherTimer _timer;

        public TimerNotifier(TimeSpan delay)
        {
            _timer = new DispatcherTimer { Interval = delay };
            _timer.Tick += (_, _) =>
            {
                _timer.Stop();
                OnRaise?.Invoke(this, EventArgs.Empty);
            };
        }

        public event EventHandler? OnRaise;

        public void SetDelay(TimeSpan delay) => _timer.Interval = delay;

        public void Run()
        {
            _timer.Stop();
            _timer.Start();
        }
    }
}
