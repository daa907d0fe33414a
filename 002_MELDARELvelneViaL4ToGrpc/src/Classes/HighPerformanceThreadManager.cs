/*
 * Runs the long-lived tunnel loops each on a dedicated thread of their own, so a loop that blocks
 * on a socket never holds a pool thread, and raises the pool's minimum so the many short
 * continuations of those loops start without the pool's injection delay.
 */
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace MELDAREL.velneVia.L4ToGrpc.Classes
{
    public static class HighPerformanceThreadManager
    {
        /// <summary>
        /// Idempotent: the pool minimum only ever grows, and the connection limit is a process-wide
        /// setting.
        /// </summary>
        public static void OptimizeProcessForNetworking()
        {
            ThreadPool.GetMinThreads(out int workers, out int ports);
            int wanted = Math.Max(Environment.ProcessorCount * 8, 32);
            ThreadPool.SetMinThreads(Math.Max(workers, wanted), Math.Max(ports, wanted));
            ServicePointManager.DefaultConnectionLimit = Math.Max(ServicePointManager.DefaultConnectionLimit, 100);
        }

        /// <summary>
        /// The returned task completes when work's task completes, with its outcome, so callers can
        /// watch IsCompleted to see a loop end.
        /// </summary>
        public static Task RunCriticalAsync(Func<CancellationToken, Task> work, CancellationToken cancellationToken, string threadName)
        {
            return Task.Factory.StartNew(() =>
            {
                Thread.CurrentThread.Name ??= threadName;
                return work(cancellationToken);
            }, cancellationToken, TaskCreationOptions.LongRunning, TaskScheduler.Default).Unwrap();
        }
    }
}
