/*
 * Builds a picture of replication across a set of servers by querying an SDRService: the jobs and
 * their endpoint pairs enriched with each side's volume and mirror details, plus volumes that
 * belong to no job. The public methods chain by type: extractEndpointInformation feeds
 * combineAllEndpoints, whose pairs feed extractUnJobbedVolumes, whose per-server map feeds
 * combineUnJobbedVolumes, which pairs sources with targets through getAddressToServerMap. Failures
 * from the service are logged and skipped rather than thrown. extractUniqueJobs and
 * extractUnJobbedVolumes remove servers that fail from the list the caller passed in, so later
 * steps that reuse that list skip those servers.
 */
using log4net;
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using DorneVik.Util;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace DorneVik.DAO.Impl.DataReplication
{
    /// <summary>
    /// Keeps no per-call state; every result is rebuilt from the injected service on each call.
    /// </summary>
    public class JobExtractor
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(JobExtractor));

        /// <summary>
        /// Sync-type codes an endpoint pair must carry to be kept by extractEndpointInformation.
        /// The match is exact and case-sensitive, so a null or any other code is skipped.
        /// extractUnJobbedVolumes only ever assigns "A" or "S" itself.
        /// </summary>
        private static readonly List<string> acceptableMirrorSyncTypes = new List<string>(new string[] { "A", "S", "D" });

        private DorneVik.DAO.DataReplication.SDRService service;

        /// <summary>
        /// Rejects a null service at construction with NullReferenceException, so no later method
        /// meets a null field.
        /// </summary>
        public JobExtractor(DorneVik.DAO.DataReplication.SDRService service)
        {
            if (service == null)
            {
                throw new NullReferenceException("The service impl must not be null");
            }
            this.service = service;
        }

        /// <summary>
        /// This method extracts information about endpoint pairs belonging to jobs from all the bootstrap servers specified by serverNames
        /// </summary>
        /// <param name="serverNames"></param>
        /// <returns></returns>
        public Dictionary<Job, IEnumerable<EndpointPair>> extractEndpointInformation(List<string> serverNames)
        {
            Dictionary<Job, IEnumerable<EndpointPair>> jobEndpointsMap = new Dictionary<Job, IEnumerable<EndpointPair>>();
            // extractUniqueJobs removes servers whose job listing threw from serverNames, so the
            // Contains checks below only fetch details from servers that answered.
            IEnumerable<Job> uniqueJobs = this.extractUniqueJobs(serverNames);
            foreach (Job job in uniqueJobs)
            {
                if (log.IsDebugEnabled) log.Debug("Extracting endpoint information from job: " + job);
                // Each job gets its own list. A job whose pairs are all of an unacceptable type
                // still gets an entry, holding an empty list.
                IList<EndpointPair> endpointInfoList = new List<EndpointPair>();

                foreach (JobVolume volume in job.Volumes)
                {
                    foreach (EndpointPair endpointPair in volume.Endpoints)
                    {
                        if (isEndpointPairOfAcceptableType(endpointPair))
                        {
                            // Start with cleared mirror roles and states; they are filled in below
                            // from the servers that hold the left and right volumes.
                            EndpointPair augmentedPair = new EndpointPair(endpointPair);
                            augmentedPair.LeftMirrorRole = MirrorRole.None; augmentedPair.RightMirrorRole = MirrorRole.None;
                            augmentedPair.LeftMirrorState = MirrorState.None; augmentedPair.RightMirrorState = MirrorState.None;

                            /* 
                             * Populate the mirror state for the right/left hostname as they are defined,
                             * each from its own server.  The "remote" endpoint's state is irrelevant.
                             */
                             
                            if (serverNames.Contains(endpointPair.LeftServerName))
                            {
                                // Each side is filled only from its own server. A side whose
                                // server is not in serverNames keeps the None role and state and
                                // its copied fields. For example, left on S1 (listed) and right on
                                // S9 (not listed) refreshes only the Left fields.
                                fetchLeftVolumeAndTargetInfo(endpointPair, ref augmentedPair);
                            }

                            if (serverNames.Contains(endpointPair.RightServerName))
                            {
                                fetchRightVolumeAndTargetInfo(endpointPair, ref augmentedPair);
                            }
                           
                            endpointInfoList.Add(augmentedPair);
                            log.InfoFormat("Fetch info and created augmented endpoint pair: {0}", augmentedPair);
                        }
                        else
                        {
                            log.InfoFormat("Ignoring endpoint of unknown/unacceptable sync type: {0}", endpointPair);
                        }
                    }
                }

                // Keys are the Job objects returned by extractUniqueJobs, which holds one per
                // JobId.
                jobEndpointsMap[job] = endpointInfoList;
            }
            return jobEndpointsMap;
        }

        /// <summary>
        /// This method extracts configuration errors from all the bootstrap servers specified by serverNames
        /// </summary>
        /// <param name="serverNames"></param>
        /// <returns></returns>
        public Dictionary<string, List<string>> extractConfigErrors(List<string> serverNames)
        {
            Dictionary<string, List<string>> configErrors = new Dictionary<string, List<string>>();

            foreach (string server in serverNames)
            {
                try
                {
                    List<string> errors = service.getConfigurationErrors(server);
                    // Only servers that report at least one error get an entry. A server whose
                    // call throws, or returns null (Any then throws), is logged at debug level and
                    // left out.
                    if (errors.Any()) configErrors.Add(server, errors);
                }
                catch (System.Exception e)
                {
                    log.Debug("Failed to get config errors from server '" + server + "': " + e, e);
                }
            }
            return configErrors;
        }

        /// <summary>
        /// This method combines the endpoint pairs of all jobs into a single list.
        /// </summary>
        /// <param name="jobEndpointsMap"></param>
        /// <returns></returns>
        public IEnumerable<EndpointPair> combineAllEndpoints(Dictionary<Job, IEnumerable<EndpointPair>> jobEndpointsMap)
        {
            List<EndpointPair> fixedJobEndpointInfo = new List<EndpointPair>();

            // Flattens in dictionary enumeration order with no deduplication, so a pair listed
            // under two jobs appears twice.
            foreach (IEnumerable<EndpointPair> collection in jobEndpointsMap.Values)
            {
                fixedJobEndpointInfo.AddRange(collection);
            }

            return fixedJobEndpointInfo;
        }

        /// <summary>
        /// Useful for decoupling job selection from volume selection.
        /// 
        /// This method specifically iterates across all existing endpoint pairs known to Data Replication serviceTags
        /// legacy metabase code and looks for ones that it hasn't created corresponding volume meta
        /// for so it can later populate volume meta for the ones it hasn't seen yet.
        /// </summary>
        /// <param name="existingPairs"></param>
        /// <returns></returns>
        public Dictionary<string, List<EndpointPair>> extractUnJobbedVolumes(IEnumerable<EndpointPair> existingPairs, List<string> knownAliveServers)
        {
            // endpointsFromServerMap is a dictionary that maps a server name to a list of endpoint information.
            Dictionary<string, List<EndpointPair>> endpointsFromServerMap = new Dictionary<string, List<EndpointPair>>();
            // Scratch variable, used both for debug logging and for building new pairs in the
            // second pass.
            EndpointPair pair;

            // This takes care of unique-ness for server name, volume name KVPs.
            Dictionary<string, Dictionary<string, string>> alreadyKnownVolumeInfo = new Dictionary<string, Dictionary<string, string>>();

            // First pass: for each server name, record every volume path already seen on either
            // side of an existing pair. The inner dictionary serves as a set, with key and value
            // both the path. Example: pairs (S1,/v1)->(S2,/v2) and (S1,/v3) with no right server
            // give S1:{/v1,/v3} and S2:{/v2}.
            foreach (EndpointPair endpointPair in existingPairs)
            {
                if (log.IsDebugEnabled)
                {
                    pair = endpointPair;
                    log.Debug("Checking for existing volumes (ones we don't need to fetch) in endpoint pair: " + pair);
                }

                Dictionary<string, string> volumeInfo = null;

                // A side with a null server name is skipped. A null path still registers its
                // server, so that server is queried in the second pass.
                if (endpointPair.LeftServerName != null)
                {
                    if (alreadyKnownVolumeInfo.ContainsKey(endpointPair.LeftServerName))
                    {
                        volumeInfo = alreadyKnownVolumeInfo[endpointPair.LeftServerName];
                    }
                    else
                    {
                        volumeInfo = new Dictionary<string, string>();
                        alreadyKnownVolumeInfo[endpointPair.LeftServerName] = volumeInfo;
                    }

                    if (endpointPair.LeftVolumePath != null)
                    {
                        volumeInfo[endpointPair.LeftVolumePath] = endpointPair.LeftVolumePath;
                    }
                }
                else
                {
                    log.Warn("Uhm.  I've got a pair.LeftServerName that is null and that's soooooo not allowed.");
                }

                if (endpointPair.RightServerName != null)
                {
                    volumeInfo = null;
                    if (alreadyKnownVolumeInfo.ContainsKey(endpointPair.RightServerName))
                    {
                        volumeInfo = alreadyKnownVolumeInfo[endpointPair.RightServerName];
                    }
                    else
                    {
                        volumeInfo = new Dictionary<string, string>();
                        alreadyKnownVolumeInfo[endpointPair.RightServerName] = volumeInfo;
                    }

                    if (endpointPair.RightVolumePath != null)
                    {
                        volumeInfo[endpointPair.RightVolumePath] = endpointPair.RightVolumePath;
                    }
                }
                else
                {
                    log.Debug("I've got a null pair.RightServerName (must be poking around servers/volumes with no jobs info at all or something).");
                }
            }

           // Second pass: only servers named in existing pairs are visited. Each gets an entry in
           // the result, and a server not in knownAliveServers keeps an empty list.
           foreach (string serverName in alreadyKnownVolumeInfo.Keys)
            {
                if (log.IsDebugEnabled) log.Debug("Fetching unjobbed volume info from server: " + serverName);
                List<EndpointPair> unjobbedEndpointsList = null;
                if (endpointsFromServerMap.ContainsKey(serverName))
                {
                    unjobbedEndpointsList = endpointsFromServerMap[serverName];
                }
                else
                {
                    unjobbedEndpointsList = new List<EndpointPair>();
                    endpointsFromServerMap[serverName] = unjobbedEndpointsList;
                }

                if (knownAliveServers.Contains(serverName))
                {
                    try
                    {
                        // Any failure from this server's calls, even partway through its volumes,
                        // goes to the catch. Pairs already added for the server remain in its
                        // list.
                        ServiceInfo serviceInfo = service.getServiceInfo(serverName);
                        List<String> qualifyingVolumesList = serviceInfo.QualifyingVolumes;

                        if (log.IsDebugEnabled) log.Debug("I'm qualifying volumes from from server: " + String.Join(",", qualifyingVolumesList.ToArray()));
                        foreach (string volumeName in qualifyingVolumesList)
                        {
                            // Only qualifying volumes not yet seen in any pair for this server are
                            // loaded. Each one costs three service calls.
                            if (!alreadyKnownVolumeInfo[serverName].ContainsKey(volumeName))
                            {
                                if (log.IsDebugEnabled) log.Debug("We've never seen this qualifying volume before in any endpoints so we'll load and populate it: " + volumeName);
                                VolumeInfo volumeInfo = service.getVolumeInfo(serverName, volumeName);
                                String volumeSignature = service.getVolumeSignature(serverName, volumeName);
                                String snapshotLocation = service.getSnapshotLocation(serverName, volumeName);

                                // A volume with no targets becomes one left-only pair. A volume
                                // with N targets becomes N pairs, one per target, sharing the same
                                // left-side fields.
                                if (volumeInfo.TargetList.Count < 1)
                                {
                                // This is one of those cases in which there's an "unjobbed" volume.  We need its meta too.
                                    pair = new EndpointPair();
                                    pair.LeftServerName = serverName;
                                    pair.LeftVolumePath = volumeName;
                                    pair.LeftVolumeSize = volumeInfo.Size;
                                    pair.LeftVolumeLabel = volumeInfo.Label;
                                    pair.LeftVolumeFilesystem = volumeInfo.Filesystem;
                                    pair.LeftMirrorRole = volumeInfo.MirrorRole;
                                    pair.LeftVolumeLastModified = volumeInfo.LastModified;
                                    pair.LeftVolumeAttributes = volumeInfo.Attributes;
                                    pair.LeftVolumeSignature = volumeSignature;
                                    pair.LeftSnapshotLocation = snapshotLocation;

                                    unjobbedEndpointsList.Add(pair);
                                    if (log.IsDebugEnabled) log.Debug("No targets so we've got an endpoint pair like: " + pair);
                                }
                                else
                                {
                                    foreach (TargetInfo targetInfo in volumeInfo.TargetList)
                                    {
                                        pair = new EndpointPair();
                                        pair.LeftServerName = serverName;
                                        pair.LeftVolumePath = volumeName;
                                        pair.LeftVolumeSize = volumeInfo.Size;
                                        pair.LeftVolumeLabel = volumeInfo.Label;
                                        pair.LeftVolumeFilesystem = volumeInfo.Filesystem;
                                        pair.LeftMirrorRole = volumeInfo.MirrorRole;
                                        pair.LeftVolumeLastModified = volumeInfo.LastModified;
                                        pair.LeftVolumeAttributes = volumeInfo.Attributes;
                                        pair.LeftVolumeSignature = volumeSignature;
                                        pair.LeftSnapshotLocation = snapshotLocation;

                                        pair.LeftMirrorState = targetInfo.MirrorState;
                                        // The target's system and volume are written both as the
                                        // right endpoint and as the right remote fields.
                                        pair.RightVolumePath = targetInfo.TargetVolume;
                                        pair.RightAddress = targetInfo.TargetSystem;

                                        pair.RightRemoteAddress = targetInfo.TargetSystem;
                                        pair.RightRemoteVolume = targetInfo.TargetVolume;

                                        // A MirrorType other than Async or Sync leaves SyncType
                                        // unset on the new pair.
                                        if (MirrorType.Async == targetInfo.MirrorType)
                                        {
                                            pair.SyncType = "A";
                                        }
                                        else if (MirrorType.Sync == targetInfo.MirrorType)
                                        {
                                            pair.SyncType = "S";
                                        }

                                        unjobbedEndpointsList.Add(pair);
                                        if (log.IsDebugEnabled) log.Debug("With target info we've got an endpoint pair like: " + pair); 
                                    }
                                }
                            }
                        }
                    }
                    catch (System.Exception e)
                    {
                        log.Error("Failed to get server info from server '" + serverName + "': " + e, e);
                        // Removes the server from the caller's list, so steps that later intersect
                        // with it, such as the address map in combineUnJobbedVolumes, skip this
                        // server.
                        knownAliveServers.Remove(serverName);
                    }
                }
            }
            return endpointsFromServerMap;
        }

        /// <summary>
        /// This method combines all the "unjobbed" endpoints and returns a IEnumerable<EndpointPair>.
        /// </summary> 
        /// <param name="unJobbedEndpoints"></param>
        /// <param name="knownAliveServers"></param>
        /// <returns></returns>
        public IEnumerable<EndpointPair> combineUnJobbedVolumes(Dictionary<string, List<EndpointPair>> unJobbedEndpoints, IEnumerable<string> knownAliveServers)
        {
            // The result collects three groups per server in a fixed order: pairs with no mirror
            // role, source pairs merged with their target's data, then target pairs not already
            // covered by a merge. Pairs with any other role are dropped, and so are source or
            // target pairs whose RightAddress maps to no alive server.
            List<EndpointPair> fixedUnJobbedEndpointInfo = new List<EndpointPair>();

            Dictionary<string, List<EndpointPair>> unJobbedEndpointsCopy = new Dictionary<string, List<EndpointPair>>();

            // Addresses are resolved only for servers that are both keys of the input and in
            // knownAliveServers, so a peer on a dropped server is never matched.
            Dictionary<string, string> addressToServerMap = this.getAddressToServerMap(unJobbedEndpoints.Keys.Intersect(knownAliveServers));

            log.Debug("Combining all unjobbed volume information from endpoints");

            // Pre-create a list for every server so the Add calls below never miss a key. The third
            // pass also reads the list of the server that a target's address maps to.
            foreach (string serverName in unJobbedEndpoints.Keys)
            {
                unJobbedEndpointsCopy[serverName] = new List<EndpointPair>();
            }

            // First add the pairs whose left mirror role is zero.
            foreach (string serverName in unJobbedEndpoints.Keys)
            {
                foreach (EndpointPair pair in unJobbedEndpoints[serverName])
                {
                    // None is the zero role. These pairs are added before any combined or
                    // target pairs.
                    if (pair.LeftMirrorRole == MirrorRole.None)
                    {
                        unJobbedEndpointsCopy[serverName].Add(pair);
                    }
                }
            }

            // Now try to stitch in any primaries that were in the metabase on the secondary
            foreach (string serverName in unJobbedEndpoints.Keys)
            {
                foreach (EndpointPair pair in unJobbedEndpoints[serverName])
                {
                    if (pair.LeftMirrorRole == MirrorRole.Source && addressToServerMap.ContainsKey(pair.RightAddress))
                    {
                        // So at this point we know what the server is for the target address.
                        // Now correlate the left volume path of the source with the left volume path on the target server
                        // and combine both into one endpoint pair.

                        String targetServerName = addressToServerMap[pair.RightAddress];
                        if (unJobbedEndpoints.ContainsKey(targetServerName))
                        {
                            foreach (EndpointPair tmpPair in unJobbedEndpoints[targetServerName])
                            {
                                // The match is by identical LeftVolumePath on both servers, and
                                // every matching pair on the target server yields its own merged
                                // pair. Example: a source pair on S1 for /v1 whose RightAddress
                                // maps to S2, where S2 has a pair with LeftVolumePath /v1, gives
                                // one pair whose Right fields come from S2's left side.
                                if (tmpPair.LeftVolumePath == pair.LeftVolumePath)
                                {
                                    EndpointPair right = new EndpointPair(pair);
                                    // The merged LeftAddress is taken from the target pair's own
                                    // RightAddress, which is the address the target side records
                                    // for its peer.
                                    right.LeftAddress = tmpPair.RightAddress;
                                    right.RightMirrorRole = tmpPair.LeftMirrorRole;
                                    right.RightMirrorState = tmpPair.LeftMirrorState;
                                    right.RightServerName = tmpPair.LeftServerName;
                                    right.RightVolumeFilesystem = tmpPair.LeftVolumeFilesystem;
                                    right.RightVolumeLabel = tmpPair.LeftVolumeLabel;
                                    right.RightVolumeSize = tmpPair.LeftVolumeSize;

                                    // The merged pair is filed under the source server.
                                    unJobbedEndpointsCopy[serverName].Add(right);

                                    if (log.IsDebugEnabled)
                                    {
                                        log.Debug("Saving one combined endpoint pair (since the source and target endpoint IPs match): " + right);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Now add any remaining "Target" (not source) volume info whose target server is not already known.
            foreach (string serverName in unJobbedEndpoints.Keys)
            {
                foreach (EndpointPair pair in unJobbedEndpoints[serverName])
                {
                    if (pair.LeftMirrorRole == MirrorRole.Target && addressToServerMap.ContainsKey(pair.RightAddress))
                    {
                        String sourceServerName = addressToServerMap[pair.RightAddress];
                        // A target pair is added unless the source pass above already combined
                        // it into a pair of the mapped server.
                        if (!unJobbedEndpointsCopy[sourceServerName].Any(p => p.RightServerName == serverName && p.LeftVolumePath == pair.LeftVolumePath))
                        {
                            // An unmatched target pair is filed under its own server. The check
                            // above reads the mapped server's list, which exists because the
                            // address map only names servers that are keys of the input.
                            unJobbedEndpointsCopy[serverName].Add(pair);

                            if (log.IsDebugEnabled)
                            {
                                log.Debug("Saving one target/unmatched endpoint pair: " + pair);
                            }
                        }
                    }
                }
            }

            // Flattens in dictionary enumeration order, keeping the three groups in order within
            // each server.
            foreach (KeyValuePair<string, List<EndpointPair>> kvp in unJobbedEndpointsCopy)
            {
                fixedUnJobbedEndpointInfo.AddRange(kvp.Value);
            }

            return fixedUnJobbedEndpointInfo;
        }

        /// <summary>
        /// This method gets all IP networks from the bootstrap servers specified by serverNames and returns a dictionary of IP addresses to Hostnames
        /// </summary>
        /// <param name="serverNames"></param>
        /// <returns></returns>
        public Dictionary<string, string> getAddressToServerMap(IEnumerable<string> serverNames)
        {
            // Maps each usable address to the server that reports it. If two servers report the
            // same address, the server processed later wins.
            Dictionary<string, String> addressToServerDiscovery = new Dictionary<string, String>();
            foreach (string serverName in serverNames)
            {
                try
                {
                    // The IPv4 and IPv6 lists are merged, with exact-string deduplication, before
                    // parsing.
                    List<string> serverNetworks = service.getAllIPNetworks(serverName);

                    foreach (String networkV6 in service.getAllIPV6Networks(serverName))
                    {
                        if (!serverNetworks.Contains(networkV6)) serverNetworks.Add(networkV6);
                    }

                    foreach (string net in serverNetworks)
                    {
                        // A malformed entry skips only itself. A failure fetching a server's lists
                        // (outer catch) skips that whole server.
                        try
                        {
                            String locallyRoutedNet = IPUtils.launderAddress(net);
                            log.Debug("Network to parse is: " + net + ", cleaned up it is: " + locallyRoutedNet);

                            if (IPUtils.IsAddressValidForReplication(locallyRoutedNet))
                            {
                                // The key is the part before the first '/', normalized by
                                // IPAddress.ToString, so an address/mask value yields just the
                                // address. Lookups by RightAddress elsewhere only hit when that
                                // string is in the same form.
                                IPAddress ip = IPAddress.Parse(locallyRoutedNet.Split('/')[0]);
                                addressToServerDiscovery[ip.ToString()] = serverName;
                            }
                            else
                            {
                                log.Debug("Skipped network: " + locallyRoutedNet);
                            }
                        }
                        catch (System.Exception e)
                        {
                            log.Error("Bad IP address from server '" + serverName + "', net = " + net + ": " + e, e);
                            continue;
                        }
                    }
                }
                catch (System.Exception e)
                {
                    log.Error("Failed to get all IP networks from server '" + serverName + "': " + e, e);
                }
            }
            return addressToServerDiscovery;
        }

        /// <summary>
        /// Fills the Left fields of augmentedPair from the left server's data for the left volume.
        /// A null VolumeInfo leaves everything untouched. An exception is logged, and any fields
        /// set before it stay set.
        /// </summary>
        public void fetchLeftVolumeAndTargetInfo(EndpointPair pair, ref EndpointPair augmentedPair)
        {
            try
            {
                VolumeInfo volumeInfo = service.getVolumeInfo(pair.LeftServerName, pair.LeftVolumePath);

                if (volumeInfo != null)
                {
                    augmentedPair.LeftVolumeLabel = volumeInfo.Label;
                    augmentedPair.LeftVolumeSize = volumeInfo.Size;
                    augmentedPair.LeftVolumeFilesystem = volumeInfo.Filesystem;
                    augmentedPair.LeftMirrorRole = volumeInfo.MirrorRole;
                    augmentedPair.LeftVolumeLastModified = volumeInfo.LastModified;
                    augmentedPair.LeftVolumeAttributes = volumeInfo.Attributes;

                    foreach (TargetInfo targetInfo in volumeInfo.TargetList)
                    {
                        // Only a target whose system and volume match the pair's right address and
                        // path supplies LeftMirrorState and the right remote fields. If several
                        // match, the last wins. If none match, these fields keep the values the
                        // caller set.
                        if (pair.RightAddress == targetInfo.TargetSystem && pair.RightVolumePath == targetInfo.TargetVolume)
                        {
                            augmentedPair.LeftMirrorState = targetInfo.MirrorState;
                            augmentedPair.RightRemoteAddress = targetInfo.TargetSystem;
                            augmentedPair.RightRemoteVolume = targetInfo.TargetVolume;
                        }
                    }
                    // Signature and snapshot location are fetched only once a non-null VolumeInfo
                    // is known, each with its own service call.
                    augmentedPair.LeftVolumeSignature = service.getVolumeSignature(pair.LeftServerName, pair.LeftVolumePath);
                    augmentedPair.LeftSnapshotLocation = service.getSnapshotLocation(pair.LeftServerName, pair.LeftVolumePath);
                }
            }
            catch (System.Exception e)
            {
                log.Error("Failed to get left volume or target info for server '" + pair.LeftServerName + "' and volume path '" + pair.LeftVolumePath + "': " + e, e);
            }
        }

        /// <summary>
        /// Fills the Right fields the same way from the right server. Targets are matched against
        /// the pair's left address and path, and the match supplies RightMirrorState and the left
        /// remote fields.
        /// </summary>
        public void fetchRightVolumeAndTargetInfo(EndpointPair pair, ref EndpointPair augmentedPair)
        {
            try
            {
                VolumeInfo volumeInfo = service.getVolumeInfo(pair.RightServerName, pair.RightVolumePath);

                if (volumeInfo != null)
                {
                    augmentedPair.RightVolumeLabel = volumeInfo.Label;
                    augmentedPair.RightVolumeSize = volumeInfo.Size;
                    augmentedPair.RightVolumeFilesystem = volumeInfo.Filesystem;
                    augmentedPair.RightMirrorRole = volumeInfo.MirrorRole;
                    augmentedPair.RightVolumeLastModified = volumeInfo.LastModified;
                    augmentedPair.RightVolumeAttributes = volumeInfo.Attributes;

                    foreach (TargetInfo targetInfo in volumeInfo.TargetList)
                    {
                        if (pair.LeftAddress == targetInfo.TargetSystem && pair.LeftVolumePath == targetInfo.TargetVolume)
                        {
                            augmentedPair.RightMirrorState = targetInfo.MirrorState;
                            augmentedPair.LeftRemoteAddress = targetInfo.TargetSystem;
                            augmentedPair.LeftRemoteVolume = targetInfo.TargetVolume;
                        }
                    }
                    augmentedPair.RightVolumeSignature = service.getVolumeSignature(pair.RightServerName, pair.RightVolumePath);
                    augmentedPair.RightSnapshotLocation = service.getSnapshotLocation(pair.RightServerName, pair.RightVolumePath);
                }
            }
            catch (System.Exception e)
            {
                log.Error("Failed to get right volume or target info for server '" + pair.RightServerName + "' and volume path '" + pair.RightVolumePath + "': " + e, e);
            }
        }

        /// <summary>
        /// This method extracts the unique jobs from the list of all bootstrap servers, minus the servers that are unreachable (from serverNames)
        /// </summary>
        /// <param name="serverNames"></param>
        /// <returns></returns>
        public IEnumerable<Job> extractUniqueJobs(List<string> serverNames)
        {
            List<Job> uniqueJobs = new List<Job>();
            Dictionary<string, Job> jobMap = new Dictionary<string, Job>();
            List<string> deadServers = new List<string>();

            //loop across the server list and add jobs to a map - avoiding duplication along the way
            foreach (string server in serverNames)
            {
                try
                {
                    // Jobs are deduplicated by JobId. When several servers report the same id, the
                    // object from the server that comes last in the list is kept.
                    foreach (Job job in service.retrieveJobs(server))
                    {
                        jobMap[job.JobId] = job;
                    }
                }
                catch (System.Exception e)
                {
                    log.Error("Failed to get jobs from server '" + server + "': " + e, e);
                    deadServers.Add(server);
                }
            }

            // Changes the caller's list: servers whose retrieveJobs threw are removed, and
            // extractEndpointInformation relies on this to skip them.
            serverNames.RemoveAll(s => deadServers.Contains(s));

            // go back across the map and insert into the list
            foreach (Job job in jobMap.Values)
            {
                uniqueJobs.Add(job);
            }

            return uniqueJobs;
        }

        private bool isEndpointPairOfAcceptableType(EndpointPair pair)
        {
            // List.Contains uses string equality, so a null SyncType is simply not found and the
            // pair is rejected.
            return acceptableMirrorSyncTypes.Contains(pair.SyncType);
        }
    }
}
