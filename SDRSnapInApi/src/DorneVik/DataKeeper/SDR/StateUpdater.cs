using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Threading;
using System.Net;
using log4net;

using DorneVik.DAO;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using DorneVik.DataKeeper.Tools;


namespace DorneVik.DataKeeper.SDR {
	
	public class StateUpdater {

		/// <summary>
		/// Event IDs attached to log entries through ThreadContext when a server is seen coming
		/// back to life or looking dead.
		/// </summary>
		private static readonly int SERVER_LOOKS_DEAD_EVENT_ID = 1053;
		private static readonly int SERVER_LOOKS_ALIVE_EVENT_ID = 2053;

	
		private static readonly ILog log = LogManager.GetLogger (typeof(StateUpdater));
		/// <summary>
		/// Each dirty block reported by resync status counts as this many bytes.
		/// </summary>
		private static readonly ulong RESYNC_BYTES_PER_BLOCK = 65536;
		
		private SDRDataKeeperService service;
		private JobExtractor extractor;
		private Dispatcher uiDispatcher;
		private object serviceCollectionMonitor;
		private StateDumper stateDumper;

		// state variables
		private bool objectGraphsUpdated;
		private List<IServer> startupServers = new List<IServer> ();
		
		/// <summary>
		/// All four dependencies are required; a null one throws before any field is set.
		/// </summary>
		public StateUpdater (SDRDataKeeperService service, JobExtractor extractor, Dispatcher uiDispatcher, object serviceCollectionMonitor) {
			if (service == null)
				throw new System.NullReferenceException ("service can't be null");
				
			if (extractor == null)
				throw new System.NullReferenceException ("extractor can't be null");

			if (serviceCollectionMonitor == null)
				throw new System.NullReferenceException ("service collection monitor can't be null");

			if (uiDispatcher == null)
				throw new System.NullReferenceException ("ui dispatcher can't be null");

			this.service = service;
			this.extractor = extractor;
			this.serviceCollectionMonitor = serviceCollectionMonitor;
			this.uiDispatcher = uiDispatcher;

			stateDumper	= new StateDumper (service);
		}

		/**
		 * Looks at the configuration on disk via Internal JobExtractor and 
		 * updates the API level object graph based on what's there. 
		 * 
		 * Portions are done via the UI thread. The end results are committed
		 * over to the service object which the UI threads bind to. 
		 * 
		 * This method looks at all live servers initially, all json rollups
		 * later.
		 */
		public void updateObjectGraphs () {

			try {

				// first, generate a list of all live-looking servers we can reach
				List<string> connectedServerAddresses = service.Servers.Where (s => s.IsAlive).Select (s => s.Name).ToList ();
				List<IServer> visitedServers = new List<IServer> ();
				List<IVolume> visitedVolumes = new List<IVolume> ();
				List<IMirror> visitedMirrors = new List<IMirror> ();
				List<IJob> visitedJobs = new List<IJob> ();

				if (log.IsDebugEnabled)
					log.Debug ("locking the monitor");
					
				// shallow model updates start here
				Monitor.Enter (serviceCollectionMonitor);

				if (log.IsDebugEnabled)
					log.Debug ("got the monitor");
				
				// get the latest from the job extractor
				if (log.IsDebugEnabled)
					log.Debug ("Getting config errors...");
				
				// Connected addresses are gathered before the lock, so a server whose IsAlive flag
				// changes during this pass is still treated by its earlier state.
				service.realErrors = extractor.extractConfigErrors (connectedServerAddresses);
				
				// get our latest from the job extractor
				if (log.IsDebugEnabled)
					log.Debug ("Getting all jobbed endpoints...");
				System.Collections.Generic.Dictionary<DorneVik.Model.DataReplication.Job, IEnumerable<EndpointPair>> jobbedEndpoints = extractor.extractEndpointInformation (connectedServerAddresses);
				
				if (log.IsDebugEnabled)
					log.Debug ("Getting all un-jobbed endpoints...");
				// use the latest from the job extractor to get un-jobbed volumes then the job extractor again to pair them up bi-directionally
				IEnumerable<EndpointPair> unjobbedVolumes = extractor.combineUnJobbedVolumes (extractor.extractUnJobbedVolumes (extractor.combineAllEndpoints (jobbedEndpoints), connectedServerAddresses), connectedServerAddresses);
				
				// Next we walk the jobbed ones and create or augment the job if needed.
				foreach (DorneVik.Model.DataReplication.Job serviceLevelJob in jobbedEndpoints.Keys) {
					// A job matches on a real JobId, or else on Name; "-new-" is excluded from the
					// id test so several unsaved jobs sharing that placeholder id are not all
					// taken for the same job.
					List<IJob> jobsMatchingJobs = service.Jobs.Where (job => ((((Job)job).JobId != "-new-" && ((Job)job).JobId == serviceLevelJob.JobId) || job.Name == serviceLevelJob.Name)).ToList ();
					Job jobToUse = null;
				
					if (jobsMatchingJobs.Count > 0) {
						jobToUse = (Job)jobsMatchingJobs [0];
					} else {
						jobToUse = new Job (serviceLevelJob.JobId, serviceLevelJob.Name, serviceLevelJob.Description, service);
						if (log.IsDebugEnabled)
							log.Debug (string.Format ("Precreated new Job for {0}:{1}", jobToUse.JobId, jobToUse.Name));
						jobToUse.IsCommitted = true;
						
						useUIThreadIfNeeded (delegate {
							service.Jobs.Add (jobToUse);
						});
					}
					
					// The job is marked visited whether it was found or created, so a job that is
					// polled but has no usable mirror still survives stale removal.
					visitedJobs.Add (jobToUse);
					
					// next we produce the pairs of volumes
					foreach (EndpointPair cp in jobbedEndpoints[serviceLevelJob]) {
						if (log.IsDebugEnabled)
							log.Debug ("Updating the object model for the contents of jobbed endpoint pair: " + cp);
						updateModelForEndpointPair (serviceLevelJob, cp, visitedServers, visitedVolumes, visitedMirrors, visitedJobs);
					}
				}
				
				// After that point, we walk the unjobbed ones and create servers, volumes and mirrors
				foreach (EndpointPair cp in unjobbedVolumes) {
					if (log.IsDebugEnabled)
						log.Debug ("Updating the object model for the contents of un-jobbed endpoint pair: " + cp);
					updateModelForEndpointPair (null, cp, visitedServers, visitedVolumes, visitedMirrors, visitedJobs);
				}
					
				// Next we need to look for servers we've never seen (and scan them) 
				List<EndpointPair> unknownServerPairs = new List<EndpointPair> ();
				foreach (IServer server in service.Servers) {
					if (log.IsDebugEnabled)
						log.Debug ("Seeing if we've ever seen this server in the job polls: " + server.Name);
					// Servers already known to the service but absent from every endpoint pair in
					// this poll get a left-only pair, so their volumes are still scanned; without
					// this they would lose all their volumes as stale.
					if (visitedServers.Where (svr => svr.Name == server.Name).Count () < 1) {
						log.Debug ("We haven't seen it before to we'll add it to our list to pool");
						EndpointPair pair = new EndpointPair ();
						pair.LeftServerName = server.Name;
						unknownServerPairs.Add (pair);
					}
				}
				
				// feed the first portion (config poll) through the familiar set of json readers
				foreach (EndpointPair cp in extractor.combineUnJobbedVolumes (extractor.extractUnJobbedVolumes (unknownServerPairs, connectedServerAddresses), connectedServerAddresses)) {
					if (log.IsDebugEnabled)
						log.Debug ("Updating the model for this never-seen-before-server endpoint pair: " + cp);
					updateModelForEndpointPair (null, cp, visitedServers, visitedVolumes, visitedMirrors, visitedJobs);
				}
				
				if (log.IsDebugEnabled)
					log.Debug ("Removing stale objects from the model");
				// Stale removal must come after all three passes, since anything not added to a
				// visited list by then is removed.
				removeStaleObjectsFromModel (visitedVolumes, visitedMirrors, visitedJobs);
				
				if (log.IsDebugEnabled)
					log.Debug ("Rolling up states");
				// Rollup runs last so status reflects the final set of volumes, mirrors and jobs.
				rollupAllStates ();
				
				stateDumper.dumpServiceState ();

			} finally {
				try {
					if (log.IsDebugEnabled)
						log.Debug ("finally releasing the monitor and notifying anyone interested");
					// PulseAll wakes threads waiting on the monitor for this update to finish;
					// Exit follows it, because pulsing requires holding the lock.
					Monitor.PulseAll (serviceCollectionMonitor);
					Monitor.Exit (serviceCollectionMonitor);
					if (log.IsDebugEnabled)
						log.Debug ("finally released the monitor");
				} catch {}
			}
	
			// we will get deeper states after the first set of object graphs are updated... 
			if (!service.SdrInitialized)
				objectGraphsUpdated = true;
 		}

		private void rollupAllStates () {
			if (log.IsDebugEnabled)
				log.Debug ("Rolling up all states (via updateStatus() methods)");

			// Volumes are rolled up before their server, and servers before jobs, so each level's
			// UpdateStatus sees fresh child status.
			foreach (IServer server in service.Servers) {
				foreach (IVolume volume in server.Volumes) {
					((Volume)volume).UpdateStatus ();
				}

				((Server)server).UpdateStatus ();
			}

			foreach (IJob job in service.Jobs) {
				((Job)job).UpdateStatus ();
			}
		}
		
		private void removeStaleObjectsFromModel (List<IVolume> visitedVolumes, List<IMirror> visitedMirrors, List<IJob> visitedJobs) {
			if (log.IsDebugEnabled)
				log.Debug ("Beginning the stale object removal process");

			// first scan all volumes for stale mirrors
			foreach (IServer server in service.Servers) {
				foreach (IVolume volume in server.Volumes) {
					// ToList snapshots the stale mirrors first, because the removals run later
					// through the dispatcher and would otherwise change the collection being
					// enumerated.
					foreach (IMirror mirror in volume.Mirrors.Where (mirror => !visitedMirrors.Contains (mirror)).ToList()) {
						// can't do a volume.Mirrors.Remove (mirror) here because of a concurrency exception - thus the round about approach below
						useUIThreadIfNeeded (delegate {
							if (log.IsDebugEnabled)
								log.Debug ("Removing mirror: " + mirror.GetHashCode() + ": source " + mirror.Source.Server.Name + ":" + mirror.Source.Path);
							
							// we have to unset the removable flag because as soon as mirror is not in a volume any more, it's implicitly as useless as a sack of nickels.
							((Mirror)mirror).Removable = false;
							
							// we now can remove the mirror from the volume's mirror list
							volume.Mirrors.Remove (mirror);

							// if it has ties to a job, we need to remove it from the job's mirror list as well
							if (mirror.Job != null)
								mirror.Job.Mirrors.Remove (mirror);

							// '2' is a magic number for us because it's the number right before it converts to merged view (i.e. no remaining mirrors === '1')  
							if (volume.Mirrors.Count < 2)
								((Volume)volume).OnPropertyChanged("MirrorCount");
						});
					}
				}
				
				// next scan all servers for stale volumes
				foreach (IVolume volume in server.Volumes.Where (volume => !visitedVolumes.Contains (volume)).ToList()) {
					useUIThreadIfNeeded (delegate {
						if (log.IsDebugEnabled)
							log.Debug ("Removing volume: " + volume.GetHashCode() + ": server " + volume.Server.Name + ":" + volume.Path);
						server.Volumes.Remove (volume);
					});
				}
			}
			
			// finally scan the jobs for stale jobs
			foreach (IJob job in service.Jobs.Where (job => !visitedJobs.Contains (job)).ToList()) {
				if (((Job)job).IsCommitted) {
					useUIThreadIfNeeded (delegate {
						if (log.IsDebugEnabled)
							log.Debug ("Removing job: " + ((Job)job).JobId + ": " + job.Name);
						
						// and the same problem as with mirrors... (setting flag then removing it)
						((Job)job).Removable = false;
						
						service.Jobs.Remove (job);
					});
				} else {
					if (log.IsDebugEnabled) {
						log.Debug ("Skipped removing an uncommitted job: " + job.Name);
					}
				}
			}
		}

		/**
		 * Given a potientialEndpoint, see if we can find matching C1 objects. 
		 * 
		 * Look first for existing volume objects based on volume names, 
		 * create new ones if needed.
		 * Look for existing server objects based on volume names; create new
		 * ones if needed. Keep trak of all of our visits into the collections
		 * passed in.
		 * 
		 * Oh, and just to make matters worse, we have 2 possible cases here.
		 *   1) a job poll has happened and we have job information and 
		 *   2) we don't have job information. We have to behave differently for
		 *   weach of those cases. 
		 * 
		 * We also need to treat things differently depending on whether the UI is
		 * up or not - a first call here when not already initialized is done differently. 
		 */
		private void updateModelForEndpointPair (DorneVik.Model.DataReplication.Job serviceLevelJob, EndpointPair serviceEndpointPair, List<IServer> visitedServers, List<IVolume> visitedVolumes, List<IMirror> visitedMirrors, List<IJob> visitedJobs) {
			if (log.IsDebugEnabled)
				log.Debug ("Starting to update the model objects for job: " + serviceLevelJob + " and potential endpoint pair: " + serviceEndpointPair);

			log.Debug ("Getting server objects");
			Server leftServer = null;
			Server rightServer = null;
			findOrCreateServers (serviceEndpointPair, out leftServer, out rightServer);
			
			// update our visit list and C1 model if needed right now 
			if (leftServer != null) {
				// Contains is checked from this thread without the UI thread; new servers are
				// added through the dispatcher.
				if (!service.Servers.Contains (leftServer))
					useUIThreadIfNeeded (delegate {
						service.Servers.Add (leftServer);
					});
					
				// A server is marked visited even when it already existed; only servers added here
				// count as seen for the unknown-server scan.
				visitedServers.Add (leftServer);
			}
				
			if (rightServer != null) {
				if (!service.Servers.Contains (rightServer))
					useUIThreadIfNeeded (delegate {
						service.Servers.Add (rightServer);
					});
					
				visitedServers.Add (rightServer);
			}
			
			
			log.Debug ("Getting volume objects");
			// find or create some volumes we know we're sure of.
			Volume leftVolume = null;
			Volume rightVolume = null;
			findOrCreateVolumes (serviceEndpointPair, leftServer, rightServer, out leftVolume, out rightVolume);

			// get the newest model values into the left volume, change events all up
			if (leftVolume != null) {
				try {
					useUIThreadIfNeeded (delegate {
						leftVolume.FileSystem = serviceEndpointPair.LeftVolumeFilesystem;
						leftVolume.LastModified = serviceEndpointPair.LeftVolumeLastModified;
						leftVolume.TotalSize = serviceEndpointPair.LeftVolumeSize;
						leftVolume.Attributes = serviceEndpointPair.LeftVolumeAttributes;
						leftVolume.MirrorRole = StateUpdater.determineExternalMirrorRole (serviceEndpointPair.LeftMirrorRole);
						leftVolume.Signature = serviceEndpointPair.LeftVolumeSignature;
						leftVolume.SnapshotLocationNoSync = serviceEndpointPair.LeftSnapshotLocation;
					});

					// leftServer is non-null whenever leftVolume is, because findOrCreateVolumes
					// only creates a volume for a non-null server.
					if (!leftServer.Volumes.Contains (leftVolume)) {
						useUIThreadIfNeeded (delegate {
							leftServer.Volumes.Add (leftVolume);
						});
					}
				} catch (System.Exception e) {
					log.Error ("Failed to get volume information for volume '"+leftVolume.Path+"' from server '"+leftServer.Address+"': " + e, e);
				}
				
				// The volume counts as visited even if refreshing its fields failed, so a failed
				// read does not cause the volume to be removed.
				visitedVolumes.Add (leftVolume);
			}
			
			if (rightVolume != null) {
				try {
					useUIThreadIfNeeded (delegate {
						rightVolume.FileSystem = serviceEndpointPair.RightVolumeFilesystem;
						rightVolume.LastModified = serviceEndpointPair.RightVolumeLastModified;
						rightVolume.TotalSize = serviceEndpointPair.RightVolumeSize;
						rightVolume.Attributes = serviceEndpointPair.RightVolumeAttributes;
						rightVolume.MirrorRole = StateUpdater.determineExternalMirrorRole (serviceEndpointPair.RightMirrorRole);
						rightVolume.Signature = serviceEndpointPair.RightVolumeSignature;
						rightVolume.SnapshotLocationNoSync = serviceEndpointPair.RightSnapshotLocation;
	
					});
	
					if (!rightServer.Volumes.Contains (rightVolume)) {
						useUIThreadIfNeeded (delegate {
							rightServer.Volumes.Add (rightVolume);
						});
					}
				} catch (System.Exception e) {
					log.Error ("Failed to get volume information for volume '" + rightVolume.Path + "' from server '" + rightServer.Address + "': " + e, e);
				}
				
				visitedVolumes.Add (rightVolume);
			}
			
			log.Debug ("Getting mirror objects");
			// now if we have a job and we can find a good potentialMirror in that job, update or create the mirror and maybe even the job
			Mirror mirror = null;		// there's a potential race condition here where we're double adding the mirror in the UI
			if (serviceLevelJob != null) {
				log.Debug ("Getting mirror objects including the job");
				findOrCreateMirrorAndJob(serviceLevelJob, serviceEndpointPair, leftVolume, rightVolume, ref mirror);
			} else {
				log.Debug ("Getting mirror objects without a job");
				findOrCreateMirrorWithoutJob (serviceEndpointPair, leftVolume, rightVolume, ref mirror);
			}
				
			// update our view of the mirror with the latest from SDR
			if (mirror != null) {
				try {		// this whole block can throw exceptions when you try to contact a dead looking server (or when silly things happen with the network)
					// Compression and bandwidth limit are only queried for servers that look
					// alive, to avoid network calls to a server already marked dead.
					if (mirror.Source.Server.IsAlive) {
						try {
							if (log.IsDebugEnabled)
								log.Debug ("Fetching compression and bw limit values");
			
							uint compression = service.SDRService.getCompressionRatio (mirror.Source.Server.Address, mirror.Source.Path, mirror.TargetNetworkConnection.IPAddress.ToString ());
							uint bwlimit = service.SDRService.getBandwidthLimit (mirror.Source.Server.Address, mirror.Source.Path, mirror.TargetNetworkConnection.IPAddress.ToString ());
							if (log.IsDebugEnabled)
								log.Debug ("For server " + mirror.Source.Server.Address + ", volume path " + mirror.Source.Path + " and target IP " + mirror.TargetNetworkConnection.IPAddress.ToString () + ", compression and bw limit are: " + compression + " and " + bwlimit);
								
							useUIThreadIfNeeded (delegate {
								mirror.CompressionNoSync = (int)compression;
								mirror.MaxBandwidthKbpsNoSync = (int)bwlimit;
							});
						} catch (FileNotFoundException) {		// this happens all the time on the individual target mirrors - is it ok?
							if (log.IsInfoEnabled)
								log.Info ("For server " + mirror.Source.Server.Address + ", volume path " + mirror.Source.Path + " and target IP " + mirror.TargetNetworkConnection.IPAddress.ToString () + ", compression and bw limit are not available.");
						}
					} else {
						log.DebugFormat("Skipped compression/bwlimit fetch for dead-looking server: {0}", mirror.Source.Server.Name);
					}
					
					// if we're in resyncing state, grab the latest numbers for resync status - this will tell us that we can't resync if the source volume is too small
					
					if (mirror.State == MirrorState.Resyncing) {
						VolumeInfo volInfo = service.SDRService.getVolumeInfo (mirror.Source.Server.Address, mirror.Source.Path);
						// The target is matched by both IP address and target path; if no entry
						// matches, the remaining count is set to 0.
						List<TargetInfo> foundTargetInfos = volInfo.TargetList.Where (tar => IPAddressEquals(mirror.TargetNetworkConnection.IPAddress, tar.TargetSystem) && tar.TargetVolume == mirror.Target.Path).ToList ();
						if (foundTargetInfos.Count > 0) {
							useUIThreadIfNeeded (delegate {
								mirror.ResyncBytesRemaining = StateUpdater.calculateResyncBytesRemaining (foundTargetInfos [0].ResyncStatus.DirtyBlocks);
							});
							
							if (log.IsDebugEnabled)
								log.Debug ("Set the resync bytes remaining to " + mirror.ResyncBytesRemaining);
						} else {
							useUIThreadIfNeeded (delegate {
								mirror.ResyncBytesRemaining = 0;
							});
						}
					} else {
						useUIThreadIfNeeded (delegate {
							mirror.ResyncBytesRemaining = 0;
						});
					}
				} catch (System.Exception e) {
					log.Error ("Failed to get compression, bwlimit, and/or target information for volume '" + mirror.Source.Path + "' from server '" + mirror.Source.Server.Address + "': " + e, e);
				}
			
				// Source, target and job lists are each checked with Contains before adding, so a
				// mirror found again on a later poll is not listed twice.
				if (!mirror.Source.Mirrors.Contains (mirror)) {
					useUIThreadIfNeeded (delegate {
						mirror.Source.Mirrors.Add (mirror);
					});
				}
			
				if (!mirror.Target.Mirrors.Contains (mirror)) {
					useUIThreadIfNeeded (delegate {
						mirror.Target.Mirrors.Add (mirror);
					});
				}
				
				if (mirror.Job != null && !mirror.Job.Mirrors.Contains (mirror)) {
					useUIThreadIfNeeded (delegate {
						mirror.Job.Mirrors.Add (mirror);
					});
				}
				
				// The mirror is marked visited here, after it is linked; a pair that produced no
				// mirror adds nothing, so any old mirror for it is removed as stale.
				visitedMirrors.Add (mirror);
				
				// now add the job if it's not been added yet
				if (mirror.Job != null) {
					if (!service.Jobs.Contains (mirror.Job)) {
						useUIThreadIfNeeded (delegate {
							service.Jobs.Add (mirror.Job);
						});
					}
					visitedJobs.Add (mirror.Job);
				}
			}
		}
		
		
		/**
		 * given we have job level information, try to find a potential mirror 
		 * that matches the info in the potential mirror. If found, update it 
		 * if needed, if not found, create one.
		 * 
		 * We can use perhaps a bit more than a unique constraint search now, since 
		 * we have the advantage of job-level information. 
		 */
		private void findOrCreateMirrorAndJob (DorneVik.Model.DataReplication.Job serviceLevelJob, EndpointPair serviceEndpointPair, Volume leftVolume, Volume rightVolume, ref Mirror mirror) {
			String foundFormatString = "Found existing mirror object for {0}:{1}:{2} => {3}:{4}:{5}";
			String createdFormatString = "Created new mirror object for {0}:{1}:{2} => {3}:{4}:{5} and set it's job to '{6}'";
			String foundFormatStringForJob = "Found existing Job for {0}:{1}";
			String createdFormatStringForJob = "Created new Job for {0}:{1}";
			
			
			if (log.IsDebugEnabled)
				log.Debug ("Looking for mirrors that go with potential endpoint pair: " + serviceEndpointPair + " for servers " + (leftVolume != null ? leftVolume.Server.Name : "<null>") + " and " + (rightVolume != null ? rightVolume.Server.Name : "<null>") + " and volumes " + (leftVolume != null ? leftVolume.Path : "<null> ") + " and " + (rightVolume != null ? rightVolume.Path : "<null>"));

			// first look for the job
			List<IJob> jobsMatchingJobs;
			jobsMatchingJobs = service.Jobs.Where (job => ((((Job)job).JobId != "-new-" && ((Job)job).JobId == serviceLevelJob.JobId) || job.Name == serviceLevelJob.Name)).ToList ();
			
			Job jobToUse = null;
			if (jobsMatchingJobs.Count > 0) {
				jobToUse = (Job)jobsMatchingJobs [0];
				if (log.IsDebugEnabled)
					log.Debug (String.Format (foundFormatStringForJob, jobToUse.JobId, jobToUse.Name));
			} else {
				jobToUse = new Job (serviceLevelJob.JobId, serviceLevelJob.Name, serviceLevelJob.Description, service);
				if (log.IsDebugEnabled)
					log.Debug (String.Format (createdFormatStringForJob, jobToUse.JobId, jobToUse.Name));
				jobToUse.IsCommitted = true;
			}

			// SyncType "D" pairs never become mirrors here; they only appear as shared
			// relationships through fillPotentialEndpoints.
			if (leftVolume != null && rightVolume != null && serviceEndpointPair.SyncType != "D") {
				// The split-brain case, where both sides claim Source, reuses the left-as-source
				// path, so the left volume becomes the mirror source.
				if (looksLikeLeftSideSourceMirror (leftVolume, rightVolume, serviceEndpointPair) || looksLikeSplitBrain (leftVolume, rightVolume, serviceEndpointPair)) {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like a left-side-source or split-brain arrangement");
					List<IMirror> mirrorMatches = leftVolume.Mirrors.Where (mir => 
					                                                        (
							mir.Source.Path == serviceEndpointPair.LeftVolumePath 
							&& IPAddressEquals (mir.SourceNetworkConnection.IPAddress, serviceEndpointPair.LeftAddress) 
							&& mir.Target.Path == serviceEndpointPair.RightVolumePath 
							&& IPAddressEquals (mir.TargetNetworkConnection.IPAddress, serviceEndpointPair.RightAddress) 
					         && (mir.Job == null || ((Job)mir.Job).JobId == serviceLevelJob.JobId)
					                                                         )).ToList ();
					
					// Special logic here - there is a chance that the potential endpoint pair could be matching an already-existing mirror
					// that's already been confirmed - in which case what we have in the left volume has the server and volume paths backwards.
					if (mirrorMatches.Count < 1 && leftVolume.MirrorRole == rightVolume.MirrorRole) {
						if (log.IsDebugEnabled)
							log.Debug ("Going reverse mirror match in a split brain case.");
						
						mirrorMatches = rightVolume.Mirrors.Where (mir => 
						                                           (
								mir.Source.Path == serviceEndpointPair.RightVolumePath 
								&& IPAddressEquals (mir.SourceNetworkConnection.IPAddress, serviceEndpointPair.RightAddress) 
								&& mir.Target.Path == serviceEndpointPair.LeftVolumePath 
								&& IPAddressEquals (mir.TargetNetworkConnection.IPAddress, serviceEndpointPair.LeftAddress) 
						         && (mir.Job == null || ((Job)mir.Job).JobId == serviceLevelJob.JobId)
						                                                            )).ToList ();
					}
					
					if (mirrorMatches.Count > 0) {
						mirror = (Mirror)mirrorMatches [0];
						if (log.IsDebugEnabled)
							log.Debug (String.Format (foundFormatString, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress, mirror.Target.Path));
					} else {
						// have to go ahead and create a new mirror object if needed
						NetworkConnection leftNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.LeftAddress));
						NetworkConnection rightNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.RightAddress));
						mirror = new Mirror (service, null, leftVolume, leftNC, rightVolume, rightNC);
						mirror.IsAsynchronous = serviceEndpointPair.SyncType == "A" ? true : false;
						if (log.IsDebugEnabled)
							log.Debug (String.Format (createdFormatString, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress, mirror.Source.Path, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress, mirror.Target.Path, "-not-set-yet-"));
					}
					
					// then update the job with the potential mirror 
					
					if (jobToUse != null) {
						// jobToUse is never null at this point, so the mirror is always assigned
						// to the polled job.
						mirror.Job = jobToUse;
					}
					
					// and now gather all these potential mirrors into the job's information
					useUIThreadIfNeeded (delegate {
						fillPotentialEndpoints (jobToUse, serviceLevelJob);
					});

					// but wait! the mirror doesn't know right away that it can get smacked around by C1! 
					if (mirror.Source != leftVolume)
						mirror.Source = leftVolume;
					if (mirror.Target != rightVolume)
						mirror.Target = rightVolume;
						
					// check for known-wacky-but-happens-anyway conditions that indicate we should retract the mirror "state"
					if(endpointAddressesDisagree (leftVolume, rightVolume, serviceEndpointPair)) {
						// revert to unknown state because we have an authoritative reason to think we can't see half the story
						mirror.State = MirrorState.None;
					} else {		// the assumption here is that the else statement is our "mirror as specified by json" assignment
						mirror.State = StateUpdater.determineExternalMirrorState (serviceEndpointPair.LeftMirrorState, serviceEndpointPair.RightMirrorState);
					}
				} else if (looksLikeRightSideSourceMirror (leftVolume, rightVolume, serviceEndpointPair)) {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like a right-side-source arrangement");
					// Mirror search uses the right side as source, matching the order of the
					// constructor below.
					List<IMirror> mirrorMatches = rightVolume.Mirrors.Where (mir => mir.Source.Path == serviceEndpointPair.RightVolumePath && IPAddressEquals (mir.SourceNetworkConnection.IPAddress, serviceEndpointPair.RightAddress) && mir.Target.Path == serviceEndpointPair.LeftVolumePath && IPAddressEquals (mir.TargetNetworkConnection.IPAddress, serviceEndpointPair.LeftAddress) && (mir.Job == null || ((Job)mir.Job).JobId == serviceLevelJob.JobId)).ToList ();
					
					if (mirrorMatches.Count > 0) {
						mirror = (Mirror)mirrorMatches [0];
						if (log.IsDebugEnabled)
							log.Debug (String.Format (foundFormatString, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path));
					} else {
						NetworkConnection rightNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.RightAddress));
						NetworkConnection leftNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.LeftAddress));
						// have to go ahead and create a new mirror object if needed
						mirror = new Mirror (service, null, rightVolume, rightNC, leftVolume, leftNC);
						mirror.IsAsynchronous = serviceEndpointPair.SyncType == "A" ? true : false;
						if (log.IsDebugEnabled)
							log.Debug (String.Format (foundFormatString, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path, "-not-set-yet-"));
					}
					
					// then update the job with the potential mirror 
					
					if (jobToUse != null) {
						mirror.Job = jobToUse;
					}
					
					// and now gather all these potential mirrors into the job's information
					useUIThreadIfNeeded (delegate {
						fillPotentialEndpoints (jobToUse, serviceLevelJob);
					});

					// but wait! the mirror doesn't know right away that it can get smacked around by C1! 
					if (mirror.Source != rightVolume)
						mirror.Source = rightVolume;
					if (mirror.Target != leftVolume)
						mirror.Target = leftVolume;

					// check for known-wacky-but-happens-anyway conditions that indicate we should retract the mirror "state"
					if(endpointAddressesDisagree (leftVolume, rightVolume, serviceEndpointPair)) {
						// revert to unknown state because we have an authoritative reason to think we can't see half the story
						mirror.State = MirrorState.None;
					} else {
						// The arguments are passed right first because the right volume is the
						// source here.
						mirror.State = StateUpdater.determineExternalMirrorState (serviceEndpointPair.RightMirrorState, serviceEndpointPair.LeftMirrorState);
					}
				} else {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like the two endpoints are not a source and target, skipping mirror find/create.");
				}
			} else {
				if (log.IsDebugEnabled)
					log.Debug ("Looks like I don't have info for both endpoints (one or both is null), skipping mirror find/create.");
			}
		}
		
		/**
		 * given that we didn't see a job for this potental mirror, we go 
		 * hunting for it the old fashioned way by checking unique contraints. 
		 * That is, for any given mirror, the source must only appear once as a
		 * source, and the target must only appear once as a target. If that 
		 * constraint is met, we find or create the mirror.
		 */
		private void findOrCreateMirrorWithoutJob (EndpointPair serviceEndpointPair, Volume leftVolume, Volume rightVolume, ref Mirror mirror) {
			String foundFormatString = "Found existing mirror object for {0}:{1}:{2} => {3}:{4}:{5}";
			String createdFormatString = "Created new mirror object for {0}:{1}:{2} => {3}:{4}:{5} and left the job null";

			if (log.IsDebugEnabled)
				log.Debug ("Looking for mirrors that go with potential endpoint pair: " + serviceEndpointPair + " for servers " + (leftVolume != null ? leftVolume.Server.Name : "<null>") + " and " + (rightVolume != null ? rightVolume.Server.Name : "<null>") + " and volumes " + (leftVolume != null ? leftVolume.Path : "<null> ") + " and " + (rightVolume != null ? rightVolume.Path : "<null>"));

			// first find out if we have a valid set of endpoints at all - i.e. a (left) source and a (right) target 
			if (leftVolume != null && rightVolume != null) {
				
				// Without job information a mirror is only built when the roles are exactly Source
				// and Target in either order; split brain and unknown roles produce no mirror.
				if (leftVolume.MirrorRole == MirrorRole.Source && rightVolume.MirrorRole == MirrorRole.Target) {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like the left endpoint is a source and the right endpoint is a target");
					List<IMirror> mirrorMatches = leftVolume.Mirrors.Where (mir => mir.Source.Path == serviceEndpointPair.LeftVolumePath && IPAddressEquals (mir.SourceNetworkConnection.IPAddress, serviceEndpointPair.LeftAddress) && mir.Target.Path == serviceEndpointPair.RightVolumePath && IPAddressEquals (mir.TargetNetworkConnection.IPAddress, serviceEndpointPair.RightAddress)).ToList ();
					
					if (mirrorMatches.Count > 0) {
						mirror = (Mirror)mirrorMatches [0];
						if (log.IsDebugEnabled)
							log.Debug (String.Format (foundFormatString, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path));
					} else {
						// have to go ahead and create a new mirror object if needed
						NetworkConnection leftNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.LeftAddress));
						NetworkConnection rightNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.RightAddress));
						mirror = new Mirror (service, null, leftVolume, leftNC, rightVolume, rightNC);
						mirror.IsAsynchronous = serviceEndpointPair.SyncType == "A" ? true : false;
						if (log.IsDebugEnabled)
							log.Debug (String.Format (createdFormatString, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path));
					}
					
					// but wait! the mirror doesn't know right away that it can get smacked around by C1! 
					mirror.State = StateUpdater.determineExternalMirrorState (serviceEndpointPair.LeftMirrorState, serviceEndpointPair.RightMirrorState);
				} else if (leftVolume.MirrorRole == MirrorRole.Target && rightVolume.MirrorRole == MirrorRole.Source) {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like the left endpoint is a target and the right endpoint is a source");
					List<IMirror> mirrorMatches = rightVolume.Mirrors.Where (mir => mir.Source.Path == serviceEndpointPair.RightVolumePath && IPAddressEquals (mir.SourceNetworkConnection.IPAddress, serviceEndpointPair.RightAddress) && mir.Target.Path == serviceEndpointPair.LeftVolumePath && IPAddressEquals (mir.TargetNetworkConnection.IPAddress, serviceEndpointPair.LeftAddress)).ToList ();
					
					if (mirrorMatches.Count > 0) {
						mirror = (Mirror)mirrorMatches [0];
						if (log.IsDebugEnabled)
							log.Debug (String.Format (foundFormatString, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path));
					} else {
						// have to go ahead and create a new mirror object if needed
						NetworkConnection rightNC = new NetworkConnection(IPAddress.Parse (serviceEndpointPair.RightAddress));
						NetworkConnection leftNC =  new NetworkConnection(IPAddress.Parse (serviceEndpointPair.LeftAddress));
						mirror = new Mirror (service, null, rightVolume, rightNC, leftVolume, leftNC);
						mirror.IsAsynchronous = serviceEndpointPair.SyncType == "A" ? true : false;
						if (log.IsDebugEnabled)
							log.Debug (String.Format (createdFormatString, mirror.Target.Server.Name, mirror.TargetNetworkConnection.IPAddress.ToString (), mirror.Target.Path, mirror.Source.Server.Name, mirror.SourceNetworkConnection.IPAddress.ToString (), mirror.Source.Path));
					}
					
					// but wait! the mirror doesn't know right away that it can get smacked around by C1! 
					mirror.State = StateUpdater.determineExternalMirrorState (serviceEndpointPair.RightMirrorState, serviceEndpointPair.LeftMirrorState);
				} else {
					if (log.IsDebugEnabled)
						log.Debug ("Looks like the two endpoints are not a source and target, skipping mirror find/create.");
				}
			} else {
				if (log.IsDebugEnabled)
					log.Debug ("Looks like I don't have info for both endpoints (one or both is null), skipping mirror find/create.");
			}
		}

		/**
		 * Given a serviceEndpointPair (either a left or a right probably), find
		 * or create matching servers and volumes in the C1 model.
		 */
		private void findOrCreateVolumes (EndpointPair serviceEndpointPair, Server leftServer, Server rightServer, out Volume leftVolume, out Volume rightVolume) {
			String foundFormatString = "Found existing ({0}) volume object for {1} on server {2}: {3}";
			String createdFormatString = "Created new ({0}) volume object for {1} on server {2}: {3}";
			
			if (log.IsDebugEnabled)
				log.Debug ("Looking for volumes that go with potential endpoint pair: " + serviceEndpointPair + " for servers " + leftServer + " and " + rightServer);
			
			leftVolume = null;
			rightVolume = null;
			if (leftServer != null) {
				// Volumes are matched by path only within the given server, so the same path on
				// two servers gives two volumes.
				List<IVolume> leftTmp = leftServer.Volumes.Where (vol => vol.Path == serviceEndpointPair.LeftVolumePath).ToList ();
				if (leftTmp.Count > 0) {
					leftVolume = (Volume)leftTmp [0];
					if (log.IsDebugEnabled)
						log.Debug (string.Format (foundFormatString, "left", serviceEndpointPair.LeftVolumePath, leftServer.Name, leftVolume.GetHashCode()));
					
				} else {
					// New volumes are not attached to server.Volumes here; the caller adds them
					// through the UI thread.
					leftVolume = new Volume (service, serviceEndpointPair.LeftVolumePath, serviceEndpointPair.LeftVolumePath, serviceEndpointPair.LeftVolumeSize);
					leftVolume.Server = leftServer;
					if (log.IsDebugEnabled)
						log.Debug (String.Format (createdFormatString, "left", serviceEndpointPair.LeftVolumePath, leftServer.Name, leftVolume.GetHashCode()));
				}
			}
			
			if (rightServer != null) {
				List<IVolume> rightTmp = rightServer.Volumes.Where (vol => vol.Path == serviceEndpointPair.RightVolumePath).ToList ();
				if (rightTmp.Count > 0) {
					rightVolume = (Volume)rightTmp [0];
					if (log.IsDebugEnabled)
						log.Debug (string.Format (foundFormatString, "right", serviceEndpointPair.RightVolumePath, rightServer.Name, rightVolume.GetHashCode()));
					
				} else {
					rightVolume = new Volume (service, serviceEndpointPair.RightVolumePath, serviceEndpointPair.RightVolumePath, serviceEndpointPair.RightVolumeSize);
					rightVolume.Server = rightServer;
					if (log.IsDebugEnabled)
						log.Debug (String.Format (createdFormatString, "right", serviceEndpointPair.RightVolumePath, rightServer.Name, rightVolume.GetHashCode()));
				}
			}
		}

		/**
		 * Given a service endpoint pair, find (or create) two potential servers
		 * in our API model. Use server name to find the server object.
		 */
		private void findOrCreateServers (EndpointPair serviceEndpointPair, out Server leftServer, out Server rightServer) {
			if (log.IsDebugEnabled)
				log.Debug ("Looking for servers that go with potential endpoint pair: " + serviceEndpointPair);
			
			// Servers are matched by name; the name is also used as the address of any new server
			// created here.
			List<IServer> leftTmp = service.Servers.Where (server => server.Name == serviceEndpointPair.LeftServerName).ToList ();
			List<IServer> rightTmp = service.Servers.Where (server => server.Name == serviceEndpointPair.RightServerName).ToList ();

			leftServer = null;
			rightServer = null;
			
			if (leftTmp.Count > 0) {
				leftServer = (Server)leftTmp [0];
				if (log.IsDebugEnabled)
					log.Debug ("Found existing (left) server object for " + serviceEndpointPair.LeftServerName + ": " + leftServer.GetHashCode());
			} else if (serviceEndpointPair.LeftServerName != null) {
				leftServer = new Server (serviceEndpointPair.LeftServerName, serviceEndpointPair.LeftServerName, service);
				if (log.IsDebugEnabled)
					log.Debug ("Created new (left) server object for " + serviceEndpointPair.LeftServerName + ": " + leftServer.GetHashCode());
			}
			
			if (rightTmp.Count > 0) {
				rightServer = (Server)rightTmp [0];
				if (log.IsDebugEnabled)
					log.Debug ("Found existing (right) server object for " + serviceEndpointPair.RightServerName + ": " + rightServer.GetHashCode());
			} else if (serviceEndpointPair.RightServerName != null) {
				rightServer = new Server (serviceEndpointPair.RightServerName, serviceEndpointPair.RightServerName, service);
				if (log.IsDebugEnabled)
					log.Debug ("Created new (right) server object for " + serviceEndpointPair.RightServerName + ": " + rightServer.GetHashCode());
			}
		}

		internal static MirrorState determineExternalMirrorState (DorneVik.Model.DataReplication.MirrorState internalSourceState, DorneVik.Model.DataReplication.MirrorState internalTargetState) {
			MirrorState externalState = MirrorState.None;
			// The source state is used unless it is None, in which case the target state is used;
			// for example Source=None with Target=Paused gives Paused.
			DorneVik.Model.DataReplication.MirrorState useState = internalSourceState;
			if (useState == DorneVik.Model.DataReplication.MirrorState.None)
				useState = internalTargetState;
				
			switch (useState) {
			case DorneVik.Model.DataReplication.MirrorState.Mirror:
				externalState = MirrorState.Active;
				break;
			case DorneVik.Model.DataReplication.MirrorState.Paused:
				externalState = MirrorState.Paused;
				break;
			case DorneVik.Model.DataReplication.MirrorState.Resync:
				externalState = MirrorState.Resyncing;
				break;
			case DorneVik.Model.DataReplication.MirrorState.ResyncPending:
				externalState = MirrorState.ResyncPending;
				break;
			case DorneVik.Model.DataReplication.MirrorState.Broken:
				externalState = MirrorState.Broken;
				break;
			case DorneVik.Model.DataReplication.MirrorState.None:
				externalState = MirrorState.None;
				break;
			default:
				// Any internal state that is not listed here maps to None.
				externalState = MirrorState.None;
				break;
			}
			
			if (log.IsDebugEnabled)
				log.Debug ("Internal state of " + useState + " becomes external state of " + externalState);
			
			return externalState;
		}
		
		internal static MirrorRole determineExternalMirrorRole (DorneVik.Model.DataReplication.MirrorRole internalRole) {
			MirrorRole externalRole = MirrorRole.None;
			switch (internalRole) {
			case DorneVik.Model.DataReplication.MirrorRole.Source:
				externalRole = MirrorRole.Source;
				break;
			case DorneVik.Model.DataReplication.MirrorRole.Target:
				externalRole = MirrorRole.Target;
				break;
			case DorneVik.Model.DataReplication.MirrorRole.None:
				externalRole = MirrorRole.None;
				break;
			default:
				// Unlisted internal roles map to None, which the role checks then treat as neither
				// Source nor Target.
				externalRole = MirrorRole.None;
				break;
			}
			
			if (log.IsDebugEnabled)
				log.Debug ("Internal role of " + internalRole + " becomes external role of " + externalRole);
			
			return externalRole;
		}
		
		/**
		 * Given a whole mess of blocks, make up for the fact that the UI lies 
		 * to itself and show it a byte count. 
		 */
		internal static ulong calculateResyncBytesRemaining (ulong blocks) {
			// 65536 bytes per block; 10 dirty blocks give 655360 bytes. The product wraps silently
			// past ulong range, since the code does not run in a checked context.
			return blocks * RESYNC_BYTES_PER_BLOCK;
		}

		/**
		 * Look at each server in the current model, see if it comes back to life or looks dead.
		 * 
		 * This routine is intended to be called repeatedly until it gives us all the information we're looking for. 
		 */
		internal void updateAliveLookingServers () {

			// Does nothing until the first updateObjectGraphs pass has set objectGraphsUpdated.
			if (!objectGraphsUpdated)
				return;
			
			List<IServer> tmpList = new List<IServer> ();
			Monitor.Enter (serviceCollectionMonitor);
			// The servers are copied under the lock so that reachability checks, which may be
			// slow, run without holding the monitor.
			tmpList.AddRange(service.Servers);
			Monitor.Exit (serviceCollectionMonitor);

			// make a copy because we'll go do long running stuff... 
			startupServers = new List<IServer>(tmpList);
			
			foreach (IServer server in tmpList) {
				if (service.SDRService.isServiceReachable (server.Address)) {
					if (!server.IsAlive) {
						// make a note that we're seeing the server come back to life 
						ThreadContext.Properties["EventID"] = SERVER_LOOKS_ALIVE_EVENT_ID;
						log.WarnFormat ("Server '{0}' (via {1}) has come back to life!", server.Name, server.Address);
						ThreadContext.Properties.Remove("EventID");
					}

					// has to do with event contention on this variable - make it self clearing
					lock (serviceCollectionMonitor) {
						// IsAlive is set even when it was already true; the dispatcher call is made
						// each time.
						useUIThreadIfNeeded (delegate {
							((Server)server).IsAlive = true;
						});
					}
				} else {
					lock (serviceCollectionMonitor) {
						useUIThreadIfNeeded (delegate {
							((Server)server).IsAlive = false;
						});
					}
					ThreadContext.Properties["EventID"] = SERVER_LOOKS_DEAD_EVENT_ID;
					log.WarnFormat ("Server '{0}' (via {1}) looks dead! Setting it's flag and ignoring until we check again.", server.Name, server.Address);
					ThreadContext.Properties.Remove("EventID");
				}
				// Each checked server is removed from startupServers whether or not it answered,
				// so this list empties after one full pass.
				startupServers.Remove (server);
			}
			
			// mark the service up if we've seen all servers
			if (!service.SdrInitialized && startupServers.Count == 0)
				service.SdrInitialized = true;
			
			if (service.InitCtrlVisible && service.SdrInitialized)
				service.InitCtrlVisible = false;
		}

		/**
		 * Fill in the PotentialMirros member of the job (an API planned feature) with 
		 * one or more mirrors we know about. 
		 */
		private void fillPotentialEndpoints (Job apiJob, DorneVik.Model.DataReplication.Job backendJob) {
			// Both lists are rebuilt from scratch on every call, so they always reflect only the
			// latest backend job.
			apiJob.PotentialMirrors.Clear ();
			apiJob.SharedRelationships.Clear ();
			foreach (DorneVik.Model.DataReplication.JobVolume jv in backendJob.Volumes) {
				foreach (DorneVik.Model.DataReplication.EndpointPair cp in jv.Endpoints) {
					Volume leftSideVolume = new Volume (service, cp.LeftVolumePath, cp.LeftVolumePath,cp.LeftVolumeSize);
					Volume rightSideVolume = new Volume (service, cp.RightVolumePath, cp.RightVolumePath, cp.RightVolumeSize);
					
					// These volumes and servers are separate objects used for display only; they
					// are not added to service.Servers.
					leftSideVolume.Server = new Server (cp.LeftServerName, cp.LeftServerName, service);
					rightSideVolume.Server = new Server (cp.RightServerName, cp.RightServerName, service);
					
					NetworkConnection leftConn = new NetworkConnection(IPAddress.Parse (cp.LeftAddress));
					NetworkConnection rightConn = new NetworkConnection(IPAddress.Parse (cp.RightAddress));
					// The two flags come from SyncType: "A" gives asynchronous and "D" gives
					// shared disk.
					ConnectionPair cPair = new ConnectionPair (leftSideVolume, leftConn, rightSideVolume, rightConn, cp.SyncType == "A", cp.SyncType == "D");
					apiJob.PotentialMirrors.Add (cPair);
					if (cPair.IsSharedDisk) {
						apiJob.SharedRelationships.Add (cPair);
					}
				}
			}
		}
		
		/**
		 * check for conditions that tell us we can't be looking at a mirror in 
		 * the state that we're going to assign to it. This is a specific workaround
		 * for mirrorstates that are coming out of the codebase in a known state
		 * but not actually being the real story for the given mirror.
		 */
		private bool endpointAddressesDisagree (Volume leftVolume, Volume rightVolume, EndpointPair endpointPair) {
			bool leftServerAlive = leftVolume.Server.IsAlive;
			bool rightServerAlive = rightVolume.Server.IsAlive;
			
			bool leftAddressesAgree = endpointPair.LeftAddress == endpointPair.LeftRemoteAddress;
			bool rightAddressesAgree = endpointPair.RightAddress == endpointPair.RightRemoteAddress;
			
			// True only when both servers are alive and exactly one side's local address matches
			// its remote address.
			bool result = ((leftServerAlive && rightServerAlive) && (!(leftAddressesAgree == rightAddressesAgree)));
			
			log.DebugFormat ("checking for wacky/disagreeing addresses: '{0}' => '{1}' along with pair '{2}', yielding result: {3}", leftVolume.MirrorRole, rightVolume.MirrorRole, endpointPair, result);
			
			return result;
		}

		/**
		 * Try to decide if we are most certainly looking at a left-source-side 
		 * mirror or not. We don't (yet) know about all the various "wacky but
		 * that's what the json says" cases, but I expect we will over time... 
		 * 
		 * One place where this is not truly known is 1:many source to target
		 * replication, where the user can choose a windows, red hat or other
		 * supported target, but they have to choose one - we don't want to
		 * assume our choice is the same as theirs. 
		 */
		private bool looksLikeLeftSideSourceMirror (Volume leftVolume, Volume rightVolume, EndpointPair endpointPair) {
			bool leftServerAlive = leftVolume.Server.IsAlive;
			bool rightServerAlive = rightVolume.Server.IsAlive;
			
			bool leftThinksSource = leftVolume.MirrorRole == MirrorRole.Source;
			bool rightThinksSource = rightVolume.MirrorRole == MirrorRole.Source;
			
			bool leftThinksTarget = leftVolume.MirrorRole == MirrorRole.Target;
			bool rightThinksTarget = rightVolume.MirrorRole == MirrorRole.Target;
			
			bool leftAddressesAgree = endpointPair.LeftAddress == endpointPair.LeftRemoteAddress;
			bool rightAddressesAgree = endpointPair.RightAddress == endpointPair.RightRemoteAddress;
			
			// Left is source when left is not Target and right is not Source, a left Source claim
			// comes with left alive, a right Target claim comes with right alive, and at least one
			// side's addresses agree. Two None roles with both servers dead and matching addresses
			// still pass this test.
			bool result = ((!((leftThinksTarget) || (rightThinksSource))) && ((leftServerAlive) || (!(leftThinksSource))) && ((rightServerAlive) || (!(rightThinksTarget))) && (leftAddressesAgree || rightAddressesAgree));

			log.DebugFormat ("checking for left-side-source mirror evidence: '{0}' => '{1}' along with pair '{2}', yielding result: {3}", leftVolume.MirrorRole, rightVolume.MirrorRole, endpointPair, result);

			return result;
		}
		
		/**
		 * Like the other cases but just reversed/flipped around. Try to be cautious and 
		 * sure of most/all available possible states we can get ourselves into, while
		 * listing (well commenting) the known "wacky but possible" ones.
		 */
		private bool looksLikeRightSideSourceMirror (Volume leftVolume, Volume rightVolume, EndpointPair endpointPair) {
			bool leftServerAlive = leftVolume.Server.IsAlive;
			bool rightServerAlive = rightVolume.Server.IsAlive;
			
			bool leftThinksSource = leftVolume.MirrorRole == MirrorRole.Source;
			bool rightThinksSource = rightVolume.MirrorRole == MirrorRole.Source;
			
			bool leftThinksTarget = leftVolume.MirrorRole == MirrorRole.Target;
			bool rightThinksTarget = rightVolume.MirrorRole == MirrorRole.Target;
			
			bool leftAddressesAgree = endpointPair.LeftAddress == endpointPair.LeftRemoteAddress;
			bool rightAddressesAgree = endpointPair.RightAddress == endpointPair.RightRemoteAddress;
			
			// The mirror image of the left-side test with the roles swapped. It is checked only
			// when the left-side and split-brain tests both fail.
			bool result = ((!((rightThinksTarget) || (leftThinksSource))) && ((rightServerAlive) || (!(rightThinksSource))) && ((leftServerAlive) || (!(leftThinksTarget))) && (rightAddressesAgree || leftAddressesAgree));

			log.DebugFormat ("checking for right-side-source mirror evidence: '{0}' => '{1}' along with pair '{2}', yielding result: {3}", leftVolume.MirrorRole, rightVolume.MirrorRole, endpointPair, result);

			return result;
		}

		private bool looksLikeSplitBrain (Volume leftVolume, Volume rightVolume, EndpointPair endpointPair) {
			bool leftServerAlive = leftVolume.Server.IsAlive;
			bool rightServerAlive = rightVolume.Server.IsAlive;
			
			bool leftThinksSource = leftVolume.MirrorRole == MirrorRole.Source;
			bool rightThinksSource = rightVolume.MirrorRole == MirrorRole.Source;
			
			// Both servers must be alive; if one is dead, two Source claims are not treated as
			// split brain.
			bool result = leftServerAlive && rightServerAlive && leftThinksSource && rightThinksSource;
			
			log.DebugFormat ("checking for split-brain evidence: '{0}' => '{1}' along with pair '{2}', yielding result: {3}", leftVolume.MirrorRole, rightVolume.MirrorRole, endpointPair, result);
			
			return result;
		}
		
		// we need this to be thread-safe, since some runtimes lack thread-safe 'add' and 'remove' on the collection changed event (used by treeview.itemssource)
		internal void useUIThreadIfNeeded (MethodInvoker routine) {
			if (log.IsDebugEnabled)
				log.Debug ("Updating the object states in the dispatcher thread...");
			
			// don't hold the monitor while the UI is doing stuff
			Monitor.Exit (serviceCollectionMonitor);

			if (log.IsDebugEnabled)
				log.Debug ("unlocked the monitor");
			

			// Invoke is synchronous at Send priority, so the routine has finished on the UI thread
			// before the monitor is retaken and the caller continues; switching to BeginInvoke
			// would let later steps read collections the routine has not yet changed. The monitor
			// is retaken even when the routine throws, before the caller sees the exception.
			try {
				uiDispatcher.Invoke (DispatcherPriority.Send, routine);
			} finally {
				if (log.IsDebugEnabled)
					log.Debug ("relocking the monitor");
					
				Monitor.Enter (serviceCollectionMonitor);
				if (log.IsDebugEnabled)
					log.Debug ("relocked the monitor");
			}
		}
		
		internal bool IPAddressEquals (IPAddress ipaddr1, string ipaddr2) {
			// The string side is parsed first so equivalent spellings of the same address compare
			// equal; Parse throws on a malformed string, and a null first argument throws as well.
			return ipaddr1.ToString ().ToUpper () == IPAddress.Parse (ipaddr2).ToString().ToUpper();
		}
	}
}
