/*
 * Declares the operations callers run against a replication service on a named server: volume
 * queries, mirror lifecycle, per-mirror tuning, switchover, jobs, snapshots and configuration
 * checks. It also defines the bit-flag options that tune mirror creation. Every method except
 * dumpInternalState and invalidate takes a server name. Mirror-level calls also take a volume, and
 * most take a target system naming the other end of the mirror. The enums used here for mirror
 * type come from the model namespace.
 */
using System;
using System.Collections.Generic;
using DorneVik.Model.DataReplication;

namespace DorneVik.DAO.DataReplication
{
    /// <summary>
    /// Each member is one distinct bit, so options combine with bitwise OR and are tested with AND
    /// or HasFlag. Default is zero and therefore means no option set. For example, NoResync | Soft
    /// gives 0x9.
    /// </summary>
    [Flags]
    public enum MirrorCreateOptions
    {
        Default                 = 0x00000000,
        NoResync                = 0x00000001,
        NoError                 = 0x00000002,
        BootRestrictions        = 0x00000004,
        Soft                    = 0x00000008,
        ReadBitmap              = 0x00000010,
        TargetUnknown           = 0x00000020,
        InitialStatePaused      = 0x00000040,
        InitialStateBroken      = 0x00000080
    };

    public interface SDRService
    {
        ServiceInfo getServiceInfo(string serverName);

        VolumeInfo getVolumeInfo(string serverName, string path);

        List<VolumeInfo> getVolumeList(string serverName);

        string getVolumeSignature(string serverName, string path);

        /// <summary>
        /// These calls address one mirror by its volume on serverName plus the targetSystem at the
        /// other end.
        /// </summary>
        uint pauseMirror(string serverName, string volume, string targetSystem);

        uint resumeMirror(string serverName, string volume, string targetSystem);

        uint breakMirror(string serverName, string volume, string targetSystem);

        uint resyncMirror(string serverName, string volume, string targetSystem);

        uint lockVolume(string serverName, string volume);

        uint unlockVolume(string serverName, string volume);

        /// <summary>
        /// createOptions accepts any OR-combination of MirrorCreateOptions; pass Default when none
        /// apply.
        /// </summary>
        uint createMirror(string serverName, string sourceServerName, string targetServerName, string sourceVolume, string targetVolume, MirrorType mirrorType, MirrorCreateOptions createOptions);

        uint deleteMirror(string serverName, string volume, string targetSystem);

        List<string> getAllIPNetworks(string serverName);

        List<string> getAllIPV6Networks(string serverName);

        /// <summary>
        /// Each getter and setter pair below addresses the same setting with the same volume and
        /// target arguments, so a value read by one can be written back through the other.
        /// </summary>
        uint getCompressionRatio(string serverName, string volume, string targetSystem);

        void setCompressionRatio(string serverName, string volume, string targetSystem, uint ratio);

        uint getBandwidthLimit(string serverName, string volume, string targetSystem);

        void setBandwidthLimit(string serverName, string volume, string targetSystem, uint limit);

        Boolean getDontFlushAsyncQueue(string serverName, string volume);

        void setDontFlushAsyncQueue(string serverName, string volume, Boolean enabled);

        /// <summary>
        /// switchoverVolume is addressed to the target server, while prepSrcForSwitchover is
        /// addressed to the source server of the same volume.
        /// </summary>
        void switchoverVolume(string targetServerName, string volume, Boolean fastAndUnsafe);

        void prepSrcForSwitchover(string sourceServerName, string volume);

        /// <summary>
        /// retrieveJob looks a job up by its string id, while addJob, removeJob and updateJob take
        /// the whole Job object.
        /// </summary>
        List<Job> retrieveJobs(string serverName);

        void addJob(string serverName, Job job);

        void removeJob(string serverName, Job job);

        Job retrieveJob(string serverName, string id);

        void updateJob(string serverName, Job job);

        /// <summary>
        /// These two take no server name, so they act on the implementation as a whole rather than
        /// on one server.
        /// </summary>
        void dumpInternalState();

        void invalidate();

        bool isServiceReachable(string serverName);

        /// <summary>
        /// The check and the registration take identical arguments, so the check can be run with
        /// the same values before registering.
        /// </summary>
        bool autoRegisterClusterVolumeCheck(string sourceServerName, string targetServerName, string volumeRoot);

        bool autoRegisterClusterVolume(string sourceServerName, string targetServerName, string volumeRoot);

        string getSnapshotLocation(string serverName, string volume);

        void setSnapshotLocation(string serverName, string volume, string location);

        /// <summary>
        /// Both snapshot calls act on a list of volumes on one server in a single call.
        /// </summary>
        void takeSnapshot(string serverName, List<string> volumes);

        void dropSnapshot(string serverName, List<string> volumes);

        List<string> getConfigurationErrors(string serverName);
    }
}
