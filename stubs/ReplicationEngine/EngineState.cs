// STAND-IN: the replication engine's state. The real engine is a service and a driver on every
// server; this stand-in keeps what they would know - servers, their addresses and volumes,
// mirrors, jobs and per-volume settings - in one XML file that every process shares. The file is
// named by the environment variable DORNEVIK_ENGINE_STATE (default: DorneVikEngineState.xml in
// the temp folder) and is seeded from sample-state.xml when it does not exist. Addresses are data
// only: nothing is ever contacted.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Xml.Serialization;

namespace SDRClient.Engine
{
    public enum VolumeRole { None = 0, Source = 1, Target = 2 }

    public enum MirrorState { None = 0, Mirror = 1, Resync = 2, Broken = 3, Paused = 4, ResyncPending = 5 }

    public enum MirrorKind { None = 0, Sync = 1, Async = 2 }

    /// <summary>
    /// Everything the engines of all servers know, read and written as one file under a lock file,
    /// so each call sees what the calls before it did, whichever process made them.
    /// </summary>
    [XmlRoot("Engine")]
    public class EngineState
    {
        public const string StateVariable = "DORNEVIK_ENGINE_STATE";

        /// <summary>How long a resync takes before the mirror is mirroring again.</summary>
        [XmlAttribute] public int ResyncSeconds = 30;
        [XmlElement("Server")] public List<ServerState> Servers = new List<ServerState>();
        [XmlElement("Job")] public List<JobState> Jobs = new List<JobState>();

        public static string StatePath
        {
            get
            {
                string path = Environment.GetEnvironmentVariable(StateVariable);
                return String.IsNullOrEmpty(path) ? Path.Combine(Path.GetTempPath(), "DorneVikEngineState.xml") : path;
            }
        }

        public static T Read<T>(Func<EngineState, T> work)
        {
            return Use(false, work);
        }

        /// <summary>The state is written back only when the work returns 0 (success).</summary>
        public static uint Change(Func<EngineState, uint> work)
        {
            return Use(true, work);
        }

        private static T Use<T>(bool write, Func<EngineState, T> work)
        {
            string path = Path.GetFullPath(StatePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (AcquireLock(path + ".lock"))
            {
                var serializer = new XmlSerializer(typeof(EngineState));
                if (!File.Exists(path))
                {
                    using (Stream sample = typeof(EngineState).Assembly.GetManifestResourceStream("SDRClient.Engine.sample-state.xml"))
                    using (Stream file = File.Create(path))
                    {
                        sample.CopyTo(file);
                    }
                }
                EngineState state;
                using (Stream file = File.OpenRead(path))
                {
                    state = (EngineState)serializer.Deserialize(file);
                }
                state.Settle(DateTime.UtcNow);
                T result = work(state);
                if (write && Convert.ToUInt32(result) == 0)
                {
                    using (Stream file = File.Create(path + ".tmp"))
                    {
                        serializer.Serialize(file, state);
                    }
                    File.Delete(path);
                    File.Move(path + ".tmp", path);
                }
                return result;
            }
        }

        private static FileStream AcquireLock(string lockPath)
        {
            for (int attempt = 0; ; attempt++)
            {
                try
                {
                    return new FileStream(lockPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose);
                }
                catch (IOException) when (attempt < 1000)
                {
                    // A lock older than any call takes was left by a process that died.
                    var info = new FileInfo(lockPath);
                    if (info.Exists && info.LastWriteTimeUtc < DateTime.UtcNow.AddSeconds(-30))
                    {
                        File.Delete(lockPath);
                    }
                    Thread.Sleep(20);
                }
            }
        }

        /// <summary>Resyncs move on with the clock; a finished one leaves the mirror mirroring.</summary>
        private void Settle(DateTime now)
        {
            foreach (TargetState target in Servers.SelectMany(s => s.Volumes).SelectMany(v => v.Targets))
            {
                ResyncState resync = target.Resync;
                if (target.State != MirrorState.Resync || resync == null)
                {
                    continue;
                }
                if (now >= resync.Ends)
                {
                    target.State = MirrorState.Mirror;
                    target.Resync = null;
                    continue;
                }
                double done = Math.Max(0, (now - resync.Started).TotalSeconds / (resync.Ends - resync.Started).TotalSeconds);
                resync.CurrentBlock = (ulong)(resync.TotalBlocks * done);
                resync.DirtyBlocks = resync.TotalBlocks - resync.CurrentBlock;
                resync.LastTime = now;
            }
        }

        /// <summary>
        /// A server is named by its name, its DNS name, one of its addresses, or - for the one marked Local -
        /// by ".", "localhost", a loopback address or this machine's host name.
        /// </summary>
        public ServerState FindServer(string name)
        {
            if (String.IsNullOrEmpty(name))
            {
                return null;
            }
            ServerState found = Servers.FirstOrDefault(s => s.Answers(name));
            if (found == null && IsThisMachine(name))
            {
                found = Servers.FirstOrDefault(s => s.Local);
            }
            return found;
        }

        public bool SameServer(string one, string other)
        {
            ServerState server = FindServer(one);
            return String.Equals(one, other, StringComparison.OrdinalIgnoreCase) || (server != null && server == FindServer(other));
        }

        private static bool IsThisMachine(string name)
        {
            return new[] { ".", "localhost", "127.0.0.1", "::1", Environment.MachineName, Dns.GetHostName() }
                .Any(n => String.Equals(n, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class ServerState
    {
        [XmlAttribute] public string Name;
        /// <summary>The server that stands for this machine.</summary>
        [XmlAttribute] public bool Local;
        /// <summary>A server that is down answers no call.</summary>
        [XmlAttribute] public bool Reachable = true;
        /// <summary>The failover cluster the server belongs to, if any.</summary>
        [XmlAttribute] public string Cluster = "";
        [XmlAttribute] public string Description = "Replication service";
        [XmlAttribute] public string Version = "";
        [XmlAttribute] public uint Build;
        [XmlAttribute] public string DriverVersion = "";
        [XmlAttribute] public uint DriverBuild;
        [XmlAttribute] public string DnsName = "";
        [XmlAttribute] public ushort DispatchPort;
        [XmlAttribute] public DateTime Started;
        [XmlAttribute] public DateTime Modified;
        /// <summary>Networks as address/prefix length, IPv4 and IPv6.</summary>
        [XmlElement("Address")] public List<string> Addresses = new List<string>();
        [XmlElement("Volume")] public List<VolumeState> Volumes = new List<VolumeState>();
        [XmlElement("ConfigError")] public List<ConfigErrorState> ConfigErrors = new List<ConfigErrorState>();

        public bool Answers(string name)
        {
            return String.Equals(Name, name, StringComparison.OrdinalIgnoreCase) || String.Equals(DnsName, name, StringComparison.OrdinalIgnoreCase) ||
                   Addresses.Any(a => String.Equals(a.Split('/')[0], name, StringComparison.OrdinalIgnoreCase));
        }

        public VolumeState FindVolume(char letter)
        {
            return Volumes.FirstOrDefault(v => Char.ToUpperInvariant(v.Letter[0]) == Char.ToUpperInvariant(letter));
        }
    }

    public class VolumeState
    {
        [XmlAttribute] public string Letter;
        [XmlAttribute] public string Label = "";
        [XmlAttribute] public string FileSystem = "NTFS";
        [XmlAttribute] public ulong Size;
        /// <summary>0x20 LifeKeeper protected, 0x80 WSFC protected, 0x100 shared storage.</summary>
        [XmlAttribute] public uint Attributes;
        [XmlAttribute] public VolumeRole Role;
        [XmlAttribute] public DateTime Modified;
        /// <summary>An offline volume (a failed disk) makes the volume list and its own info fail.</summary>
        [XmlAttribute] public bool Online = true;
        [XmlAttribute] public bool Locked;
        [XmlAttribute] public bool DontFlush;
        [XmlAttribute] public string SnapshotLocation = "";
        /// <summary>When the snapshot of this volume was taken; empty when there is none.</summary>
        [XmlAttribute] public string Snapshot = "";
        [XmlAttribute] public string DiskGuid = "";
        [XmlAttribute] public ulong VolumeOffset;
        [XmlAttribute] public string InternalDiskId = "";
        /// <summary>This server's view of each mirror the volume takes part in.</summary>
        [XmlElement("Target")] public List<TargetState> Targets = new List<TargetState>();
    }

    /// <summary>The far end of a mirror, named by the address the mirror was created with.</summary>
    public class TargetState
    {
        [XmlAttribute] public string System;
        [XmlAttribute] public string Volume;
        [XmlAttribute] public MirrorState State;
        [XmlAttribute] public MirrorKind Type;
        [XmlAttribute] public uint Compression;
        [XmlAttribute] public uint Bandwidth;
        public ResyncState Resync;
    }

    public class ResyncState
    {
        [XmlAttribute] public int Phase;
        [XmlAttribute] public ulong Pass;
        [XmlAttribute] public ulong TotalBlocks;
        [XmlAttribute] public ulong DirtyBlocks;
        [XmlAttribute] public ulong CurrentBlock;
        [XmlAttribute] public ulong NewWrites;
        [XmlAttribute] public DateTime Started;
        [XmlAttribute] public DateTime LastTime;
        [XmlAttribute] public DateTime Ends;
    }

    public class ConfigErrorState
    {
        [XmlAttribute] public string Type;
        [XmlElement("Arg")] public List<string> Args = new List<string>();
    }

    public class JobState
    {
        [XmlAttribute] public string Id;
        [XmlAttribute] public string Name = "";
        [XmlAttribute] public string Description = "";
        /// <summary>The servers that hold the job.</summary>
        [XmlElement("Server")] public List<string> Servers = new List<string>();
        [XmlElement("Endpoint")] public List<EndpointState> Endpoints = new List<EndpointState>();
    }

    public class EndpointState
    {
        [XmlAttribute] public string LeftServerName = "";
        [XmlAttribute] public string LeftAddress = "";
        [XmlAttribute] public string LeftVolumePath = "";
        [XmlAttribute] public string RightServerName = "";
        [XmlAttribute] public string RightAddress = "";
        [XmlAttribute] public string RightVolumePath = "";
        [XmlAttribute] public string SyncType = "";
    }
}
