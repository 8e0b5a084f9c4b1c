/*
 * Serialises use of the calculation DLL. The DLL keeps one feed and one set of results for the
 * whole process, so every sequence that loads a feed and reads what follows from it runs inside
 * one DllOperation scope. Scopes nest on one thread: a method that opens a scope may call others
 * that open their own. Property-change notifications raised inside a scope are held back until the
 * outermost scope of that thread closes, so no handler runs against a half-loaded feed.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace ThermoFAST
{
    /// <summary>
    /// Exclusive, re-entrant access to the calculation DLL.
    /// </summary>
    public static class DllOperation
    {
        private static readonly object gate = new object();
        [ThreadStatic] private static int depth;
        [ThreadStatic] private static List<Action> pending;

        /// <summary>
        /// Waits for the DLL and holds it until the returned scope is disposed.
        /// </summary>
        public static IDisposable Enter() => Enter(CancellationToken.None);

        /// <summary>
        /// Waits for the DLL, giving up with OperationCanceledException when token is cancelled,
        /// and holds it until the returned scope is disposed.
        /// </summary>
        public static IDisposable Enter(CancellationToken token)
        {
            while (!Monitor.TryEnter(gate, 50))
                token.ThrowIfCancellationRequested();
            depth++;
            return new Scope();
        }

        /// <summary>
        /// Runs a notification now, or, inside a scope, when the outermost scope of this thread
        /// closes.
        /// </summary>
        public static void Notify(Action action)
        {
            if (depth > 0)
                (pending ??= new List<Action>()).Add(action);
            else
                action();
        }

        private sealed class Scope : IDisposable
        {
            private bool disposed;

            public void Dispose()
            {
                if (disposed) return;
                disposed = true;
                List<Action> actions = null;
                if (--depth == 0)
                {
                    actions = pending;
                    pending = null;
                }
                Monitor.Exit(gate);
                actions?.ForEach(action => action());
            }
        }
    }
}
