using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Threading;
using DorneVik.DataKeeper;
using DorneVik.DataKeeper.SDR;
using log4net.Config;
using SDRSnapInApi.Tools;

namespace ScriptDialogExample
{
    /// <summary>
    /// Example: the API's script console (ScriptDialog), which nothing in the product opens. The
    /// service is taken as the snap-in takes it (DataKeeperService.Instance) on a thread that then
    /// pumps its Dispatcher, as the console hosting the snap-in does; the servers named on the
    /// command line are connected there. The dialog runs on the main thread.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            XmlConfigurator.Configure(new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScriptDialogExample.log4net.Config.xml")));
            MonoSupport.MonoDispatcher.Install();

            DataKeeperService service = null;
            ManualResetEvent started = new ManualResetEvent(false);
            Thread host = new Thread(() =>
            {
                service = DataKeeperService.Instance;
                foreach (string server in args)
                {
                    // As the snap-in's Connect to Server dialog: a server that fails is reported and the others go on.
                    try
                    {
                        service.ConnectToServer(server);
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message, server, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                started.Set();
                Dispatcher.Run();
            }) { Name = "Dispatcher", IsBackground = true };
            host.SetApartmentState(ApartmentState.STA);
            host.Start();
            started.WaitOne();

            Application.EnableVisualStyles();
            Application.Run(new ScriptDialog((SDRDataKeeperService)service, "IronPython"));
        }
    }
}
