/*
 * Declares the contract for reaching a volume mirroring service: opening and closing a client for
 * a machine, reading service and volume data, and managing mirrors, compression, bandwidth,
 * switchover, jobs, snapshots and configuration errors. Only openClient takes a machine name. The
 * other members identify volumes by drive letter and, for mirror operations, by a target system
 * string. Every member except closeClient and populateVolumeInfo returns a uint. Queries take
 * objects or collections that the caller creates, rather than returning new ones.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;


namespace SDRClient
{
    public interface EmService
    {
        uint openClient(String machineName);
        void closeClient();

        uint getServiceInfo(EmServiceInfo serviceInfo);

        /// <summary>
        /// MarshalAs only takes effect when a parameter crosses a native interop boundary. U2 sends
        /// the Char as a 2-byte unsigned value. In a plain managed call the attribute changes
        /// nothing.
        /// </summary>
        uint getVolumeInfo([MarshalAs(UnmanagedType.U2)]
            Char volumeLetter, EmVolumeInfo volumeInfo);

        /// <summary>
        /// Declared unsafe because it takes raw pointers, so callers need an unsafe context. The
        /// pointed-to structures must be unmanaged types and must stay valid and pinned for the
        /// whole call. It is the only member taking both a BaseEmVolumeInfo and an EmVolumeInfo.
        /// </summary>
        unsafe void populateVolumeInfo(
            _EMCTRL_VOL_INFO_2* rawVolumeInfo,
            _EMCTRL_RESYNC_STATUS* rawResyncStatus,
            BaseEmVolumeInfo baseVolInfo,
            EmVolumeInfo volumeInfo
        );

        uint getVolumeList(List<EmVolumeInfo> volInfoList);

        uint getExtendedVolumeInfo([MarshalAs(UnmanagedType.U2)]
                                   Char volumeLetter,
                                   EmExtendedVolumeInfo extendedVolumeInfo);

        uint pauseMirror([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem);

        uint continueMirror([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem);

        uint breakMirror([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem);

        uint resyncMirror([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem);

        uint lockVolume([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter);

        uint unlockVolume([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter);

        uint createMirror([MarshalAs(UnmanagedType.U2)]
                          Char sourceDriveLetter,
                          [MarshalAs(UnmanagedType.U2)]
                          Char targetDriveLetter,
                          String sourceSystem,
                          String targetSystem,
                          Int32 mirrorType,
                          UInt32 createFlags);

        uint deleteMirror([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem);

        uint getAllIPNetworks(StringBuilder ipNetworks);
        uint getAllIPV6Networks(StringBuilder ipNetworks);

        /// <summary>
        /// ratio is a ref parameter, so the caller must assign it before the call, and the method
        /// may overwrite it. The same rule applies to getBandwidthLimit and getDontFlushAsyncQueue.
        /// </summary>
        uint getCompressionRatio([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem,
                        ref UInt32 ratio);

        uint setCompressionRatio([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem,
                        UInt32 ratio);

        uint getBandwidthLimit([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem,
                        ref UInt32 limit);

        uint setBandwidthLimit([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String targetSystem,
                        UInt32 limit);

        uint getDontFlushAsyncQueue([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        ref UInt32 enabled);

        uint setDontFlushAsyncQueue([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        UInt32 enabled);

        /// <summary>
        /// U1 marshals the bool as one byte across interop, not the default four-byte form.
        /// fastAndUnsafe is the only bool parameter in this interface.
        /// </summary>
        uint switchoverVolume([MarshalAs(UnmanagedType.U2)]
                              Char driveLetter,
                              [MarshalAs(UnmanagedType.U1)] bool fastAndUnsafe);

        uint prepSrcForSwitchover([MarshalAs(UnmanagedType.U2)]
                              Char driveLetter);
        
        /// <summary>
        /// [Out] is metadata for interop marshaling only. In a managed call the List is passed as
        /// an ordinary object reference either way, so the caller must pass a non-null list.
        /// </summary>
        uint retrieveJobs([Out]
                            List<EmJob> jobs);

        uint addJob(EmJob job);
        uint getJobById(EmJob job);
        uint removeJob(EmJob job);
        uint updateJob(EmJob job);

        uint autoRegisterClusterVolume(String sourceServerName,
                                        String targetServerName,
                                        [MarshalAs(UnmanagedType.U2)]Char volumeRoot,
                                        UInt32 ulCheck);

        /// <summary>
        /// location is a ref String, so the caller must assign it first, even to null, and the
        /// method may replace it with a different string.
        /// </summary>
        uint getSnapshotLocation([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        ref String location);

        uint setSnapshotLocation([MarshalAs(UnmanagedType.U2)]
                        Char driveLetter,
                        String location);

        uint takeSnapshot(List<Char> volumes);
        uint dropSnapshot(List<Char> volumes);

        /// <summary>
        /// A generic Dictionary cannot be marshaled by interop, so [Out] here has no marshaling
        /// effect. The caller supplies the dictionary instance.
        /// </summary>
        uint getConfigurationErrors([Out]
                        Dictionary<String, List<String>> errors);
    }
}
