/*
 * Forwards directly to Task.Run and Task.Delay, so callers start background work or timed waits
 * through one static class.
 */
using System;
using System.Threading.Tasks;

namespace PandorasWallet
{
    public static class TaskEx
    {
        public static Task Run(Action action)
        {
            return Task.Run(action);
        }

        public static Task<T> Run<T>(Func<T> function)
        {
            return Task.Run(function);
        }

        /// <summary>
        /// Task.Delay rejects negative values except -1, which waits forever.
        /// </summary>
        public static Task Delay(int milliseconds)
        {
            return Task.Delay(milliseconds);
        }
    }
}
