/*
 * Test implementation of SDRService that answers every query with fixed data given at construction
 * or held in fields, ignoring the server and volume arguments. Mirror, lock and create commands do
 * nothing and return 0. The only state that changes is the job list and the snapshot location.
 * Volume and job queries return the same shared objects on every call, so a change a caller makes
 * to a returned object is seen by later calls.
 */
using log4net;
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using System;
using System.Collections.Generic;
using System.Threading;


namespace DorneVik.DAO.Impl.DataReplication
{
    /** Note: This class is solely to be used for testing.
     **/
    public class MockSDRService : SDRService
    {
		private ServiceInfo serviceInfo;
        private VolumeInfo volumeInfo;
        private List<VolumeInfo> volumeList;
        private List<Job> jobs;
        private string volumeSignature = "sig";
        private string snapshotLocation = "";

        public MockSDRService(ServiceInfo serviceInfo, VolumeInfo volumeInfo)
		{
			this.serviceInfo = serviceInfo;
			this.volumeInfo = volumeInfo;
			// The list wraps the single VolumeInfo, so getVolumeList and getVolumeInfo hand out
			// the same object.
			volumeList = new List<VolumeInfo> { volumeInfo };

            // Starts with no jobs; addJob, removeJob and updateJob change this list.
            jobs = new List<Job>();
		}

		public ServiceInfo getServiceInfo(string serverName)
        {
            return serviceInfo;    
        }

        public VolumeInfo getVolumeInfo(string serverName, string path)
		{
			return volumeInfo;
		}

        public string getVolumeSignature(string serverName, string path)
        {
            return volumeSignature;
        }

		public List<VolumeInfo> getVolumeList(string serverName)
		{
			return  volumeList;
		}

        public uint pauseMirror(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public uint resumeMirror(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public uint breakMirror(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public uint resyncMirror(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public uint lockVolume(string serverName, string volume)
        {
            return 0;
        }

        public uint unlockVolume(string serverName, string volume)
        {
            return 0;
        }

        public uint createMirror(string serverName,string sourceServerName, string targetServerName, string sourceVolume, string targetVolume, 
            MirrorType mirrorType, MirrorCreateOptions createOptions)
        {
            return 0;
        }

        public uint deleteMirror(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public List<string> getAllIPNetworks(string serverName)
		{
			// The same networks are returned for every server. getAddressToServerMap filters them
			// through IPUtils before use.
			return new List<string> { "0.0.0.0/0.0.0.0", "192.168.1.1/255.255.255.0", "127.0.0.1/255.0.0.0" };
		}

        public List<string> getAllIPV6Networks(string serverName)
        {
            // Each IPv6 entry ends in "/ ", so splitting on '/' still leaves the address first.
            return new List<string> { "::1/ ", "2001:db8:110e:3300:f163:f6f6:ed7e:5c4c/ " };
        }

        public uint getCompressionRatio(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public void setCompressionRatio(string serverName, string volume, string targetSystem, uint ratio)
        {

        }

        public uint getBandwidthLimit(string serverName, string volume, string targetSystem)
        {
            return 0;
        }

        public void setBandwidthLimit(string serverName, string volume, string targetSystem, uint limit)
        {
            
        }

        public bool getDontFlushAsyncQueue(string serverName, string volume) {
            return true;
        }

        public void setDontFlushAsyncQueue(string serverName, string volume, bool enabled) {

        }

        public void switchoverVolume(string targetServerName, string volume, bool fastAndUnsafe)
        {
            // Blocks the calling thread for 10000 ms (10 s) before returning.
            Thread.Sleep(10000);
        }

        public void prepSrcForSwitchover(string sourceServerName, string volume)
        {
        }

        public List<Job> retrieveJobs(string serverName)
        {
            // Returns the internal list itself, so later addJob, removeJob or updateJob calls
            // change a list already handed out.
            return jobs;
        }

        public void addJob(string serverName, Job job)
        {
            jobs.Add(job);
        }

        public void removeJob(string serverName, Job job)
        {
            Job tempJob = null;

            // Matches by Id. If several jobs share it, only the last one found is removed.
            foreach (Job jobIter in jobs)
            {
                if (job.Id == jobIter.Id)
                {
                    tempJob = jobIter;
                }
            }

            if (tempJob != null)
            {
                jobs.Remove(tempJob);
            }
        }

        public Job retrieveJob(String serverName, String id)
        {
            Job tempJob = null;

            // Matches by JobId rather than Id, and returns the last match or null when there is
            // none.
            foreach (Job jobIter in jobs)
            {
                if (jobIter.JobId == id)
                    tempJob = jobIter;
            }

            return tempJob;
        }

        public void updateJob(String serverName, Job job)
        {
            Job tempJob = null;

            foreach (Job jobIter in jobs)
            {
                if (job.Id == jobIter.Id)
                {
                    tempJob = jobIter;
                }
            }

            // Replaces only when a job with the same Id exists. The new job goes to the end, so
            // list order changes, and a job with an unknown Id is not added.
            if (tempJob != null)
            {
                jobs.Remove(tempJob);
                jobs.Add(job);
            }
        }

        public void dumpInternalState()
        {
        }

        public void invalidate()
        {
        }

        public Boolean isServiceReachable(String serverName)
        {
            return true;
        }

        public Boolean autoRegisterClusterVolumeCheck(String sourceServerName, String targetServerName, String volumeRoot)
        {
            return false;
        }

        public Boolean autoRegisterClusterVolume(String sourceServerName, String targetServerName, String volumeRoot)
        {
            return false;
        }

        public string getSnapshotLocation(string serverName, string volume)
        {
            return snapshotLocation;
        }

        public void setSnapshotLocation(string serverName, string volume, string location)
        {
            // One location is shared by all servers and volumes, so getSnapshotLocation returns it
            // for every argument.
            snapshotLocation = location;
        }

        public void takeSnapshot(string serverName, List<string> volumes)
        {
        }

        public void dropSnapshot(string serverName, List<string> volumes)
        {
        }

        public List<string> getConfigurationErrors(string serverName)
        {
            // Returns null. JobExtractor.extractConfigErrors then throws inside its try when
            // calling Any, so this server gets no entry.
            return null;
        }
     }
}
