// STAND-IN: the working Dispatcher.Invoke that the host of the API has on Windows (WPF's, on the
// thread of MMC that loads the snap-in). Mono's WindowsBase queues Invoke(priority, method) and
// then never returns: it pumps a frame of the calling thread's own dispatcher for good (and would
// throw NotImplementedException after it). The API's updater threads block on that call, so this
// patches that one method with Lib.Harmony to do what it promises: run the method on the
// dispatcher's thread (at once when already there) and hand back its result or its exception.
// The dispatcher's thread must still be pumped with Dispatcher.Run.
using System;
using System.Reflection;
using System.Threading;
using System.Windows.Threading;
using HarmonyLib;

namespace MonoSupport
{
    public static class MonoDispatcher
    {
        private static bool installed;

        /// <summary>
        /// Patches Dispatcher.Invoke(DispatcherPriority, Delegate) under Mono; does nothing on .NET
        /// Framework or when done before.
        /// </summary>
        public static void Install()
        {
            lock (typeof(MonoDispatcher))
            {
                if (installed || Type.GetType("Mono.Runtime") == null)
                    return;
                MethodInfo invoke = typeof(Dispatcher).GetMethod("Invoke", new[] { typeof(DispatcherPriority), typeof(Delegate) });
                new Harmony("MonoSupport.MonoDispatcher").Patch(invoke, new HarmonyMethod(typeof(MonoDispatcher).GetMethod("Invoke", BindingFlags.NonPublic | BindingFlags.Static)));
                installed = true;
            }
        }

        /// <summary>
        /// Replaces the original (returns false): the method runs on the dispatcher's thread and the
        /// caller waits for it.
        /// </summary>
        private static bool Invoke(Dispatcher __instance, DispatcherPriority priority, Delegate method, ref object __result)
        {
            if (__instance.CheckAccess())
            {
                __result = Run(method);
                return false;
            }
            object result = null;
            Exception error = null;
            using (ManualResetEvent done = new ManualResetEvent(false))
            {
                __instance.BeginInvoke(priority, (Action)delegate
                {
                    try
                    {
                        result = Run(method);
                    }
                    catch (Exception e)
                    {
                        error = e;
                    }
                    finally
                    {
                        done.Set();
                    }
                });
                done.WaitOne();
            }
            if (error != null)
                throw error;
            __result = result;
            return false;
        }

        private static object Run(Delegate method)
        {
            try
            {
                return method.DynamicInvoke();
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }
    }
}
