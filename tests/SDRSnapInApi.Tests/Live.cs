using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using DorneVik.DataKeeper.SDR;
using SDRClient.Engine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DorneVik.DataKeeper.Tests
{
    /// <summary>
    /// DataKeeperService.Instance as the snap-in takes it, on a thread that pumps its Dispatcher,
    /// over the engine stand-in on a fresh copy of engine-state.xml, with NODE1 connected. The
    /// user settings (LastKnownServers) are kept in the same temp folder.
    /// </summary>
    public class Live
    {
        public DataKeeperService Service { get; private set; }
        public Dispatcher Dispatcher { get; private set; }

        public Live()
        {
            string folder = Path.Combine(Path.GetTempPath(), "dornevik-api-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "engine-state.xml"), Path.Combine(folder, "state.xml"));
            Environment.SetEnvironmentVariable(EngineState.StateVariable, Path.Combine(folder, "state.xml"));
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder);
            MonoSupport.MonoDispatcher.Install();

            ManualResetEvent started = new ManualResetEvent(false);
            Thread ui = new Thread(() =>
            {
                Service = DataKeeperService.Instance;
                Dispatcher = Dispatcher.CurrentDispatcher;
                started.Set();
                Dispatcher.Run();
            }) { IsBackground = true };
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            started.WaitOne();
            Service.ConnectToServer("NODE1");
        }

        /// <summary>Runs on the dispatcher's thread, as the snap-in's UI does.</summary>
        public void OnDispatcher(Action action)
        {
            Dispatcher.Invoke(DispatcherPriority.Send, action);
        }

        public IJob Job(string name)
        {
            return Service.Jobs.FirstOrDefault(j => j.Name == name);
        }

        public IVolume Volume(string server, string path)
        {
            return Service.Servers.Single(s => s.Name == server).Volumes.Single(v => v.Path == path);
        }

        /// <summary>Waits up to 60 s (several update passes) for the condition.</summary>
        public static void Eventually(Func<bool> condition)
        {
            DateTime end = DateTime.UtcNow.AddSeconds(60);
            while (!condition() && DateTime.UtcNow < end)
                Thread.Sleep(200);
            Assert.True(condition());
        }

        public static T Engine<T>(Func<EngineState, T> read)
        {
            return EngineState.Read(read);
        }

        public static VolumeState EngineVolume(string server, char letter)
        {
            return Engine(s => s.FindServer(server).FindVolume(letter));
        }
    }

    [CollectionDefinition("Live")]
    public class LiveCollection : ICollectionFixture<Live>
    {
    }
}
