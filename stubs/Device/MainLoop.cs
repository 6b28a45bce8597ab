// Phone stand-in: the phone's main (UI) thread. One thread runs every posted action and due timer
// in order and is the SynchronizationContext there, so awaits in the app continue on it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading;

namespace ObleVex.Device
{
    public sealed class MainLoop : SynchronizationContext
    {
        readonly object gate = new object();
        readonly Queue<Action> queue = new Queue<Action>();
        readonly List<(DateTime Due, Action Action)> timers = new List<(DateTime, Action)>();
        readonly Thread thread;
        readonly Action<Exception> onError;
        bool stopped, running;
        int asyncOperations;
        DateTime lastActivity = DateTime.UtcNow;

        /// <summary>Runs on the loop after each action, as a platform's layout pass would.</summary>
        public Action AfterEach;

        public MainLoop(Action<Exception> onError)
        {
            this.onError = onError;
            HttpRequests.Listen();
            thread = new Thread(Run) { IsBackground = true, Name = "main" };
            thread.Start();
        }

        public bool IsLoopThread => Thread.CurrentThread == thread;

        public override void Post(SendOrPostCallback d, object state) => Enqueue(() => d(state));
        public override void Send(SendOrPostCallback d, object state) => Invoke(() => d(state));
        public override SynchronizationContext CreateCopy() => this;
        // async void methods (event handlers) count themselves here while they run or await.
        public override void OperationStarted() => Interlocked.Increment(ref asyncOperations);
        public override void OperationCompleted() => Interlocked.Decrement(ref asyncOperations);

        public void Enqueue(Action action)
        {
            lock (gate) { queue.Enqueue(action); lastActivity = DateTime.UtcNow; Monitor.PulseAll(gate); }
        }

        /// <summary>Calls back after each interval on the loop while the callback returns true.</summary>
        public void StartTimer(TimeSpan interval, Func<bool> callback)
        {
            Action tick = null;
            tick = () => { if (callback()) At(DateTime.UtcNow + interval, tick); };
            At(DateTime.UtcNow + interval, tick);
        }

        void At(DateTime due, Action action)
        {
            lock (gate) { timers.Add((due, action)); Monitor.PulseAll(gate); }
        }

        /// <summary>Runs the action on the loop and waits for it; its exception is rethrown here.</summary>
        public void Invoke(Action action)
        {
            if (IsLoopThread) { action(); return; }
            Exception error = null;
            using var done = new ManualResetEventSlim();
            Enqueue(() => { try { action(); } catch (Exception e) { error = e; } finally { done.Set(); } });
            while (!done.Wait(100)) if (stopped) throw new InvalidOperationException("The phone is off.");
            if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
        }

        public T Invoke<T>(Func<T> func)
        {
            T result = default;
            Invoke(() => { result = func(); });
            return result;
        }

        void Run()
        {
            SetSynchronizationContext(this);
            while (true)
            {
                Action next = null;
                lock (gate)
                {
                    while (next == null && !stopped)
                    {
                        if (queue.Count > 0) { next = queue.Dequeue(); break; }
                        var now = DateTime.UtcNow;
                        int first = -1;
                        for (int i = 0; i < timers.Count; i++) if (first < 0 || timers[i].Due < timers[first].Due) first = i;
                        if (first >= 0 && timers[first].Due <= now) { next = timers[first].Action; timers.RemoveAt(first); break; }
                        var wait = first >= 0 ? timers[first].Due - now : TimeSpan.FromSeconds(1);
                        Monitor.Wait(gate, wait < TimeSpan.FromSeconds(1) ? wait : TimeSpan.FromSeconds(1));
                    }
                    if (stopped) return;
                    running = true;
                }
                try { next(); AfterEach?.Invoke(); }
                catch (Exception e) { onError(e); }
                lock (gate) { running = false; lastActivity = DateTime.UtcNow; Monitor.PulseAll(gate); }
            }
        }

        /// <summary>
        /// Waits until nothing is queued, no timer is due soon, no HTTP request is open and no event handler
        /// is still working (one that waits on a dialog, or has been silent for two seconds, counts as done).
        /// </summary>
        public bool WaitIdle(TimeSpan timeout, Func<bool> dialogPending)
        {
            var end = DateTime.UtcNow + timeout;
            lock (gate)
            {
                while (true)
                {
                    var now = DateTime.UtcNow;
                    var quiet = now - lastActivity;
                    bool busy = queue.Count > 0 || running || HttpRequests.Open > 0
                        || timers.Any(t => t.Due <= now.AddMilliseconds(200))
                        || quiet < TimeSpan.FromMilliseconds(150)
                        || (asyncOperations > 0 && quiet < TimeSpan.FromSeconds(2) && !dialogPending());
                    if (!busy || stopped) return true;
                    if (now >= end) return false;
                    Monitor.Wait(gate, 20);
                }
            }
        }

        public void Stop()
        {
            lock (gate) { stopped = true; queue.Clear(); timers.Clear(); Monitor.PulseAll(gate); }
        }

        /// <summary>Counts the app's HttpClient requests in flight, from the runtime's own diagnostic events.</summary>
        static class HttpRequests
        {
            public static int Open;
            static IDisposable subscription;

            public static void Listen()
            {
                if (subscription != null) return;
                subscription = DiagnosticListener.AllListeners.Subscribe(new Observer<DiagnosticListener>(listener =>
                {
                    if (listener.Name == "HttpHandlerDiagnosticListener")
                        listener.Subscribe(new Observer<KeyValuePair<string, object>>(e =>
                        {
                            if (e.Key.EndsWith("HttpRequestOut.Start")) Interlocked.Increment(ref Open);
                            else if (e.Key.EndsWith("HttpRequestOut.Stop")) Interlocked.Decrement(ref Open);
                        }));
                }));
            }
        }

        sealed class Observer<T> : IObserver<T>
        {
            readonly Action<T> next;
            public Observer(Action<T> next) => this.next = next;
            public void OnNext(T value) => next(value);
            public void OnError(Exception error) { }
            public void OnCompleted() { }
        }
    }
}
