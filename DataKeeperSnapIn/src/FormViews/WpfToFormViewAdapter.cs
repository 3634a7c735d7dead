/*
 * Hosts a WPF user control of type T inside an MMC form view. On initialization it passes the host
 * window handle to the snap-in, fills the ElementHost with a new T, and hands the view to that
 * control through IFormViewControl.Initialize. Any exception during that setup is logged and not
 * rethrown.
 */
using System;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using log4net;
using Microsoft.ManagementConsole;
using System.Windows;

namespace DorneVik.FormViews
{
    class WpfToFormViewAdapter<T> : FormView where T : UserControl, IFormViewControl, new()
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(WpfToFormViewAdapter<T>));
        private UserControl ctrl;

        public WpfToFormViewAdapter()
        {
        }

        protected override void OnShutdown(SyncStatus status)
        {
            base.OnShutdown(status);

            if (log.IsDebugEnabled) log.Debug("OnShutdown");
        }

        protected override void OnInitialize(AsyncStatus status)
        {
            base.OnInitialize(status);
            try
            {
                if (log.IsDebugEnabled) log.Debug("OnInitialize");
                DataKeeperSnapIn.InitMmcHandle(Control.Handle);
                // The view's Control is treated as an ElementHost, which carries the WPF child.
                var eh = Control as ElementHost;

                eh.Dock = System.Windows.Forms.DockStyle.Fill;
                ctrl = new T();
                eh.Child = ctrl;
                if (log.IsDebugEnabled) log.Debug("    Form created " + ctrl.GetType().ToString());

                // The generic constraint requires T to implement IFormViewControl, so this cast
                // succeeds for ctrl.
                var responder = this.ctrl as IFormViewControl;
                responder.Initialize(this);
                if (log.IsDebugEnabled) log.Debug("    Form initialized");

            }
            catch (Exception e)
            {
                log.Error("Failed to Initialize form/ctrl", e);
            }
        }
    }
}
