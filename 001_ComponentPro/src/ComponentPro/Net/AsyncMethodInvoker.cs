/*
 * Runs a method through reflection on a thread-pool thread and pairs it with an IAsyncResult,
 * giving the sessions their Begin and End methods. BeginInvoke queues the call and returns at
 * once. The worker records what the method threw, signals completion and only then calls the
 * callback. EndInvoke accepts only a result that BeginInvoke made for the same target and method,
 * lets it be ended once, blocks until the worker has signalled, and rethrows the recorded
 * exception. AsyncMethodCompletedEventArgs only carries such a result to a Completed event.
 */
using System;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading;

namespace ComponentPro.Net
{
    /// <summary>
    /// Runs a method of an object on a worker thread for the Begin and End methods of the sessions.
    /// </summary>
    internal static class AsyncMethodInvoker
    {
        /// <summary>
        /// Starts <paramref name="method"/> on <paramref name="target"/> with <paramref name="args"/>;
        /// <paramref name="callback"/> is called when it ends.
        /// </summary>
        public static IAsyncResult BeginInvoke(object target, AsyncCallback callback, object state, MethodInfo method, object[] args)
        {
            // The result exists before the work is queued, so the caller holds it even if the
            // method finishes first.
            MethodAsyncResult result = new MethodAsyncResult(target, method, state);
            ThreadPool.QueueUserWorkItem(delegate
            {
                try
                {
                    method.Invoke(target, args);
                }
                catch (TargetInvocationException ex)
                {
                    // Reflection wraps whatever the invoked method throws in
                    // TargetInvocationException; keeping the inner exception makes EndInvoke
                    // rethrow what the method itself threw.
                    result.Error = ex.InnerException;
                }
                // Completion is signalled before the callback runs, so a callback that calls
                // EndInvoke returns without blocking.
                result.Complete();
                if (callback != null)
                {
                    callback(result);
                }
            });
            return result;
        }

        /// <summary>
        /// Waits for the method that <paramref name="asyncResult"/> stands for and throws its exception.
        /// </summary>
        public static void EndInvoke(object target, IAsyncResult asyncResult, MethodInfo method)
        {
            if (asyncResult == null)
            {
                throw new ArgumentNullException("asyncResult");
            }
            MethodAsyncResult result = asyncResult as MethodAsyncResult;
            // Checking both the target and the method stops a result from one Begin call being
            // ended through another object or another End method.
            if (result == null || result.Target != target || result.Method != method)
            {
                throw new ArgumentException("The asyncResult did not originate from the matching Begin method on this object.", "asyncResult");
            }
            // Exchange sets Ended to 1 and returns its old value in one step, so of two racing End
            // calls only the first goes on.
            if (Interlocked.Exchange(ref result.Ended, 1) != 0)
            {
                throw new InvalidOperationException("The End method can only be called once for each asynchronous operation.");
            }
            // Returns at once if Complete has already run, else blocks the caller until the worker
            // calls it.
            result.AsyncWaitHandle.WaitOne();
            if (result.Error != null)
            {
                // Capture and Throw keep the exception's original stack trace, which throwing
                // result.Error directly would replace with this line.
                ExceptionDispatchInfo.Capture(result.Error).Throw();
            }
        }

        /// <summary>
        /// CompletedSynchronously is always false because BeginInvoke always runs the method on a
        /// pool thread.
        /// </summary>
        private sealed class MethodAsyncResult : IAsyncResult
        {
            /// <summary>
            /// EndInvoke waits on _done; _completed is volatile so IsCompleted, read on any thread,
            /// sees the worker's write.
            /// </summary>
            private readonly ManualResetEvent _done = new ManualResetEvent(false);
            private volatile bool _completed;
            public readonly object Target;
            public readonly MethodInfo Method;
            public Exception Error;
            public int Ended;

            public MethodAsyncResult(object target, MethodInfo method, object state)
            {
                Target = target;
                Method = method;
                AsyncState = state;
            }

            public void Complete()
            {
                _completed = true;
                _done.Set();
            }

            public object AsyncState { get; private set; }

            public WaitHandle AsyncWaitHandle
            {
                get { return _done; }
            }

            public bool CompletedSynchronously
            {
                get { return false; }
            }

            public bool IsCompleted
            {
                get { return _completed; }
            }
        }
    }

    /// <summary>
    /// Carries the result of an asynchronous operation to its Completed event.
    /// </summary>
    public class AsyncMethodCompletedEventArgs : EventArgs
    {
        private readonly IAsyncResult _asyncResult;

        public AsyncMethodCompletedEventArgs(IAsyncResult asyncResult)
        {
            _asyncResult = asyncResult;
        }

        public IAsyncResult AsyncResult
        {
            get { return _asyncResult; }
        }
    }
}
