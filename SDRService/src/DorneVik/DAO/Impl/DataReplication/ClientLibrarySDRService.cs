/*
 * Wraps a native replication client in a service that reads service, volume, job and configuration
 * state and runs mirror, volume, snapshot and job commands on named servers. Every call takes the
 * one client object from the factory, locks on it, opens a connection to the server, makes one
 * client call, and closes the connection in a finally block. Non-zero codes from the client become
 * typed exceptions through throwIfNonZero. Results are mapped from the raw Em* structures into
 * model types, with UNIX-second timestamps turned into DateTime values. The runner methods hold
 * the lock, open and close sequence once, and the public operations pass a delegate holding only
 * their client call.
 */
using System;
using System.Collections.Generic;
using SDRClient;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.DataReplication.Exception;
using DorneVik.Model.DataReplication;
using System.Text;
using log4net;
using System.Linq;

namespace DorneVik.DAO.Impl.DataReplication
{
    /// <summary>
    /// Implements SDRService over the EmService client; volumes are passed to the client as a
    /// single character, the first one of each path string.
    /// </summary>
    public class ClientLibrarySDRService : SDRService
    {
        /// <summary>
        /// One logger shared by all instances; debug text is often built only when IsDebugEnabled,
        /// to skip string concatenation otherwise.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(ClientLibrarySDRService));

        /// <summary>
        /// Source of the EmService client; every operation asks it for an instance and locks on
        /// that instance, so callers that get the same instance are serialized.
        /// </summary>
        private EmServiceFactory emServiceFactory;

        public ClientLibrarySDRService(EmServiceFactory emServiceFactory)
        {
            // A null factory is rejected here, so the field is never null for the rest of the
            // object's life.
            if (emServiceFactory == null)
            {
                throw new NullReferenceException("emService factory can't be null");
            }

            this.emServiceFactory = emServiceFactory;
        }

        /// <summary>
        /// Opens a connection, fills an EmServiceInfo through the client, closes, and maps the
        /// result; a failed open or a non-zero query code throws before any mapping happens.
        /// </summary>
        public ServiceInfo getServiceInfo(string serverName)
        {
            log.Debug("Creating em service info (raw) to get populated");
            // Allocated before the lock because the client fills this object in place and it is
            // read after the lock is released.
            EmServiceInfo rawServiceInfo = new EmServiceInfo();

            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                // The open happens outside the try, so a failed open throws without calling
                // closeClient.
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode,"Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting service info");
                    errorCode = sdrClient.getServiceInfo(rawServiceInfo);
                    throwIfNonZero(errorCode, "getServiceInfo(...) failed");
                    log.Debug("Got the raw service info back");
                }
                finally
                {
                    // Runs whether the query succeeds or throws, so the connection is always
                    // closed before the lock is released.
                    sdrClient.closeClient();
                }
            }
            
            // Mapping happens after the lock is released, so the conversion does not hold up other
            // callers of the shared client.
            return createServiceInfo(rawServiceInfo);
        }
        
        public VolumeInfo getVolumeInfo(string serverName, String path)
        {
            // Checked first because path[0] below needs at least one character.
            throwIfInvalidVolumePath(path);

            log.Debug("Creating em volume info (raw) to get populated");
            EmVolumeInfo rawVolumeInfo = new EmVolumeInfo();
            
            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting volume info");
                    // Only the first character of the path reaches the client; for example
                    // "E:\data" is queried as 'E'.
                    errorCode = sdrClient.getVolumeInfo(path[0], rawVolumeInfo);
                    throwIfNonZero(errorCode, "getVolumeInfo(...) failed");
                    log.Debug("Got the raw volume info back");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }
            
            return createVolumeInfo(rawVolumeInfo);
        }
        
        /// <summary>
        /// The client appends one EmVolumeInfo per volume to the list; each is then mapped with
        /// createVolumeInfo, keeping the client's order.
        /// </summary>
        public List<VolumeInfo> getVolumeList(string serverName)
        {
            List<EmVolumeInfo> rawVolumeInfo = new List<EmVolumeInfo>();
            
            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting volume list");
                    errorCode = sdrClient.getVolumeList(rawVolumeInfo);
                    throwIfNonZero(errorCode, "getVolumeList(...) failed");
                    log.Debug("Got the raw volume info back");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            // Built after the lock is released; an empty raw list gives an empty result rather
            // than null.
            var volumeInfo = new List<VolumeInfo>();
            foreach (EmVolumeInfo info in rawVolumeInfo)
            {
                volumeInfo.Add(createVolumeInfo(info));
            }

            return volumeInfo;
        }
        
        /// <summary>
        /// Returns "DiskGuid:VolumeOffset:InternalDiskId" for the volume, or null when the client
        /// reports a non-zero code for the extended query.
        /// </summary>
        public string getVolumeSignature(string serverName, String path)
        {
            // Stays null unless the extended query succeeds.
            String signature = null;

            throwIfInvalidVolumePath(path);

            log.Debug("Creating em extended volume info (raw) to get populated");
            EmExtendedVolumeInfo rawVolumeInfo = new EmExtendedVolumeInfo();
            uint errCode = 0;
            
            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting extended volume info if available");
                    // The code is kept and not passed to throwIfNonZero, so a missing extended
                    // info becomes a warning and a null result instead of an exception; only a
                    // failed open throws.
                    errCode = sdrClient.getExtendedVolumeInfo(path[0], rawVolumeInfo);
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            if (errCode == 0)
            {
                // Example: a disk GUID g, offset 1048576 and disk id 3 give "g:1048576:3".
                signature = String.Format("{0}:{1}:{2}", rawVolumeInfo.DiskGuid, rawVolumeInfo.VolumeOffset, rawVolumeInfo.InternalDiskId);
            }
            else
            {
                log.WarnFormat("Extended volume info not available for volume '{0}' on server '{1}'", path, serverName);
            }

            return signature;
        }
        
        /// <summary>
        /// Pause runs without the target pre-lock; only resume and resync give runMirrorOperation
        /// the volume and target it needs for that step.
        /// </summary>
        public uint pauseMirror(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            // Null volume and target with false make runMirrorOperation skip the target lookup and
            // go straight to the client call under the lock.
            return runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Pausing mirror: " + serverName + "[" + volume + "] => " + targetSystem);
                                          return sdrClient.pauseMirror(volume[0], targetSystem);
                                      });
        }
        
        /// <summary>
        /// Passes volume, target and true, so runMirrorOperation first looks up the target and
        /// locks its volume on the target system before continuing the mirror.
        /// </summary>
        public uint resumeMirror(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            return runMirrorOperation(serverName, volume, targetSystem, true, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Resuming mirror: " + serverName + "[" + volume + "] => " + targetSystem);
                                          return sdrClient.continueMirror(volume[0], targetSystem);
                                      });
        }
        
        /// <summary>
        /// Same path as pauseMirror: no pre-lock, and a non-zero client code throws from
        /// runMirrorOperation.
        /// </summary>
        public uint breakMirror(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            return runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Breaking mirror: " + serverName + "[" + volume + "] => " + targetSystem);
                                          return sdrClient.breakMirror(volume[0], targetSystem);
                                      });
        }
        
        /// <summary>
        /// Like resumeMirror, this takes the target pre-lock step before the resync call.
        /// </summary>
        public uint resyncMirror(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            return runMirrorOperation(serverName, volume, targetSystem, true, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Resyncing mirror: " + serverName + "[" + volume + "] => " + targetSystem);
                                          return sdrClient.resyncMirror(volume[0], targetSystem);
                                      });
        }
        
        /// <summary>
        /// Runs on serverName itself with no mirror lookup; runMirrorOperation also calls this to
        /// lock a target volume on the target system.
        /// </summary>
        public uint lockVolume(string serverName, string volume)
        {
            throwIfInvalidVolumePath(volume);

            return runVolumeOperation(serverName, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Locking volume: " + volume);
                                          // The client receives just the drive character, for
                                          // example 'F' for "F:\".
                                          return sdrClient.lockVolume(volume[0]);
                                      });
        }
        
        /// <summary>
        /// Mirrors lockVolume; both throw on a non-zero client code through runVolumeOperation.
        /// </summary>
        public uint unlockVolume(string serverName, string volume)
        {
            throwIfInvalidVolumePath(volume);

            return runVolumeOperation(serverName, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Unlocking volume: " + volume);
                                          return sdrClient.unlockVolume(volume[0]);
                                      });
        }
        
        /// <summary>
        /// Both volume paths are checked because each contributes its first character to the client
        /// call.
        /// </summary>
        public uint createMirror(string serverName, string sourceServerName, string targetServerName, string sourceVolume, string targetVolume, MirrorType mirrorType, MirrorCreateOptions createOptions)
        {
            throwIfInvalidVolumePath(sourceVolume);
            throwIfInvalidVolumePath(targetVolume);

            //don't try lock volume because the mirror may not exist yet (it is being created), may break things
            return runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Creating a new mirror on server " + serverName + ": " + sourceServerName + "[" + sourceVolume + "] => " + targetServerName + "[" + targetVolume + "], type of " + mirrorType.ToString() + ", and options of " + createOptions.ToString());
                                          // The enum values are cast to their integer forms for
                                          // the client; a non-zero return throws "Mirror operation
                                          // failed" with the code.
                                          return sdrClient.createMirror(sourceVolume[0], targetVolume[0], sourceServerName, targetServerName, (int)mirrorType, (UInt32)createOptions);
                                      });
        }
        
        /// <summary>
        /// Runs with no target pre-lock; the delete goes through the same open, call, close
        /// sequence as the other mirror operations.
        /// </summary>
        public uint deleteMirror(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock due to target volume, may never get unlocked if mirror if about to be blown away
            return runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Deleting mirror: " + serverName + "[" + volume + "] => " + targetSystem);
                                          return sdrClient.deleteMirror(volume[0], targetSystem);
                                      });
        }
        
        /// <summary>
        /// Returns the ratio the client writes through the ref parameter; a non-zero client code
        /// throws from runMirrorOperation, so the return below is reached only on success.
        /// </summary>
        public uint getCompressionRatio(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            // Starting value of the ref argument; what is returned is whatever the client leaves
            // in it.
            uint result = 999999;

            runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Getting compression ratio, volume: " + volume + ", target: " + targetSystem);
                                          // The anonymous delegate captures the local result, so
                                          // writes through ref land in the variable returned
                                          // below.
                                          return sdrClient.getCompressionRatio(volume[0], targetSystem, ref result);
                                      });

            return result;
        }
        
        /// <summary>
        /// Sends the ratio unchanged; a non-zero client code throws.
        /// </summary>
        public void setCompressionRatio(string serverName, string volume, string targetSystem, uint ratio)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock target volume because it may not exist yet
            runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Setting compression ratio, volume: " + volume + ", target: " + targetSystem + ", to: " + ratio.ToString());
                                          return sdrClient.setCompressionRatio(volume[0], targetSystem, ratio);
                                      });
        }
        
        /// <summary>
        /// Same shape as getCompressionRatio: a captured local is filled through ref and returned
        /// after a successful call.
        /// </summary>
        public uint getBandwidthLimit(string serverName, string volume, string targetSystem)
        {
            throwIfInvalidVolumePath(volume);

            // Starting value of the ref argument; the client call may write over it.
            uint result = 999999;

            //don't lock due to potentially non-existent target volume
            runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Getting bw limit, volume: " + volume + ", target: " + targetSystem);
                                          return sdrClient.getBandwidthLimit(volume[0], targetSystem, ref result);
                                      });

            return result;
        }
        
        public void setBandwidthLimit(string serverName, string volume, string targetSystem, uint limit)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock due to potentially non-existent target volume
            runMirrorOperation(serverName, null, null, false, delegate(EmService sdrClient)
                          {
                              if (log.IsDebugEnabled) log.Debug("Setting bw limit, volume: " + volume + ", target: " + targetSystem + ", to: " + limit.ToString());
                              return sdrClient.setBandwidthLimit(volume[0], targetSystem, limit);
                          });
        }
        
        /// <summary>
        /// Reads a numeric flag through ref and converts it to bool.
        /// </summary>
        public bool getDontFlushAsyncQueue(string serverName, string volume)
        {
            throwIfInvalidVolumePath(volume);

            // Starting value of the ref argument; the client call may write over it before the
            // conversion below.
            uint result = 999999;

            runVolumeOperation(serverName, delegate(EmService sdrClient)
                                      {
                                          if (log.IsDebugEnabled) log.Debug("Getting d-f-a-q, volume: " + volume);
                                          return sdrClient.getDontFlushAsyncQueue(volume[0], ref result);
                                      });

            // Convert.ToBoolean treats any non-zero as true: 1 gives true, 0 gives false.
            return Convert.ToBoolean(result);
        }

        /// <summary>
        /// The bool is sent as a number: true becomes 1 and false becomes 0.
        /// </summary>
        public void setDontFlushAsyncQueue(string serverName, string volume, bool enabled)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock due to potentially non-existent target volume
            runVolumeOperation(serverName, delegate(EmService sdrClient)
                          {
                              if (log.IsDebugEnabled) log.Debug("Setting d-f-a-q, volume: " + volume + ", enabled: " + enabled.ToString());
                              return sdrClient.setDontFlushAsyncQueue(volume[0], Convert.ToUInt32(enabled));
                          });
        }

        /// <summary>
        /// Finds the target entry of a volume whose system name matches targetSystem, ignoring
        /// case; returns null when none matches.
        /// </summary>
        private TargetInfo getTargetInfo(string serverName, string volume, string targetSystem)
        {
            if (log.IsDebugEnabled) log.Debug("Getting target info for server: " + serverName + ", volume: " + volume + ", target sys: " + targetSystem);
            TargetInfo targetInfo = null;

            // Calls getVolumeInfo, which opens its own connection under the client lock; its
            // exceptions pass straight to the caller.
            foreach(TargetInfo info in getVolumeInfo(serverName, volume).TargetList)
            {
                if (log.IsDebugEnabled) log.Debug("Comparing to target: " + info.TargetSystem);
                // The loop does not stop on a match, so when several entries match, the last one
                // is returned.
                if (info.TargetSystem.Equals(targetSystem, StringComparison.OrdinalIgnoreCase))
                {
                    log.Debug("match found");
                    targetInfo = info;
                }
            }
            
            if (log.IsDebugEnabled) log.Debug("found target info to be: " + targetInfo);
            // Null here means the volume has no target with that name.
            return targetInfo;
        }
        
        /// <summary>
        /// Fetches the IP networks as one text reply and splits it on single spaces into the
        /// returned list.
        /// </summary>
        public List<String> getAllIPNetworks(string serverName)
        {
            List<String> rValue = new List<String>();
            StringBuilder allIPNetInfo = new StringBuilder();

            if (log.IsDebugEnabled) log.Debug("About to fetch IP networks on: " + serverName);
            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting IP network info");
                    // The client appends its reply to the StringBuilder, which is read only after
                    // the connection is closed.
                    errorCode = sdrClient.getAllIPNetworks(allIPNetInfo);
                    throwIfNonZero(errorCode, "getAllIPNetworks(...) failed");
                    log.Debug("Got the raw IP network info back");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            //this presumes that all the IPs are space delimited
            foreach (String ip in allIPNetInfo.ToString().Split(' '))
            {
                // Split keeps empty pieces, so two adjacent spaces add an empty string, and an
                // empty reply gives a list with one empty string.
                rValue.Add(ip);
            }

            return rValue;
        }

        /// <summary>
        /// Same flow as getAllIPNetworks, using the client's IPv6 query; the reply is split on
        /// spaces the same way.
        /// </summary>
        public List<String> getAllIPV6Networks(string serverName)
        {
            List<String> rValue = new List<String>();
            StringBuilder allIPNetInfo = new StringBuilder();

            if (log.IsDebugEnabled) log.Debug("About to fetch IPV6 networks on: " + serverName);
            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                uint errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting IPV6 network info");
                    errorCode = sdrClient.getAllIPV6Networks(allIPNetInfo);
                    throwIfNonZero(errorCode, "getAllIPV6Networks(...) failed");
                    log.Debug("Got the raw IP network info back");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            //this presumes that all the IPs are space delimited
            foreach (String ip in allIPNetInfo.ToString().Split(' '))
            {
                rValue.Add(ip);
            }

            return rValue;
        }

        /// <summary>
        /// Client call run by runMirrorOperation while it holds the lock and the open connection;
        /// the returned code is checked by the runner.
        /// </summary>
        protected delegate uint MirrorOperation(EmService sdrClient);

        /// <summary>
        /// Optionally pre-locks the mirror's target volume, then opens serverName, runs the
        /// operation and closes; returns 0 on success because any non-zero code throws.
        /// </summary>
        protected uint runMirrorOperation(string serverName, string volume, string targetSystem, bool withTargetLock, MirrorOperation operation)
        {
            uint rValue = 0;

            //lock target volume
            if (targetSystem != null && withTargetLock)
            {
                log.Debug("Mirror operation target lock: getting the current mirror state for " + serverName + "[" + volume + "] => " + targetSystem);
                try
                {
                    // The lookup and lockVolume each take and release the client lock themselves,
                    // before this method takes it below, so they never run inside that lock.
                    TargetInfo targetInfo = getTargetInfo(serverName, volume, targetSystem);
                    if (targetInfo != null)
                    {
                        log.Debug("Mirror state is: " + targetInfo.MirrorState);
                        log.Debug("Locking the target volume on the target system...");
                        // Locks on the target system from the volume info, using the target volume
                        // name it reports.
                        lockVolume(targetInfo.TargetSystem, targetInfo.TargetVolume);
                    }
                }
                catch (ApplicationException e) //don't fail the operation if the stat fails, this may be due to target system in unreachable state
                {
                    // Only ApplicationException is caught and logged, so the mirror call still
                    // runs when the lookup or lock fails that way; other exception types still end
                    // the call.
                    log.Warn("Failed to get the state/pre-lock the target volume (probably due to an inaccessible target system from here): " + e, e);
                }
            }
            
            log.Debug("Locking the client object...");
            // From here on the sequence matches runVolumeOperation: lock, open, run, close.
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                rValue = sdrClient.openClient(serverName);
                // A failed open throws here, outside the try, so closeClient is not called for a
                // connection that never opened.
                throwIfNonZero(rValue, "Failed to open a connection to " + serverName);
                try
                {
                    // The delegate runs with the connection open and the lock held; exceptions
                    // from it still reach the finally block.
                    rValue = operation(sdrClient);
                    throwIfNonZero(rValue, "Mirror operation failed");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            // Always 0 when reached, since both earlier codes were checked and non-zero throws.
            return rValue;
        }

        /// <summary>
        /// Same signature as MirrorOperation, kept as a separate type for the volume runners.
        /// </summary>
        protected delegate uint VolumeOperation(EmService sdrClient);

        /// <summary>
        /// Opens serverName under the client lock, runs the operation, throws on a non-zero code,
        /// and closes in finally; used by volume, job, snapshot and reachability calls.
        /// </summary>
        protected uint runVolumeOperation(string serverName, VolumeOperation operation)
        {
            uint rValue = 0;

            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                // Holds the open code first; a non-zero value throws before the operation runs.
                rValue = sdrClient.openClient(serverName);
                throwIfNonZero(rValue, "Failed to open a connection to " + serverName);
                try
                {
                    rValue = operation(sdrClient);
                    throwIfNonZero(rValue, "Volume operation failed");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            return rValue;
        }
        
        /// <summary>
        /// Converts the raw service info into a ServiceInfo, turning the two timestamps from
        /// seconds into DateTime values and the build numbers into strings.
        /// </summary>
        private static ServiceInfo createServiceInfo(EmServiceInfo rawServiceInfo)
        {
            //Docs say UNIX timestamp, which is SECONDS been 1st Jan 1970 UTC
            DateTime serviceStartTime = new DateTime(1970, 1, 1).AddSeconds(rawServiceInfo.ServiceStartTime);
            // Example: a LastModified of 86400 gives midnight on 2 January 1970.
            DateTime lastTargetModified = new DateTime(1970, 1, 1).AddSeconds(rawServiceInfo.LastModified);

            // Passes 0 as the first argument, as the other model constructors in this class do.
            return new ServiceInfo(0,rawServiceInfo.ServiceDescription, rawServiceInfo.ServiceVersion, rawServiceInfo.ServiceVersion, rawServiceInfo.ServiceBuildNumber.ToString(), rawServiceInfo.DriverVersion, rawServiceInfo.DriverBuildNumber.ToString(), rawServiceInfo.VolBitMap, serviceStartTime, lastTargetModified, rawServiceInfo.ServerDNSName, rawServiceInfo.TargetDispatchPort);
        }
     
        /// <summary>
        /// Maps a raw volume and each of its targets into model objects; integer states, types and
        /// roles are turned into enums through Enum.ToObject.
        /// </summary>
        public static VolumeInfo createVolumeInfo(EmVolumeInfo rawVolumeInfo)
        {
            //Docs say UNIX timestamp, which is SECONDS been 1st Jan 1970 UTC
            DateTime lastModified = new DateTime(1970, 1, 1).AddSeconds(rawVolumeInfo.LastModified);

            var targetInfos = new List<TargetInfo>();
            // One TargetInfo per raw target, in the same order.
            foreach(EmTargetInfo targetInfo in rawVolumeInfo.TargetInfo)
            {
                ResyncStatus resyncStatus = null;

                // Targets with no resync info get a null ResyncStatus.
                if (targetInfo.ResyncInfo != null)
                {
                    DateTime resyncStartTime = new DateTime(1970, 1, 1).AddSeconds(targetInfo.ResyncInfo.ResyncStartTime);
                    DateTime lastResyncTime = new DateTime(1970, 1, 1).AddSeconds(targetInfo.ResyncInfo.LastResyncTime);
                    // Enum.ToObject accepts numbers with no named member, so an unknown phase
                    // number still converts without throwing.
                    resyncStatus = new ResyncStatus(0, (ResyncPhase)Enum.ToObject(typeof(ResyncPhase), targetInfo.ResyncInfo.ResyncPhase), targetInfo.ResyncInfo.Pass, targetInfo.ResyncInfo.TotalBlocks, targetInfo.ResyncInfo.DirtyBlocks, targetInfo.ResyncInfo.CurrentBlock, targetInfo.ResyncInfo.NewWrites, resyncStartTime, lastResyncTime);
                }

                // The target volume letter becomes a one-character string, for example 'G' becomes
                // "G".
                var targetInfoD = new TargetInfo(0, targetInfo.TargetSystem, targetInfo.TargetVolumeLetter.ToString(), (MirrorState)Enum.ToObject(typeof(MirrorState), targetInfo.MirrorState), (MirrorType)Enum.ToObject(typeof(MirrorType), targetInfo.MirrorType), resyncStatus);

                targetInfos.Add(targetInfoD);
            }

            // NumTargets is cast to int and "<unknown>" is passed as a fixed argument; the target
            // list built above is attached to the volume.
            return new VolumeInfo(0, rawVolumeInfo.VolumeLetter.ToString(), lastModified, (MirrorRole)Enum.ToObject(typeof(MirrorRole), rawVolumeInfo.MirrorRole), rawVolumeInfo.VolumeLabel, rawVolumeInfo.VolumeFileSystem, rawVolumeInfo.TotalSpace, (int)rawVolumeInfo.NumTargets, rawVolumeInfo.Attributes, "<unknown>", targetInfos);
        }

        /// <summary>
        /// Runs on the target server named by the caller; fastAndUnsafe goes to the client
        /// unchanged.
        /// </summary>
        public void switchoverVolume(string targetServerName, string volume, bool fastAndUnsafe)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock due to potentially non-existent target volume
            runVolumeOperation(targetServerName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Switching over volume: " + volume + ", on target system: " + targetServerName);
                // A non-zero code throws "Volume operation failed" through runVolumeOperation.
                return sdrClient.switchoverVolume(volume[0], fastAndUnsafe);
            });
        }

        /// <summary>
        /// Runs on the source server, passing only the first character of the volume.
        /// </summary>
        public void prepSrcForSwitchover(string srcServerName, string volume)
        {
            throwIfInvalidVolumePath(volume);

            //don't lock due to potentially non-existent target volume
            runVolumeOperation(srcServerName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Prepare volume: " + volume + ", on source system: " + srcServerName + "for switchover");
                return sdrClient.prepSrcForSwitchover(volume[0]);
            });
        }

        /// <summary>
        /// Fetches every job on the server through the client, which appends to emJobs, then maps
        /// each one into a Job after the lock is released.
        /// </summary>
        public List<Job> retrieveJobs(string serverName)
        {
            List<Job> jobs = new List<Job>();
            List<EmJob> emJobs = new List<EmJob>();

            runVolumeOperation(serverName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Fetching all jobs from system: " + serverName);
                // The client fills emJobs, a local captured by this delegate and read once the
                // runner returns.
                return sdrClient.retrieveJobs(emJobs);
            });
            // emJobs is assigned above and never set to null, so the loop always runs over the
            // filled list.
            if (emJobs != null)
            {
                foreach (EmJob job in emJobs)
                {
                    jobs.Add(createJobFromEmJob(job));
                }
            }

            return jobs;
        }

        /// <summary>
        /// Sends the job to the client and then copies the id left on the EmJob back onto the
        /// caller's job.
        /// </summary>
        public void addJob(string serverName, Job job)
        {
            // Only the first endpoint of each volume is carried over; see createEmJobFromJob.
            EmJob emJob = createEmJobFromJob(job);
            runVolumeOperation(serverName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Create a new job on server: " + serverName + ", job: " + job);
                return sdrClient.addJob(emJob);
            });

            // Reached only on success, since a non-zero code throws in the runner; the Job passed
            // in is changed in place.
            job.JobId = emJob.Id;
        }

        /// <summary>
        /// Builds an EmJob from the job, with the same conversion as addJob, and passes it to the
        /// client's remove call.
        /// </summary>
        public void removeJob(string serverName, Job job)
        {
            EmJob emJob = createEmJobFromJob(job);
            runVolumeOperation(serverName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Delete a new job from server: " + serverName + ", job: " + job);
                return sdrClient.removeJob(emJob);
            });
        }

        /// <summary>
        /// Sends an EmJob holding only the id; the client's lookup fills the same object, which is
        /// then mapped back.
        /// </summary>
        public Job retrieveJob(string serverName, string id)
        {
            EmJob emJob = new EmJob();
            // The id is sent as given; the Job returned below carries emJob.Id in lower case.
            emJob.Id = id;
            runVolumeOperation(serverName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Retrieving a job from server: " + serverName + ", id: " + id);
                return sdrClient.getJobById(emJob);
            });

            // If the call failed, the runner has already thrown, so the mapping runs only on
            // success.
            return createJobFromEmJob(emJob);
        }

        /// <summary>
        /// Passes the job through launderRelationships first, so duplicate volumes are removed and
        /// an ArgumentException can be thrown before any client call.
        /// </summary>
        public void updateJob(string serverName, Job job)
        {
            EmJob emJob = createEmJobFromJob(launderRelationships(job));
         
            runVolumeOperation(serverName, delegate(EmService sdrClient)
            {
                if (log.IsDebugEnabled) log.Debug("Updating a job on server: " + serverName + ", job: " + job);
                return sdrClient.updateJob(emJob);
            });
        }

        /// <summary>
        /// Writes the factory's string form to the debug log.
        /// </summary>
        public void dumpInternalState()
        {
            log.Debug("My em service factory: " + emServiceFactory);
        }

        public void invalidate()
        {
        }

        /// <summary>
        /// Opens and closes a connection to serverName with a no-op operation; any exception,
        /// including a failed open, yields false instead of being thrown.
        /// </summary>
        public bool isServiceReachable(string serverName)
        {
            log.DebugFormat("Testing connectivity (isServiceReachable) to server: '{0}'", serverName);
            bool rValue = true;

            try
            {
                // The delegate returns 0, so only the open can fail here.
                runVolumeOperation(serverName, delegate(EmService sdrClient)
                                          {
                                              //null op, just test we can talk to the service
                                              return 0;
                                          });
            }
            catch (System.Exception e)
            {
                // Catching System.Exception turns every failure type into false; the error is
                // logged with its stack.
                rValue = false;
                log.Error("Connectivity test failed for server '" + serverName + "': " + e, e);
            }

            return rValue;
        }

        /// <summary>
        /// Requires at least one character because callers index path[0]; throws ArgumentException
        /// on null or "".
        /// </summary>
        private void throwIfInvalidVolumePath(string path)
        {
            if (path == null || path.Length < 1)
            {
                throw new ArgumentException("the volume path cannot be null or empty");
            }
        }
    
        /// <summary>
        /// Turns a non-zero client code into an exception whose message ends with the code; a zero
        /// code returns without doing anything.
        /// </summary>
        private void throwIfNonZero(uint errorCode,string message)
        {
            if (errorCode != 0) 
            { 
                String fullMessage = message + " (error_code = " + errorCode.ToString() + ")";
                // Example: code 85 with message "Mirror operation failed" throws
                // VolumeAlreadyAssignedException("Mirror operation failed (error_code = 85)").
                switch(errorCode)
                {
                	case 2:
                        throw new System.IO.FileNotFoundException(fullMessage);
                    case 11:
                        throw new InvalidConfigurationException(fullMessage);
                	// Codes 53 and 67 both map to ServiceNotFoundException.
                	case 53:
                        throw new ServiceNotFoundException(fullMessage);
                    case 64:
                        throw new ServiceNoLongerAvailableException(fullMessage);
                    case 67:
                        throw new ServiceNotFoundException(fullMessage);
                    case 85:
                        throw new VolumeAlreadyAssignedException(fullMessage);
                    case 231:
                        throw new ServiceTooBusyException(fullMessage);
                    // Any code not listed above becomes an ApplicationException, which
                    // runMirrorOperation's pre-lock step catches.
                    default:
                        throw new System.ApplicationException(fullMessage);
                }
            }
        }

        /// <summary>
        /// Maps an EmJob to a Job with one JobVolume per endpoint, each holding a single
        /// upper-cased EndpointPair.
        /// </summary>
        private Job createJobFromEmJob(EmJob emJob)
        {
            var jobVolumes = new List<JobVolume>();

            // Example: an EmJob with two endpoints becomes a Job with two JobVolumes, each with
            // one EndpointPair.
            foreach(EmEndpoint e in emJob.Endpoints)
            {
                EndpointPair endpointPair = new EndpointPair();
                endpointPair.LeftServerName = e.LeftServerName.ToUpper();
                endpointPair.LeftAddress = e.LeftAddress.ToUpper();
                endpointPair.LeftVolumePath = e.LeftVolumePath.ToUpper();
                endpointPair.RightServerName = e.RightServerName.ToUpper();
                endpointPair.RightAddress = e.RightAddress.ToUpper();
                endpointPair.RightVolumePath = e.RightVolumePath.ToUpper();
                endpointPair.SyncType = e.SyncType;


                var jobEndpoints = new List<EndpointPair>();
                jobEndpoints.Add(endpointPair);

                // 0 is passed as the first constructor argument, as with the other new model
                // objects here.
                JobVolume volume = new JobVolume(0, jobEndpoints);
                jobVolumes.Add(volume);
            }

            //If you change the db to support mutiple volumes, take out .ToUpper()
            return new Job(0, emJob.Id.ToLower(), emJob.Name, emJob.Description, jobVolumes);
        }

            
        /// <summary>
        /// Maps a Job to an EmJob by taking the first EndpointPair of each volume; volumes with no
        /// endpoints add nothing.
        /// </summary>
        private EmJob createEmJobFromJob(Job job)
        {
            EmJob emJob = new EmJob();
            emJob.Id = job.JobId;
            emJob.Name = job.Name;
            emJob.Description = job.Description;
            
            var volumes = new List<EmEndpoint>();
            //accelerator has not propagated up to user level or database level such that we
            //will ever have more than one endpoint:

            foreach(JobVolume vol in job.Volumes)
            {
                // The check keeps the Endpoints[0] reads below in range.
                if (vol.Endpoints.Count > 0)
                {
                    EmEndpoint emEndPoint = new EmEndpoint();
                    emEndPoint.LeftServerName = vol.Endpoints[0].LeftServerName;
                    emEndPoint.LeftAddress = vol.Endpoints[0].LeftAddress;
                    emEndPoint.LeftVolumePath = vol.Endpoints[0].LeftVolumePath;
                    emEndPoint.RightServerName = vol.Endpoints[0].RightServerName;
                    emEndPoint.RightAddress = vol.Endpoints[0].RightAddress;
                    emEndPoint.RightVolumePath = vol.Endpoints[0].RightVolumePath;
                    emEndPoint.SyncType = vol.Endpoints[0].SyncType;
                    volumes.Add(emEndPoint);
                }
            }
            
            // Each volume with endpoints adds exactly one EmEndpoint, so three volumes with
            // endpoints give three entries.
            emJob.Endpoints = volumes;
            return emJob;
        }

        /// <summary>
        /// Unlike the other runners, this one does not throw on a non-zero code from the operation.
        /// It returns the operation's raw code; a failed open throws as in the other runners.
        /// </summary>
        protected uint runBooleanVolumeOperation(string serverName, VolumeOperation operation)
        {
            // Holds the operation's code, which becomes the return value whether or not it is
            // zero.
            uint result = 0;

            log.Debug("Locking the client object...");
            EmService sdrClient = emServiceFactory.GetInstance();
            
            lock (sdrClient) //EmService no thread safe
            {
                log.Debug("got it");
                result = sdrClient.openClient(serverName);
                throwIfNonZero(result, "Failed to open a connection to " + serverName);
                try
                {
                    // Not passed to throwIfNonZero, so callers read the code themselves;
                    // exceptions thrown by the delegate still close the connection through
                    // finally.
                    result = operation(sdrClient);
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            return result;
        }

        /// <summary>
        /// Returns true when the client call returns a non-zero code and false on 0; the final
        /// argument to the client is 1 here and 0 in autoRegisterClusterVolume.
        /// </summary>
        public bool autoRegisterClusterVolumeCheck(string sourceServerName, string targetServerName, string volumeRoot)
        {
            throwIfInvalidVolumePath(volumeRoot);
            
            return runBooleanVolumeOperation(sourceServerName, delegate(EmService sdrClient)
                                                               {
                                                                   if (log.IsDebugEnabled) log.Debug("Call Auto Register Check cluster volume on " + sourceServerName);
                                                                   // Convert.ToUInt32(true) is 1.
                                                                   return sdrClient.autoRegisterClusterVolume(sourceServerName, targetServerName, volumeRoot[0], Convert.ToUInt32(true));
                                                               }) != 0;
        }

        /// <summary>
        /// Same call as autoRegisterClusterVolumeCheck with the last argument 0 instead of 1; its
        /// result is read the same way, true for non-zero.
        /// </summary>
        public bool autoRegisterClusterVolume(string sourceServerName, string targetServerName, string volumeRoot)
        {
            throwIfInvalidVolumePath(volumeRoot);
            
            return runBooleanVolumeOperation(sourceServerName, delegate(EmService sdrClient)
                                                               {
                                                                   if (log.IsDebugEnabled) log.Debug("Call Auto Register cluster volume on " + sourceServerName);
                                                                   // Convert.ToUInt32(false) is 0.
                                                                   return sdrClient.autoRegisterClusterVolume(sourceServerName, targetServerName, volumeRoot[0], Convert.ToUInt32(false));
                                                               }) != 0;
        }

        /// <summary>
        /// Reads the snapshot location through a ref string that the delegate captures; a non-zero
        /// client code throws.
        /// </summary>
        public string getSnapshotLocation(string serverName, string volume)
        {
            // Returned unchanged unless the client call writes through ref.
            String result = "<unassigned>";
            throwIfInvalidVolumePath(volume);

            runVolumeOperation(serverName, delegate(EmService sdrClient)
                                           {
                                               if (log.IsDebugEnabled) log.Debug("Getting snapshot location, volume: " + volume);
                                               // result is captured by the delegate, so a value the
                                               // client writes through ref is the one returned
                                               // below.
                                               return sdrClient.getSnapshotLocation(volume[0], ref result);
                                           });

            return result;
        }

        /// <summary>
        /// Sends the location string unchanged with the volume's first character.
        /// </summary>
        public void setSnapshotLocation(string serverName, string volume, string location)
        {
            throwIfInvalidVolumePath(volume);
            runVolumeOperation(serverName, delegate(EmService sdrClient)
                                           {
                                               if (log.IsDebugEnabled) log.Debug("Setting snapshot location, volume: " + volume);
                                               return sdrClient.setSnapshotLocation(volume[0], location);
                                           });
        }

        /// <summary>
        /// Sends the first character of every non-empty volume string to the client in one call.
        /// </summary>
        public void takeSnapshot(string serverName, List<string> volumes)
        {
            runVolumeOperation(serverName, delegate(EmService sdrClient)
                                           {
                                               if (log.IsDebugEnabled)
                                               {
                                                   StringBuilder builder = new StringBuilder("[");
                                                   foreach (string volume in volumes)
                                                   {
                                                       builder.Append("\"" + volume + "\",");
                                                   }
                                                   builder.Append("]");

                                                   log.Debug("Requesting a snapshot be taken for volumes: " + builder);
                                               }

                                               // Empty strings are left out, so ["C:\", "", "D:"]
                                               // becomes ['C', 'D'].
                                               List<char> volumesCharList = volumes.Where(v => v.Length > 0).Select(v => v[0]).ToList();

                                               return sdrClient.takeSnapshot(volumesCharList);
                                           });
        }

        /// <summary>
        /// Same shape as takeSnapshot, using the client's drop call.
        /// </summary>
        public void dropSnapshot(string serverName, List<string> volumes)
        {
            runVolumeOperation(serverName, delegate(EmService sdrClient)
                                           {
                                               if (log.IsDebugEnabled)
                                               {
                                                   var builder = new StringBuilder("[");
                                                   foreach (var volume in volumes)
                                                   {
                                                       builder.Append("\"" + volume + "\",");
                                                   }
                                                   builder.Append("]");

                                                   log.Debug("Requesting snapshots be dropped for volumes: " + builder);
                                               }

                                               // As in takeSnapshot, empty entries are skipped and
                                               // only the first character of each remaining volume
                                               // is sent.
                                               List<char> volumesCharList = volumes.Where(v => v.Length > 0).Select(v => v[0]).ToList();

                                               return sdrClient.dropSnapshot(volumesCharList);
                                           });
        }

        /// <summary>
        /// Returns a new Job whose volumes have duplicates removed by default equality, or throws
        /// ArgumentException when the comparer finds more duplicates than default equality does.
        /// </summary>
        public Job launderRelationships(Job job)
        {
            // The comparer merges volumes that default equality keeps apart.
            var comparer = new JobVolumesMostlyEqualComparer(new EndpointsMostlyEqualComparer());
            // Deferred query: it is counted below and enumerated again for the returned list.
            var uniqueVolumes = job.Volumes.Distinct();

            // Example: two volumes that are unequal by default but equal under the comparer give 1
            // < 2, so the job is rejected; exact duplicates reduce both counts alike and pass.
            if (job.Volumes.Distinct(comparer).Count() < uniqueVolumes.Count())
            {
                throw new ArgumentException("Job endpoints cannot be laundered");
            }

            // Id, JobId, name and description are copied; only the volume list changes.
            return new Job(job.Id, job.JobId, job.Name, job.Description, uniqueVolumes.ToList());
        }

        /// <summary>
        /// Reads the server's configuration errors as type keys with argument lists, then turns
        /// each into a message from the ConfigErrors resources.
        /// </summary>
        public List<String> getConfigurationErrors(string serverName)
        {
            var rValue = new List<String>();
            // The client fills this dictionary; one message is produced per key.
            var errorTypesAndArgs = new Dictionary<string, List<string>>();

            // Same lock, open, query and close sequence as the other direct queries, without the
            // debug lines around the lock.
            var sdrClient = emServiceFactory.GetInstance();
            lock (sdrClient) //EmService no thread safe
            {
                var errorCode = sdrClient.openClient(serverName);
                throwIfNonZero(errorCode, "Failed to open a connection to " + serverName);
                try
                {
                    log.Debug("Connected, getting service info");
                    errorCode = sdrClient.getConfigurationErrors(errorTypesAndArgs);
                    throwIfNonZero(errorCode, "getConfigurationErrors(...) failed");
                }
                finally
                {
                    sdrClient.closeClient();
                }
            }

            // Runs after the connection is closed and the lock is released.
            foreach (KeyValuePair<string, List<string>> errorTypeAndArgs in errorTypesAndArgs)
            {
                // The resource name is the key prefixed with "CONFIG_ERROR_", looked up through
                // the ResourceManager for the current UI culture.
                var msg = global::SDRServiceLibrary.Properties.ConfigErrors.ResourceManager.GetString("CONFIG_ERROR_" + errorTypeAndArgs.Key);
                for (int i = 0; i < errorTypeAndArgs.Value.Count; i++)
                {
                    // Placeholders are numbered from 0, so argument i fills "{i}". For example,
                    // args ["C","D"] replace "{0}" with C and "{1}" with D.
                    String magicSentinel = "{" + i + "}";
                    msg = msg.Replace(magicSentinel, errorTypeAndArgs.Value[i]);
                }

                // One message per dictionary key, in the dictionary's enumeration order.
                rValue.Add(msg);
            }

            return rValue;
        }
    }
}
