using System;
using System.Collections.Generic;
using DorneVik.Model.DataReplication;
using log4net;

using DorneVik.DAO.DataReplication;

namespace DorneVik.DAO.Impl.DataReplication
{
	/// <summary>
	/// SDRService 
	/// </summary>
	public class CachingSDRService : SDRService
	{
		private static readonly ILog log = LogManager.GetLogger(typeof(CachingSDRService));

		private SDRService wrappedService;

		private Cacher<Object> cacher;

        /// <summary>
		/// Create a CachingSDRService instance with the provided cacher policy object
		/// </summary>
		/// 
		/// <param name="wrappedService">The SDRService to wrap</param>
		/// <param name="cacher">Cacher  policy to use with this service instance</param>
		public CachingSDRService(SDRService wrappedService, Cacher<Object> cacher)
		{
			// Both arguments are checked before any field is used, so an instance never holds a
			// null service or cacher.
			if (wrappedService == null)
			{
				throw new NullReferenceException("wrappedService can't be null");
			}
			this.wrappedService = wrappedService;

			if (cacher == null)
			{
				throw new NullReferenceException("cacher can't be null");
			}
			this.cacher = cacher;
		}
			
		/// <summary>
		/// Get the SDR Service information of the indicated server
		/// </summary>
		/// 
		/// <param name="serverName">The name of the server on which the stat is requested</param>
		/// 
		/// <returns>The ServiceInfo object</returns>
		public ServiceInfo getServiceInfo(string serverName)
		{
			// Cacher has no locking of its own, so every cache access goes through this lock. The
			// fetch delegate runs while the lock is held, so a slow remote read makes the other
			// cached reads on this instance wait.
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (ServiceInfo) cacher.fetch("serviceinfo", serverName,
					delegate { return wrappedService.getServiceInfo(serverName); });
			}
		}


		/// <summary>
		/// The ".vol-" prefix keeps this key apart from getSnapshotLocation's ".volsnapshotloc-"
		/// key, which shares the "volumeinfo" type key.
		/// </summary>
		public VolumeInfo getVolumeInfo(string serverName, string path)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (VolumeInfo) cacher.fetch("volumeinfo", serverName + ".vol-" + path,
					delegate { return wrappedService.getVolumeInfo(serverName, path); });
			}
		}

		/// <summary>
		/// Get the status of a given server
		/// </summary>
		/// 
		/// <param name="serverName">The name of the server on which the stat is requested</param>
		/// 
		/// <returns>A List of VolumeInfo objects representing tthe volumes across this server</returns>
		public List<VolumeInfo> getVolumeList(string serverName)
		{
			// "volumelist" has no entry in NormalCacher or ForeverCacher, so its timeout is 0 and
			// any entry older than 0 ms is fetched again.
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (List<VolumeInfo>) cacher.fetch("volumelist", serverName,
					delegate { return wrappedService.getVolumeList(serverName); });
			}
		}

		public string getVolumeSignature(string serverName, string path) {
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (string) cacher.fetch("volumesignature", serverName + ".vol-" + path,
					delegate { wrappedService.getVolumeSignature(serverName, path); return wrappedService.getVolumeSignature(serverName, path); });
			}
		}

		public uint pauseMirror(string serverName, string volume, string targetSystem)
		{
			return wrappedService.pauseMirror(serverName, volume, targetSystem);
		}
		
		public uint resumeMirror(string serverName, string volume, string targetSystem)
		{
			return wrappedService.resumeMirror(serverName, volume, targetSystem);
		}

		public uint breakMirror(string serverName, string volume, string targetSystem)
		{
			return wrappedService.breakMirror(serverName, volume, targetSystem);
		}

		public uint resyncMirror(string serverName, string volume, string targetSystem)
		{
			return wrappedService.resyncMirror(serverName, volume, targetSystem);
		}

		public uint lockVolume(string serverName, string volume)
		{
			return wrappedService.lockVolume(serverName, volume);
		}

		public uint unlockVolume(string serverName, string volume)
		{
			return wrappedService.unlockVolume(serverName, volume);
		}

		public uint createMirror(
			string serverName,
			string sourceServerName,
			string targetServerName,
			string sourceVolume,
			string targetVolume,
			MirrorType mirrorType,
			MirrorCreateOptions createOptions)
		{
			return wrappedService.createMirror(serverName, sourceServerName, targetServerName, sourceVolume, targetVolume, mirrorType, createOptions);
		}

		public uint deleteMirror(string serverName, string volume, string targetSystem)
		{
			return wrappedService.deleteMirror(serverName, volume, targetSystem);
		}
		
		/// <summary>
		/// The uint is boxed to fit Cacher&lt;Object&gt; and unboxed by the cast. The
		/// ".compression" and ".bwlimit" suffixes keep the two values under "mirrorconfiguration"
		/// from sharing a key.
		/// </summary>
		public uint getCompressionRatio(string serverName, string volume, string targetSystem)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (uint) cacher.fetch("mirrorconfiguration", serverName + ".vol-" + volume + ".target-" + targetSystem + ".compression",
					delegate { return wrappedService.getCompressionRatio(serverName, volume, targetSystem); });
			}
		}
		
		public void setCompressionRatio(string serverName, string volume, string targetSystem, uint ratio)
		{
			wrappedService.setCompressionRatio(serverName, volume, targetSystem, ratio);
			// This clears every cached entry for every server, not only this mirror's settings.
			invalidate();
		}

		public uint getBandwidthLimit(string serverName, string volume, string targetSystem)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (uint) cacher.fetch("mirrorconfiguration", serverName + ".vol-" + volume + ".target-" + targetSystem + ".bwlimit",
					delegate { return wrappedService.getBandwidthLimit(serverName, volume, targetSystem); });
			}
		}
		
		public void setBandwidthLimit(string serverName, string volume, string targetSystem, uint limit)
		{
			wrappedService.setBandwidthLimit(serverName, volume, targetSystem, limit);
			invalidate();
		}
		
		/// <summary>
		/// This key has no ".target-" part, so it cannot match the compression or bandwidth keys
		/// for the same volume.
		/// </summary>
		public bool getDontFlushAsyncQueue(string serverName, string volume)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (bool) cacher.fetch("mirrorconfiguration", serverName + ".vol-" + volume,
					delegate { return wrappedService.getDontFlushAsyncQueue(serverName, volume); });
			}
		}
		
		public void setDontFlushAsyncQueue(string serverName, string volume, bool enabled)
		{
			wrappedService.setDontFlushAsyncQueue(serverName, volume, enabled);
			invalidate();
		}
		
		public List<string> getAllIPNetworks(string serverName)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (List<string>) cacher.fetch("networkinfo", serverName,
					delegate { return wrappedService.getAllIPNetworks(serverName); });
			}
		}

		public List<string> getAllIPV6Networks(string serverName)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (List<string>) cacher.fetch("networkinfov6", serverName,
				    delegate { return wrappedService.getAllIPV6Networks(serverName); });
			}
		}
		
		public void switchoverVolume(string targetServerName, string volume, bool fastAndUnsafe)
		{
			wrappedService.switchoverVolume(targetServerName, volume, fastAndUnsafe);
			// Should not need to invalidate, because the source server is down
		}
		
		public List<Job> retrieveJobs(string serverName)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (List<Job>) cacher.fetch("jobinfo", serverName,
					delegate { return wrappedService.retrieveJobs(serverName); });
			}
		}
			
		public void addJob(string serverName, Job job)
		{
			wrappedService.addJob(serverName, job);
		}

		public void removeJob(string serverName, Job job)
		{
			wrappedService.removeJob(serverName, job);
		}

		/// <summary>
		/// The ".id-" suffix keeps a single job apart from the job list that retrieveJobs stores
		/// under "jobinfo." plus the server name.
		/// </summary>
		public Job retrieveJob(string serverName, string id)
		{
			lock (cacher)
			{
				// perturb the cache timeout to avoid synchrocity (and non-smoothness)
				return (Job) cacher.fetch("jobinfo", serverName + ".id-" + id,
					delegate { return wrappedService.retrieveJob(serverName, id); });
			}
		}

		public void updateJob(string serverName, Job job)
		{
			wrappedService.updateJob(serverName, job);
			// A job read back from the cache after this would undo the update when written again.
			invalidate();
		}

		public void prepSrcForSwitchover(string srcServerName, string volume)
		{
			wrappedService.prepSrcForSwitchover(srcServerName, volume);
        }

		/// <summary>
		/// This clears the whole cache under the same lock the reads use, so a clear never runs in
		/// the middle of a fetch.
		/// </summary>
		public void invalidate()
		{
			lock (cacher)
			{
				cacher.invalidate();
			}
		}
		
		public bool isServiceReachable(string serverName)
		{
			return wrappedService.isServiceReachable(serverName);
		}

		/// <summary>
		/// The lock is taken only when debug logging is on, so with debug off this method never
		/// waits on cache readers.
		/// </summary>
		public void dumpInternalState()
		{
			// be polite and don't even run the fairly expensiv eoperation unless we can log

			if (log.IsDebugEnabled)
			{
				log.Debug("my wrapped service instance: " + wrappedService);

				lock (cacher)
				{
					log.Debug("my cache contents: " + cacher.stringOfInternalState());
				}
			}
		}

		/// <summary>
		/// The policy is empty, so every type key gets timeout 0. A first result is still stored,
		/// but any later call refetches unless the entry is 0 ms old.
		/// </summary>
		public static Cacher<Object> NeverCacher
		{
			get { return new Cacher<Object> (new Dictionary<string,long> { }); }
		}
			
		/// <summary>
		/// Each getter returns a new Cacher, so service instances never share cache contents.
		/// </summary>
		public static Cacher<Object> ForeverCacher
		{
			get
			{ 
				// long.MaxValue is clamped in fetch to int.MaxValue / 2 = 1073741823 ms. After
				// perturbation the timeout falls in [805306368, 1342177278) ms, about 9 to 15.5
				// days.
				return new Cacher<Object> (new Dictionary<string,long> { 
						{"serviceinfo", long.MaxValue},
						{"volumeinfo", long.MaxValue},
						{"volumesignature", long.MaxValue},
						{"mirrorconfiguration", long.MaxValue},
						{"networkinfo", long.MaxValue},
						{"networkinfov6", long.MaxValue},
						{"jobinfo", long.MaxValue}
					});
			}
		}

		public static Cacher<Object> NormalCacher
		{
			get
			{
				// Example: "volumeinfo" 6000 gets an offset of 1500, so its timeout falls in
				// [4500, 7500) ms.
				return new Cacher<Object> (new Dictionary<string,long> { 
						// max age in milliseconds before a refetch is triggered
						{"serviceinfo", 120000},
						{"volumeinfo", 6000},
						{"volumesignature", 240000},
						{"mirrorconfiguration", 60000},
						{"networkinfo", 600000},
						{"networkinfov6", 600000},
						{"jobinfo", 6000}
					});
			}
		}

        /// <summary>
        /// check wheter auto register cluster volume is available or not
        /// </summary>
		public bool autoRegisterClusterVolumeCheck(string sourceServerName, string targetServerName, string volumeRoot)
		{
            return wrappedService.autoRegisterClusterVolumeCheck(sourceServerName, targetServerName, volumeRoot);
		}

		public bool autoRegisterClusterVolume(string sourceServerName, string targetServerName, string volumeRoot)
		{
			return wrappedService.autoRegisterClusterVolume(sourceServerName, targetServerName, volumeRoot);
		}

		public string getSnapshotLocation(string serverName, string path)
		{
			lock (cacher)
			{
				// This reuses the "volumeinfo" timeout. The ".volsnapshotloc-" prefix keeps it
				// from colliding with getVolumeInfo's ".vol-" keys.
				return (string) cacher.fetch("volumeinfo", serverName + ".volsnapshotloc-" + path,
				    delegate { return wrappedService.getSnapshotLocation(serverName, path); });
			}
		}

		public void setSnapshotLocation(string serverName, string path, string location)
		{
			wrappedService.setSnapshotLocation(serverName, path, location);
			// This clears the whole cache so the next getSnapshotLocation refetches instead of
			// returning the previous location.
			invalidate();
		}

		public void takeSnapshot(string serverName, List<String> volumes)
		{
			wrappedService.takeSnapshot(serverName, volumes);
		}

		public void dropSnapshot(string serverName, List<String> volumes)
		{
			wrappedService.dropSnapshot(serverName, volumes);
		}

		public List<string> getConfigurationErrors(string serverName)
		{
			return wrappedService.getConfigurationErrors(serverName);
		}
		
	}
}
