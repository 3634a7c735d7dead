// STAND-IN: the client library of the replication engine. Every call works on the engine state
// that all processes share (see EngineState.cs) and answers with the Windows error codes the
// real service uses; a new instance is made for every call, so the object keeps only the server
// that openClient named.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SDRClient.Engine;

namespace SDRClient
{
    /// <summary>
    /// Most calls go through OnServer, which looks up the server that openClient stored. It then
    /// runs a lambda under EngineState.Read, or EngineState.Change for calls that alter state, and
    /// answers ERROR_INVALID_HANDLE when no stored server is found. OnVolume, OnMirrors and OnJob
    /// narrow that to a volume, its matching mirrors or a stored job, each with its own not-found
    /// code. Mirror states and settings are written at both ends through Peer; the other end's copy
    /// changes only when its server is reachable. Results go into the objects or ref arguments the
    /// caller passes, and the ref getters leave their argument unchanged when the call fails.
    /// </summary>
    public class ClientLibEmService : EmService
    {
        private const uint ERROR_FILE_NOT_FOUND = 2;
        private const uint ERROR_INVALID_HANDLE = 6;
        private const uint ERROR_NOT_READY = 21;
        private const uint ERROR_NOT_SUPPORTED = 50;
        private const uint ERROR_BAD_NETPATH = 53;
        private const uint ERROR_ALREADY_ASSIGNED = 85;
        private const uint ERROR_INVALID_PARAMETER = 87;
        private const uint ERROR_ALREADY_EXISTS = 183;
        private const uint ERROR_NOT_FOUND = 1168;
        private const uint RPC_S_SERVER_UNAVAILABLE = 1722;
        private const uint WSFC_PROTECTED = 0x80;
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        private string server;

        public uint openClient(String machineName)
        {
            return EngineState.Read(state =>
            {
                ServerState found = state.FindServer(machineName);
                if (found == null)
                {
                    return ERROR_BAD_NETPATH;
                }
                if (!found.Reachable)
                {
                    return RPC_S_SERVER_UNAVAILABLE;
                }
                server = found.Name;
                return 0u;
            });
        }

        public void closeClient()
        {
            server = null;
        }

        public uint getServiceInfo(EmServiceInfo serviceInfo)
        {
            return OnServer(false, (state, s) =>
            {
                serviceInfo.ServiceDescription = s.Description;
                serviceInfo.ServiceVersion = s.Version;
                serviceInfo.ServiceBuildNumber = s.Build;
                serviceInfo.DriverVersion = s.DriverVersion;
                serviceInfo.DriverBuildNumber = s.DriverBuild;
                serviceInfo.VolBitMap = s.Volumes.Aggregate(0u, (map, v) => map | 1u << (Char.ToUpperInvariant(v.Letter[0]) - 'A'));
                serviceInfo.ServiceStartTime = Seconds(s.Started);
                serviceInfo.LastModified = Seconds(s.Modified);
                serviceInfo.ServerDNSName = s.DnsName;
                serviceInfo.TargetDispatchPort = s.DispatchPort;
                return 0u;
            });
        }

        public uint getVolumeInfo(Char volumeLetter, EmVolumeInfo volumeInfo)
        {
            return OnVolume(false, volumeLetter, (state, s, v) => v.Online ? Fill(state, s, v, volumeInfo) : ERROR_NOT_READY);
        }

        public unsafe void populateVolumeInfo(_EMCTRL_VOL_INFO_2* rawVolumeInfo, _EMCTRL_RESYNC_STATUS* rawResyncStatus, BaseEmVolumeInfo baseVolInfo, EmVolumeInfo volumeInfo)
        {
            throw new NotSupportedException("The stand-in engine has no driver structures");
        }

        public uint getVolumeList(List<EmVolumeInfo> volInfoList)
        {
            return OnServer(false, (state, s) =>
            {
                if (s.Volumes.Any(v => !v.Online))
                {
                    return ERROR_NOT_READY;
                }
                foreach (VolumeState v in s.Volumes)
                {
                    var info = new EmVolumeInfo();
                    Fill(state, s, v, info);
                    volInfoList.Add(info);
                }
                return 0u;
            });
        }

        public uint getExtendedVolumeInfo(Char volumeLetter, EmExtendedVolumeInfo extendedVolumeInfo)
        {
            return OnVolume(false, volumeLetter, (state, s, v) =>
            {
                if (String.IsNullOrEmpty(v.DiskGuid))
                {
                    return ERROR_NOT_SUPPORTED;
                }
                extendedVolumeInfo.DiskGuid = v.DiskGuid;
                extendedVolumeInfo.VolumeOffset = v.VolumeOffset;
                extendedVolumeInfo.InternalDiskId = v.InternalDiskId;
                return 0u;
            });
        }

        public uint pauseMirror(Char driveLetter, String targetSystem)
        {
            return OnMirrors(driveLetter, targetSystem, (state, v, t) => SetState(t, MirrorState.Paused, state, v));
        }

        public uint continueMirror(Char driveLetter, String targetSystem)
        {
            return OnMirrors(driveLetter, targetSystem, (state, v, t) => SetState(t, MirrorState.Mirror, state, v));
        }

        public uint breakMirror(Char driveLetter, String targetSystem)
        {
            return OnMirrors(driveLetter, targetSystem, (state, v, t) => SetState(t, MirrorState.Broken, state, v));
        }

        public uint resyncMirror(Char driveLetter, String targetSystem)
        {
            return OnMirrors(driveLetter, targetSystem, (state, v, t) => SetState(t, MirrorState.Resync, state, v));
        }

        public uint lockVolume(Char driveLetter)
        {
            return OnVolume(true, driveLetter, (state, s, v) => { v.Locked = true; return 0u; });
        }

        public uint unlockVolume(Char driveLetter)
        {
            return OnVolume(true, driveLetter, (state, s, v) => { v.Locked = false; return 0u; });
        }

        /// <summary>
        /// Makes the source volume Source and the target volume Target, each with the other end in
        /// its target list. A new mirror resyncs, unless the options say it starts mirroring,
        /// paused or broken.
        /// </summary>
        public uint createMirror(Char sourceDriveLetter, Char targetDriveLetter, String sourceSystem, String targetSystem, Int32 mirrorType, UInt32 createFlags)
        {
            return OnVolume(true, sourceDriveLetter, (state, s, source) =>
            {
                ServerState targetServer = state.FindServer(targetSystem);
                if (targetServer == null)
                {
                    return ERROR_BAD_NETPATH;
                }
                if (!targetServer.Reachable)
                {
                    return RPC_S_SERVER_UNAVAILABLE;
                }
                VolumeState target = targetServer.FindVolume(targetDriveLetter);
                if (target == null)
                {
                    return ERROR_FILE_NOT_FOUND;
                }
                if (target == source || !Enum.IsDefined(typeof(MirrorKind), mirrorType) || mirrorType == 0)
                {
                    return ERROR_INVALID_PARAMETER;
                }
                if (source.Role == VolumeRole.Target || target.Role != VolumeRole.None)
                {
                    return ERROR_ALREADY_ASSIGNED;
                }
                if (source.Targets.Any(t => state.SameServer(t.System, targetSystem)))
                {
                    return ERROR_ALREADY_EXISTS;
                }
                MirrorState initial = (createFlags & 0x80) != 0 ? MirrorState.Broken
                                    : (createFlags & 0x40) != 0 ? MirrorState.Paused
                                    : (createFlags & 0x01) != 0 ? MirrorState.Mirror : MirrorState.Resync;
                var toTarget = new TargetState { System = targetSystem, Volume = target.Letter, Type = (MirrorKind)mirrorType };
                var toSource = new TargetState { System = String.IsNullOrEmpty(sourceSystem) ? s.Name : sourceSystem, Volume = source.Letter, Type = (MirrorKind)mirrorType };
                source.Role = VolumeRole.Source;
                source.Targets.Add(toTarget);
                target.Role = VolumeRole.Target;
                target.Targets.Add(toSource);
                SetState(toTarget, initial, state, source);
                return 0u;
            });
        }

        /// <summary>Takes the mirror out of both ends; a volume left with no mirror has no role.</summary>
        public uint deleteMirror(Char driveLetter, String targetSystem)
        {
            return OnMirrors(driveLetter, targetSystem, (state, v, t) =>
            {
                VolumeState peer;
                TargetState back = Peer(state, v, t, out peer);
                v.Targets.Remove(t);
                if (v.Targets.Count == 0)
                {
                    v.Role = VolumeRole.None;
                }
                if (back != null)
                {
                    peer.Targets.Remove(back);
                    if (peer.Targets.Count == 0)
                    {
                        peer.Role = VolumeRole.None;
                    }
                }
            });
        }

        public uint getAllIPNetworks(StringBuilder ipNetworks)
        {
            return OnServer(false, (state, s) => { ipNetworks.Append(String.Join(" ", s.Addresses.Where(a => !a.Contains(':')))); return 0u; });
        }

        public uint getAllIPV6Networks(StringBuilder ipNetworks)
        {
            return OnServer(false, (state, s) => { ipNetworks.Append(String.Join(" ", s.Addresses.Where(a => a.Contains(':')))); return 0u; });
        }

        public uint getCompressionRatio(Char driveLetter, String targetSystem, ref UInt32 ratio)
        {
            return ReadMirror(driveLetter, targetSystem, t => t.Compression, ref ratio);
        }

        public uint setCompressionRatio(Char driveLetter, String targetSystem, UInt32 ratio)
        {
            return OnBothEnds(driveLetter, targetSystem, t => t.Compression = ratio);
        }

        public uint getBandwidthLimit(Char driveLetter, String targetSystem, ref UInt32 limit)
        {
            return ReadMirror(driveLetter, targetSystem, t => t.Bandwidth, ref limit);
        }

        public uint setBandwidthLimit(Char driveLetter, String targetSystem, UInt32 limit)
        {
            return OnBothEnds(driveLetter, targetSystem, t => t.Bandwidth = limit);
        }

        public uint getDontFlushAsyncQueue(Char driveLetter, ref UInt32 enabled)
        {
            uint found = 0;
            uint result = OnVolume(false, driveLetter, (state, s, v) => { found = v.DontFlush ? 1u : 0u; return 0u; });
            enabled = result == 0 ? found : enabled;
            return result;
        }

        public uint setDontFlushAsyncQueue(Char driveLetter, UInt32 enabled)
        {
            return OnVolume(true, driveLetter, (state, s, v) => { v.DontFlush = enabled != 0; return 0u; });
        }

        /// <summary>
        /// Called on the target: the target volume becomes the source of its mirrors and each old
        /// source that can be reached becomes their target.
        /// </summary>
        public uint switchoverVolume(Char driveLetter, bool fastAndUnsafe)
        {
            return OnVolume(true, driveLetter, (state, s, v) =>
            {
                if (v.Role != VolumeRole.Target)
                {
                    return ERROR_INVALID_PARAMETER;
                }
                v.Role = VolumeRole.Source;
                foreach (TargetState t in v.Targets)
                {
                    VolumeState peer;
                    Peer(state, v, t, out peer);
                    if (peer != null)
                    {
                        peer.Role = VolumeRole.Target;
                    }
                    SetState(t, MirrorState.Mirror, state, v);
                }
                return 0u;
            });
        }

        /// <summary>Makes a source volume a target that waits, paused, for its source to continue.</summary>
        public uint prepSrcForSwitchover(Char driveLetter)
        {
            return OnVolume(true, driveLetter, (state, s, v) =>
            {
                if (v.Role != VolumeRole.Source)
                {
                    return ERROR_INVALID_PARAMETER;
                }
                v.Role = VolumeRole.Target;
                v.Targets.ForEach(t => { t.State = MirrorState.Paused; t.Resync = null; });
                return 0u;
            });
        }

        /// <summary>The jobs this server holds: those it stores and those that name it.</summary>
        public uint retrieveJobs(List<EmJob> jobs)
        {
            return OnServer(false, (state, s) =>
            {
                foreach (JobState job in state.Jobs.Where(j => Holds(state, s, j)))
                {
                    jobs.Add(ToEmJob(job, new EmJob()));
                }
                return 0u;
            });
        }

        public uint addJob(EmJob job)
        {
            return OnServer(true, (state, s) =>
            {
                var stored = new JobState { Id = Guid.NewGuid().ToString() };
                stored.Servers.Add(s.Name);
                state.Jobs.Add(FromEmJob(job, stored));
                job.Id = stored.Id;
                return 0u;
            });
        }

        public uint getJobById(EmJob job)
        {
            return OnJob(false, job, (state, stored) => { ToEmJob(stored, job); });
        }

        public uint removeJob(EmJob job)
        {
            return OnJob(true, job, (state, stored) => { state.Jobs.Remove(stored); });
        }

        /// <summary>A job updated to no endpoints at all is deleted.</summary>
        public uint updateJob(EmJob job)
        {
            return OnJob(true, job, (state, stored) =>
            {
                FromEmJob(job, stored);
                if (stored.Endpoints.Count == 0) state.Jobs.Remove(stored);
            });
        }

        /// <summary>
        /// With ulCheck set, answers 1 when the volume can be registered with the cluster both
        /// servers belong to; without, registers it (WSFC protected at both ends) and answers 1.
        /// </summary>
        public uint autoRegisterClusterVolume(String sourceServerName, String targetServerName, Char volumeRoot, UInt32 ulCheck)
        {
            uint answer = 0;
            EngineState.Change(state =>
            {
                ServerState source = state.FindServer(server);
                ServerState target = state.FindServer(targetServerName);
                VolumeState volume = source == null ? null : source.FindVolume(volumeRoot);
                if (volume == null || target == null || String.IsNullOrEmpty(source.Cluster) ||
                    !String.Equals(source.Cluster, target.Cluster, StringComparison.OrdinalIgnoreCase) || (volume.Attributes & WSFC_PROTECTED) != 0)
                {
                    return ERROR_NOT_SUPPORTED;
                }
                if (ulCheck == 0)
                {
                    volume.Attributes |= WSFC_PROTECTED;
                    foreach (TargetState t in volume.Targets.Where(t => state.FindServer(t.System) == target))
                    {
                        VolumeState peer = target.FindVolume(t.Volume[0]);
                        if (peer != null) peer.Attributes |= WSFC_PROTECTED;
                    }
                }
                answer = 1;
                return 0u;
            });
            return answer;
        }

        public uint getSnapshotLocation(Char driveLetter, ref String location)
        {
            string found = null;
            uint result = OnVolume(false, driveLetter, (state, s, v) => { found = v.SnapshotLocation; return 0u; });
            location = result == 0 ? found : location;
            return result;
        }

        public uint setSnapshotLocation(Char driveLetter, String location)
        {
            return OnVolume(true, driveLetter, (state, s, v) => { v.SnapshotLocation = location ?? ""; return 0u; });
        }

        public uint takeSnapshot(List<Char> volumes)
        {
            return OnVolumes(volumes, v => v.Snapshot = DateTime.UtcNow.ToString("o"));
        }

        public uint dropSnapshot(List<Char> volumes)
        {
            return OnVolumes(volumes, v => v.Snapshot = "");
        }

        public uint getConfigurationErrors(Dictionary<String, List<String>> errors)
        {
            return OnServer(false, (state, s) =>
            {
                foreach (ConfigErrorState error in s.ConfigErrors)
                {
                    errors[error.Type] = new List<string>(error.Args);
                }
                return 0u;
            });
        }

        private uint OnServer(bool change, Func<EngineState, ServerState, uint> work)
        {
            Func<EngineState, uint> call = state =>
            {
                ServerState s = state.FindServer(server);
                return s == null ? ERROR_INVALID_HANDLE : work(state, s);
            };
            return change ? EngineState.Change(call) : EngineState.Read(call);
        }

        private uint OnVolume(bool change, char letter, Func<EngineState, ServerState, VolumeState, uint> work)
        {
            return OnServer(change, (state, s) =>
            {
                VolumeState v = s.FindVolume(letter);
                return v == null ? ERROR_FILE_NOT_FOUND : work(state, s, v);
            });
        }

        private uint OnVolumes(List<char> letters, Action<VolumeState> work)
        {
            return OnServer(true, (state, s) =>
            {
                List<VolumeState> found = letters.Select(s.FindVolume).ToList();
                if (found.Contains(null))
                {
                    return ERROR_FILE_NOT_FOUND;
                }
                found.ForEach(work);
                return 0u;
            });
        }

        /// <summary>The mirrors of a volume to the target system, or to every target when it is null or empty.</summary>
        private uint OnMirrors(char letter, string targetSystem, Action<EngineState, VolumeState, TargetState> work, bool change = true)
        {
            return OnVolume(change, letter, (state, s, v) =>
            {
                List<TargetState> mirrors = v.Targets.Where(t => String.IsNullOrEmpty(targetSystem) || state.SameServer(t.System, targetSystem)).ToList();
                if (mirrors.Count == 0)
                {
                    return ERROR_NOT_FOUND;
                }
                mirrors.ForEach(t => work(state, v, t));
                return 0u;
            });
        }

        /// <summary>A setting of the mirror, left as it was when the call fails.</summary>
        private uint ReadMirror(char letter, string targetSystem, Func<TargetState, uint> read, ref uint value)
        {
            uint found = 0;
            uint result = OnMirrors(letter, targetSystem, (state, v, t) => found = read(t), false);
            value = result == 0 ? found : value;
            return result;
        }

        private uint OnBothEnds(char letter, string targetSystem, Action<TargetState> set)
        {
            return OnMirrors(letter, targetSystem, (state, v, t) =>
            {
                VolumeState peer;
                TargetState back = Peer(state, v, t, out peer);
                set(t);
                if (back != null) set(back);
            });
        }

        private uint OnJob(bool change, EmJob job, Action<EngineState, JobState> work)
        {
            return OnServer(change, (state, s) =>
            {
                JobState stored = state.Jobs.FirstOrDefault(j => String.Equals(j.Id, job.Id, StringComparison.OrdinalIgnoreCase));
                if (stored == null)
                {
                    return ERROR_FILE_NOT_FOUND;
                }
                work(state, stored);
                return 0u;
            });
        }

        /// <summary>
        /// The other end's view of the same mirror, when its server can be reached; peerVolume is
        /// the other end's volume, found even when it no longer lists the mirror.
        /// </summary>
        private static TargetState Peer(EngineState state, VolumeState volume, TargetState target, out VolumeState peerVolume)
        {
            peerVolume = null;
            ServerState peerServer = state.FindServer(target.System);
            if (peerServer == null || !peerServer.Reachable)
            {
                return null;
            }
            ServerState self = state.Servers.First(s => s.Volumes.Contains(volume));
            peerVolume = peerServer.FindVolume(target.Volume[0]);
            return peerVolume == null ? null : peerVolume.Targets.FirstOrDefault(t => t.Volume == volume.Letter && state.FindServer(t.System) == self);
        }

        /// <summary>Sets the state at both ends; a resync starts from the first block.</summary>
        private static void SetState(TargetState target, MirrorState newState, EngineState state, VolumeState volume)
        {
            VolumeState peer;
            TargetState back = Peer(state, volume, target, out peer);
            foreach (TargetState end in new[] { target, back }.Where(t => t != null))
            {
                end.State = newState;
                end.Resync = null;
                if (newState == MirrorState.Resync)
                {
                    ulong blocks = Math.Max(1, volume.Size / 65536);
                    end.Resync = new ResyncState
                    {
                        Phase = 1, Pass = 1, TotalBlocks = blocks, DirtyBlocks = blocks, Started = DateTime.UtcNow,
                        LastTime = DateTime.UtcNow, Ends = DateTime.UtcNow.AddSeconds(state.ResyncSeconds)
                    };
                }
            }
        }

        /// <summary>
        /// A volume that a job names as the shared ("D") partner of a volume with a role is locked
        /// behind it and reports itself a target.
        /// </summary>
        private static uint Fill(EngineState state, ServerState s, VolumeState v, EmVolumeInfo info)
        {
            bool shared = state.Jobs.SelectMany(j => j.Endpoints).Any(e => e.SyncType == "D" &&
                state.FindServer(e.RightServerName) == s && e.RightVolumePath.StartsWith(v.Letter, StringComparison.OrdinalIgnoreCase) &&
                HasRole(state, e.LeftServerName, e.LeftVolumePath));
            info.VolumeLetter = Char.ToUpperInvariant(v.Letter[0]);
            info.MirrorRole = (int)(v.Role == VolumeRole.None && shared ? VolumeRole.Target : v.Role);
            info.VolumeLabel = v.Label;
            info.VolumeFileSystem = v.FileSystem;
            info.TotalSpace = v.Size;
            info.Attributes = v.Attributes;
            info.LastModified = Seconds(v.Modified);
            info.NumTargets = (uint)v.Targets.Count;
            info.TargetInfo = v.Targets.Select(t => new EmTargetInfo
            {
                TargetSystem = t.System,
                TargetVolumeLetter = Char.ToUpperInvariant(t.Volume[0]),
                MirrorState = (int)t.State,
                MirrorType = (int)t.Type,
                ResyncInfo = t.Resync == null ? null : new EmResyncStatus
                {
                    ResyncPhase = t.Resync.Phase, Pass = t.Resync.Pass, TotalBlocks = t.Resync.TotalBlocks,
                    DirtyBlocks = t.Resync.DirtyBlocks, CurrentBlock = t.Resync.CurrentBlock, NewWrites = t.Resync.NewWrites,
                    ResyncStartTime = Seconds(t.Resync.Started), LastResyncTime = Seconds(t.Resync.LastTime)
                }
            }).ToList();
            return 0;
        }

        private static bool HasRole(EngineState state, string serverName, string path)
        {
            ServerState server = state.FindServer(serverName);
            VolumeState volume = server == null || path.Length == 0 ? null : server.FindVolume(path[0]);
            return volume != null && volume.Role != VolumeRole.None;
        }

        private static ulong Seconds(DateTime time)
        {
            return time <= Epoch ? 0 : (ulong)(time.ToUniversalTime() - Epoch).TotalSeconds;
        }

        private static bool Holds(EngineState state, ServerState s, JobState job)
        {
            return job.Servers.Any(n => state.FindServer(n) == s) ||
                   job.Endpoints.Any(e => state.FindServer(e.LeftServerName) == s || state.FindServer(e.RightServerName) == s);
        }

        private static EmJob ToEmJob(JobState job, EmJob emJob)
        {
            emJob.Id = job.Id;
            emJob.Name = job.Name;
            emJob.Description = job.Description;
            emJob.Endpoints = job.Endpoints.Select(e => new EmEndpoint
            {
                LeftServerName = e.LeftServerName, LeftAddress = e.LeftAddress, LeftVolumePath = e.LeftVolumePath,
                RightServerName = e.RightServerName, RightAddress = e.RightAddress, RightVolumePath = e.RightVolumePath,
                SyncType = e.SyncType
            }).ToList();
            return emJob;
        }

        private static JobState FromEmJob(EmJob emJob, JobState job)
        {
            job.Name = emJob.Name ?? "";
            job.Description = emJob.Description ?? "";
            job.Endpoints = emJob.Endpoints.Select(e => new EndpointState
            {
                LeftServerName = e.LeftServerName ?? "", LeftAddress = e.LeftAddress ?? "", LeftVolumePath = e.LeftVolumePath ?? "",
                RightServerName = e.RightServerName ?? "", RightAddress = e.RightAddress ?? "", RightVolumePath = e.RightVolumePath ?? "",
                SyncType = e.SyncType ?? ""
            }).ToList();
            return job;
        }
    }
}
