using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using DorneVik.Model.DataReplication;

namespace DorneVik.DataKeeper
{
    public enum MirrorRole
    {
        None = 0,
        Source = 1,
        Target = 2
    }

    public enum MirrorState
    {
        /// <summary>
        /// State values here are not the same as MirrorContainerStatus values. For example, Broken
        /// is 2 here and 3 there, so convert by name rather than by number.
        /// </summary>
        Active = 0,
        Paused = 1,
        Broken = 2,
        Resyncing = 3,
        /// <summary>
        /// None here means no mirror state. The parser treats a Source or Target with state None as
        /// not mirroring.
        /// </summary>
        None = 4,
        ResyncPending = 5
    }

    public enum MirrorContainerStatus
    {
        Mirroring = 0,
        Paused = 1,
        Resyncing = 2,
        Broken = 3,
        MissingMirror = 4,
        ResyncPending = 5,
        SharedWithNoMirror = 6
    }

    /// <summary>
    /// These bits have the same values as the WSFC and shared constants in StatusParser, so
    /// changing one set means changing the other.
    /// </summary>
    [Flags]
    internal enum AttributeFlags: UInt32
    {
        LIFEKEEPER = 0x00000020, // Volume Under Lifekeeper Protection
        WSFC = 0x00000080, // Volume Under Wsfc Protection
        SHARED = 0x00000100, // Volume Indicates Shared Storage
    }

    public interface IMirror : INotifyPropertyChanged
    {
        /// <summary>
        /// Breaks a mirror
        /// </summary>
        void Break();

        /// <summary>
        /// Pause a mirror
        /// </summary>
        void Pause();

        /// <summary>
        /// Reverse a mirror
        /// </summary>
        void Reverse();

        /// <summary>
        /// Resynchronize from beginning
        /// </summary>
        void Resynchronize();

        /// <summary>
        /// Continue/resume a mirorr
        /// </summary>
        void Continue();

        /// <summary>
        /// Lock a pending mirror
        /// </summary>
        void Lock();

        /// <summary>
        /// Unlock a pending mirror
        /// </summary>
        void Unlock();

        int Compression { get; set; }

        bool IsAsynchronous { get; set; }

        /// <summary>
        /// Is mirror locked, vi 's pending mirror
        /// </summary>
        bool IsLocked { get; }

        IJob Job { get; }

        int MaxBandwidthKbps { get; set; }

        IVolume Source { get; }

        /// <summary>
        /// One network connection is held per side of the mirror.
        /// </summary>
        NetworkConnection SourceNetworkConnection { get; }

        MirrorState State { get; }

        IVolume Target { get; }

        NetworkConnection TargetNetworkConnection { get; }

        ulong ResyncBytesRemaining { get; }

        bool UsingSharedDisk { get; }
    }

    public interface IJob : INotifyPropertyChanged
    {
        /// <summary>
        /// Breaks the entire job, or all appropriate mirrors
        /// </summary>
        void Break();

        /// <summary>
        /// Continue the entire job, or all appropriate mirrors
        /// </summary>
        void Continue();

        /// <summary>
        /// Pause the entire job, or all appropriate mirrors
        /// </summary>
        void Pause();

        /// <summary>
        /// Force a full resync on the entire job, or all appropriate mirrors
        /// </summary>
        void Resynchronize();

        /// <summary>
        /// Lock pending job
        /// </summary>
        void Lock();

        /// <summary>
        /// Unlock pending job
        /// </summary>
        void Unlock();

        bool CanAssignMirror(IMirror mirror);

        void AssignMirror(IMirror mirror);

        string Description { get; set; }

        string Name { get; set; }

        ObservableCollection<IMirror> Mirrors { get; }

        /// <summary>
        /// Shared relationships are listed separately from Mirrors.
        /// </summary>
        ObservableCollection<ConnectionPair> SharedRelationships { get; }

        List<ConnectionPair> PotentialMirrors { get; }

        MirrorContainerStatus Status { get; }
    }

	/// <summary>
	/// Interface describing the attributes available to a server.
	/// </summary>
	public interface IServer : INotifyPropertyChanged {

		/// <summary>
		/// The external IP (if applicable) of the server.
		/// </summary>
		string Address { get; }

		/// <summary>
		/// Informational data returned from the server.
		/// </summary>
		ServiceInformation ServiceInformation { get; }

		/// <summary>
		/// Multiple names --WSFC name May or may not match actual hostnameb--
		/// </summary>
		string Name { get; }

		/// <summary>
		/// A list of volumes that this server has access to.
		/// </summary>
		ObservableCollection<IVolume> Volumes { get; }

		List<NetworkConnection> NetworkConnections { get; }

		MirrorContainerStatus Status { get; }

		/// <summary>
		/// A variable that stores whether the server is alive or not (pingable).
		/// </summary>
		bool IsAlive { get; }

		/// <summary>
		/// Calls Service to take a point in time snapshot of a list of volumes.
		/// </summary>
		void TakeSnapshot ( List<IVolume> volumes );

		/// <summary>
		/// Calls Service to drop a point in time snapshot of a list of volumes.
		/// </summary>
		void DropSnapshot ( List<IVolume> volumes );
	};

	/// <summary>
	/// Interface describing RS Volumes
	/// </summary>
	public interface IVolume : INotifyPropertyChanged
    {
		string Name { get; }

		string FileSystem { get; }

		DateTime LastModified { get; }

		MirrorRole MirrorRole { get; }

		ObservableCollection<IMirror> Mirrors { get; }

		IServer Server { get; }

		ulong TotalFreeSpace { get; }

		ulong TotalSize { get; }

		string Path { get; }

		MirrorContainerStatus Status { get; }

		/// <summary>
		/// True if the Volume is under shared storage or WSFC protection.
		/// </summary>
		bool IsUnderHighAvailabilityProtection { get; }

		/// <summary>
		/// True if the Volume is under Lifekeeper Protection.
		/// </summary>
		bool IsLifeKeeperVolume { get; }

		/// <summary>
		/// True if the Volume is under WSFC Protection.
		/// </summary>
		bool IsWSFCVolume { get; }

		/// <summary>
		/// True if the Volume is under shared storage
		/// </summary>
		bool IsSharedVolume { get; }

		/// <summary>
		/// Volume attributes
		/// </summary>
		UInt32 Attributes { get; set; }

		/// <summary>
		/// Container indicating shared storage/WSFC protection (used for our own internal purposes)
		/// </summary>
		string Signature { get; }

		/// <summary>
		/// Tracks where the last snapshot of this Volume is stored.
		/// </summary>
		string SnapshotLocation { get; set; }

		/// <summary>
		/// Checks if volume matches the calling IVolume
		/// </summary>
		bool Matches ( IVolume other );
	}
}
