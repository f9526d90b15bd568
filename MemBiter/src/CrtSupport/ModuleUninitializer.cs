/*
 * Runs registered cleanup callbacks when the application domain unloads or the process exits. The
 * static constructor builds the single instance, whose constructor subscribes
 * SingletonDomainUnload to both events. AddHandler pushes callbacks onto the underlying stack, and
 * SingletonDomainUnload invokes them. Both paths hold the same static lock, so registration and
 * invocation never interleave.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace CrtSupport
{
    internal class ModuleUninitializer : System.Collections.Stack
    {
        [System.Security.SecuritySafeCritical]
        internal void AddHandler(System.EventHandler handler)
        {
            bool lockTaken = false;
            // Makes the following try/finally a constrained execution region, so the finally that
            // releases the lock is prepared in advance.
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                // lockTaken becomes true only once the lock is held, so the finally calls Exit
                // only for a lock actually taken.
                Monitor.Enter(ModuleUninitializer.@lock, ref lockTaken);
                System.Runtime.CompilerServices.RuntimeHelpers.PrepareDelegate(handler);
                this.Push(handler);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(ModuleUninitializer.@lock);
                }
            }
        }

        internal static ModuleUninitializer _ModuleUninitializer;

        [System.Security.SecurityCritical]
        static ModuleUninitializer(){
            // The lock is created before the instance, so AddHandler called on the singleton
            // always finds it set.
            ModuleUninitializer.@lock = new Object();
            ModuleUninitializer._ModuleUninitializer = new ModuleUninitializer();
        }

        private static Object @lock;

        [System.Security.SecuritySafeCritical]
        private ModuleUninitializer()
        {
            System.EventHandler value = this.SingletonDomainUnload;
            AppDomain.CurrentDomain.DomainUnload += value;
            AppDomain.CurrentDomain.ProcessExit += value;
        }

        [System.Runtime.ConstrainedExecution.PrePrepareMethod]
        [System.Security.SecurityCritical]
        private void SingletonDomainUnload(object source, System.EventArgs arguments)
        {
            bool lockTaken = false;
            System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
                Monitor.Enter(ModuleUninitializer.@lock, ref lockTaken);
                // The stack enumerator yields the newest entry first. Callbacks therefore run in
                // reverse order of registration: handlers added as A then B run as B, A.
                System.Collections.IEnumerator enumerator = base.GetEnumerator();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        ((System.EventHandler)enumerator.Current)(source, arguments);
                    }
                }
                finally
                {
                    IDisposable disposable = enumerator as IDisposable;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(ModuleUninitializer.@lock);
                }
            }
        }
    }

    [Serializable]
    internal class OpenMPWithMultipleAppdomainsException : Exception
    {
        /// <summary>
        /// Rebuilds the exception from serialized data.
        /// </summary>
        protected OpenMPWithMultipleAppdomainsException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
            : base(info, context)
        {
        }

        public OpenMPWithMultipleAppdomainsException()
        {
        }
    }
}
