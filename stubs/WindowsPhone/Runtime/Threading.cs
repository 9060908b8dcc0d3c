// Stand-in for the Windows Phone SDK: the one UI thread, its Dispatcher, SynchronizationContext and DispatcherTimer.
using System.Collections.Generic;
using System.Threading;
using PhoneStandIn;

namespace System.Windows.Threading
{
    /// <summary>Runs queued work on the UI thread; the phone is idle when nothing is queued, running or awaited
    /// by an async void method, or when the UI thread waits in MessageBox.Show.</summary>
    public sealed class Dispatcher
    {
        internal static Dispatcher Main { get; private set; }

        readonly object _gate = new object();
        readonly Queue<Action> _queue = new Queue<Action>();
        readonly Thread _thread;
        int _operations;
        bool _busy, _blocked, _stopped;

        Dispatcher()
        {
            _thread = new Thread(Loop) { IsBackground = true, Name = "UI" };
        }

        /// <summary>Stops the current UI thread (its queue is dropped) and starts a new one.</summary>
        internal static Dispatcher StartNew()
        {
            Main?.Stop();
            Main = new Dispatcher();
            Main._thread.Start();
            return Main;
        }

        public bool CheckAccess() => Thread.CurrentThread == _thread;

        public DispatcherOperation BeginInvoke(Action a)
        {
            Change(() => { if (!_stopped) _queue.Enqueue(a); });
            return new DispatcherOperation();
        }

        void Loop()
        {
            SynchronizationContext.SetSynchronizationContext(new UiContext(this));
            while (true)
            {
                Action a;
                lock (_gate)
                {
                    while (_queue.Count == 0 && !_stopped) Monitor.Wait(_gate);
                    if (_stopped) return;
                    a = _queue.Dequeue();
                    _busy = true;
                }
                try { a(); }
                catch (Exception e) { if (Main == this) Phone.Unhandled(e); }
                Change(() => _busy = false);
            }
        }

        void Change(Action a)
        {
            lock (_gate) { a(); Monitor.PulseAll(_gate); }
        }

        internal bool Blocked { get { lock (_gate) return _blocked; } set { Change(() => _blocked = value); } }
        internal void Operation(int delta) => Change(() => _operations += delta);
        internal void Stop() => Change(() => { _stopped = true; _queue.Clear(); });

        /// <summary>Waits until the app is idle (or stopped); false when it is still busy after the timeout.</summary>
        internal bool WaitIdle(TimeSpan timeout)
        {
            long end = Environment.TickCount64 + (long)timeout.TotalMilliseconds;
            lock (_gate)
                while (!(_stopped || _blocked || _queue.Count == 0 && !_busy && _operations == 0))
                {
                    long left = end - Environment.TickCount64;
                    if (left <= 0) return false;
                    Monitor.Wait(_gate, (int)Math.Min(left, int.MaxValue));
                }
            return true;
        }
    }

    public sealed class DispatcherOperation { }

    /// <summary>Posts `await` continuations to the dispatcher and counts pending async void methods.</summary>
    sealed class UiContext : SynchronizationContext
    {
        readonly Dispatcher _dispatcher;

        public UiContext(Dispatcher dispatcher) { _dispatcher = dispatcher; }

        public override void Post(SendOrPostCallback d, object state) => _dispatcher.BeginInvoke(() => d(state));

        public override void Send(SendOrPostCallback d, object state)
        {
            if (_dispatcher.CheckAccess()) { d(state); return; }
            using var done = new ManualResetEventSlim();
            _dispatcher.BeginInvoke(() => { try { d(state); } finally { done.Set(); } });
            done.Wait();
        }

        public override void OperationStarted() => _dispatcher.Operation(1);
        public override void OperationCompleted() => _dispatcher.Operation(-1);
        public override SynchronizationContext CreateCopy() => this;
    }

    /// <summary>Raises Tick on the UI thread every Interval while enabled (a running timer does not keep the phone busy);
    /// it stops when the phone starts anew.</summary>
    public class DispatcherTimer
    {
        static readonly HashSet<DispatcherTimer> Running = new HashSet<DispatcherTimer>();
        readonly Dispatcher _dispatcher = Dispatcher.Main;
        Timer _timer;

        public TimeSpan Interval { get; set; }
        public bool IsEnabled => _timer != null;
        public event EventHandler Tick;

        public void Start()
        {
            Stop();
            var period = Interval > TimeSpan.Zero ? Interval : TimeSpan.FromMilliseconds(1);
            Timer timer = null;
            timer = _timer = new Timer(_ =>
            {
                if (_dispatcher != Dispatcher.Main) Stop();
                else _dispatcher.BeginInvoke(() => { if (_timer == timer) Tick?.Invoke(this, EventArgs.Empty); });
            }, null, period, period);
            lock (Running) Running.Add(this);
        }

        public void Stop()
        {
            _timer?.Dispose();
            _timer = null;
            lock (Running) Running.Remove(this);
        }
    }
}
