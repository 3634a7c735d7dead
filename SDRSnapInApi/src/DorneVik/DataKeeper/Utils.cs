using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Management;
using System.Net.Http;
using System.ServiceProcess;
using System.Security.Principal;
using Microsoft.Scripting;
using log4net;

namespace DorneVik.DataKeeper
{
    /// <summary>
    /// Various Utilities related to relationships
    /// </summary>
    public class RelationshipUtils
    {
        /// <summary>
        /// Perform logic for adding a single or shared server to a mirror, and return the relationships needed for the 
        /// mirror to be complete and allowed.
        /// </summary>
        /// <param name="primary">Whether to keep this CP behind other similar CPs in the returned set</param>
        /// <param name="sharedSources">The current sources of the mirror, will probably be used to generate connections</param>
        /// <param name="sharedTargets">The current target of the mirror</param>
        /// <returns></returns>
        public static List<ConnectionPair> GetAllRequiredRelationships(
                ConnectionPair primary, // adding server
                List<ConnectionPair> sharedSources,
                List<ConnectionPair> sharedTargets)
        {
           var  sharedSourceVolumes = sharedSources.Select(ss => ss.SecondVolume).ToList();
            var sharedTargetVolumes = sharedTargets.Select(st => st.SecondVolume).ToList();

            // find the ip addresses to carry through
            var connDict = new Dictionary<string, NetworkConnection>();
            // Get all existing network connections in
            foreach(var ss in sharedSources)
            {
                // A later entry for the same server name overwrites an earlier one. Targets
                // overwrite sources, and the values from primary below overwrite both.
                connDict[ss.SecondVolume.Server.Name] = ss.SecondConnection;
            }
            foreach (var st in sharedTargets)
            {
                connDict[st.SecondVolume.Server.Name] = st.SecondConnection;
            }
            // Update and Overwrite this if primary is a server add.
            if (primary.FirstVolume != null && primary.FirstConnection != null)
            {
                connDict[primary.FirstVolume.Server.Name] = primary.FirstConnection;
            }
            if (primary.SecondVolume != null && primary.SecondConnection != null)
            {
                connDict[primary.SecondVolume.Server.Name] = primary.SecondConnection;
            }
            // Relationships are built from volumes only. Connections are attached afterwards, so
            // every result carries primary's asynchronous flag.
            var rels = getAllRequiredRelationships(primary, sharedSourceVolumes, sharedTargetVolumes);
            var results = mergeEndpointAddressInformation(rels, connDict, primary.IsAsynchronous);
            return results;
        }

        /// <summary>
        /// Given a CP that represents a mirror you want to add, and all existing potentials, get every additional
        /// mirror (pair of vol w/ nc) that would be a valid extension of a valid potential mirror (and be valid itself).
        /// </summary>
        /// <param name="jobPotentialMirrors">All possible mirrors</param>
        /// <param name="mirrorToCreate">The CP that represents a desired mirror add (must be shared volume)</param>
        /// <param name="currentPotentialMirrors">The list of mirrors currently in consideration for existence</param>
        /// <param name="includeTargetShareds">Whether to include all mirrors shared along the targets</param>
        /// <returns>All necessary and unneccesary additional mirrors in order to create a reflection of relationships</returns>
        public static List<ConnectionPair> GetPotentialMirrorPairs(List<ConnectionPair> jobPotentialMirrors, ConnectionPair mirrorToCreate, List<ConnectionPair> currentPotentialMirrors, bool includeTargetShareds)
        {
            var potentialReflection = new List<ConnectionPair>();
            var relsToConsider = new List<ConnectionPair>();
            relsToConsider.Add(mirrorToCreate);
            if (includeTargetShareds)
            {
                // Shared pairs that touch the new mirror's target are folded into new candidates,
                // so links through that target are also expanded. convergeUncommonItems can return
                // null here, and that null is put into the list.
                relsToConsider.AddRange(currentPotentialMirrors
                    .Where(pair => pair.IsSharedDisk
                                   && involvesVolume(pair, mirrorToCreate.SecondVolume)
                                   && !haveSameServers(pair, mirrorToCreate))
                    .Select(pair => convergeUncommonItems(pair, mirrorToCreate)));
            }
            foreach (var rel in relsToConsider)
            {
                // Only pairs that share exactly one volume with rel are converged. A pair with the
                // same two volumes as rel is skipped as a duplicate.
                foreach (var pair in jobPotentialMirrors.Where(pair => haveCommonServer(pair, rel) && !haveSameServers(pair, rel)))
                {
                    var neededPair = convergeUncommonItems(pair, rel);
                    // A converged pair is kept only when no pair with the same two volumes, in
                    // either order, already exists in the job list or in the current list. When
                    // both arguments are the same list, it is counted twice, which still only
                    // matters for the zero case.
                    if (neededPair != null &&
                        jobPotentialMirrors.Count(currentPair => haveSameServers(currentPair, neededPair)) + currentPotentialMirrors.Count(currentPair => haveSameServers(currentPair, neededPair)) < 1)
                    {
                        potentialReflection.Add(neededPair);
                    }
                }
            }
            return potentialReflection;
        }

        public static List<ConnectionPair> GetPotentialMirrorPairs(IJob job, ConnectionPair mirrorToCreate, List<ConnectionPair> currentPotentialMirrors)
        {
            return GetPotentialMirrorPairs(job.PotentialMirrors, mirrorToCreate, currentPotentialMirrors, true);
        }

        private static bool involvesVolume(ConnectionPair a, IVolume b)
        {
            return a.FirstVolume.Matches(b) || a.SecondVolume.Matches(b);
        }

        private static bool haveCommonServer(ConnectionPair a, ConnectionPair b)
        {
            return a.FirstVolume.Matches(b.FirstVolume) || a.FirstVolume.Matches(b.SecondVolume) ||
                   a.SecondVolume.Matches(b.FirstVolume) || a.SecondVolume.Matches(b.SecondVolume);
        }

        private static bool haveSameServers(ConnectionPair a, ConnectionPair b)
        {
            // Order of the volumes does not matter: A→B equals B→A.
            return ((a.FirstVolume.Matches(b.FirstVolume) && a.SecondVolume.Matches(b.SecondVolume)) ||
                (a.FirstVolume.Matches(b.SecondVolume) && a.SecondVolume.Matches(b.FirstVolume)));
        }

        // Take two CPs with a common volume and combine their extreme volumes, to make a separate CP
        private static ConnectionPair convergeUncommonItems(ConnectionPair a, ConnectionPair b)
        {
            ConnectionPair newPair = null;
            IVolume aUncommon = null;
            IVolume bUncommon = null;

            // A volume counts as uncommon when it matches neither volume of the other pair. When
            // both volumes of a pair are uncommon, the first one wins. When the pairs share both
            // volumes, or none can be found, the result is null, and callers must check for it.
            if (!a.FirstVolume.Matches(b.FirstVolume) && !a.FirstVolume.Matches(b.SecondVolume))
                aUncommon = a.FirstVolume;
            else if (!a.SecondVolume.Matches(b.FirstVolume) && !a.SecondVolume.Matches(b.SecondVolume))
                aUncommon = a.SecondVolume;

            if (!b.FirstVolume.Matches(a.FirstVolume) && !b.FirstVolume.Matches(a.SecondVolume))
                bUncommon = b.FirstVolume;
            else if (!b.SecondVolume.Matches(a.FirstVolume) && !b.SecondVolume.Matches(a.SecondVolume))
                bUncommon = b.SecondVolume;

            if (aUncommon != null && bUncommon != null)
            {
                // The new pair has no connections and is not asynchronous. Its endpoint addresses
                // are filled in later by mergeEndpointAddressInformation.
                newPair = new ConnectionPair(aUncommon, null, bUncommon, null, false);
            }
            return newPair;
        }

        /// <summary>
        /// Add the necessary relationships between two or more already existing sources, and one or more already existing targets.
        /// Returns a collection of all existing and required relationships in the new group.
        /// </summary>
        /// <param name="relOrServerToAdd"></param>
        /// <param name="sourceBrethren"></param>
        /// <param name="targetBrethren"></param>
        /// <returns></returns>
        public static List<ConnectionPair> getAllRequiredRelationships(
            ConnectionPair relOrServerToAdd,
            List<IVolume> sourceBrethren,
            List<IVolume> targetBrethren)
        {
            return getAllRequiredRelationships(
                new List<ConnectionPair>(), 
                relOrServerToAdd, 
                sourceBrethren, 
                targetBrethren);
        }
        /// <summary>
        /// Logic for adding all relationships for a source or target to a shared mirror

        /// </summary>
        /// <param name="resultAccumulator">Collection of relationships to follow, starting with an existing set of potentials for this mirror</param>
        /// <param name="relOrServerToAdd">Can accept a Single Server (p or p), a shared (p -> p), a shared (p p-> p), 
        /// or a shared (p p-> p p), however the current set of connections are in effect.</param>
        /// <param name="sourceBrethren">A collection of the current sources on this mirror</param>
        /// <param name="targetBrethren">A collection of the current targets on this mirror</param>
        /// <returns>A Collection of the new relationships</returns>
        public static List<ConnectionPair> getAllRequiredRelationships(
            List<ConnectionPair> resultAccumulator,
            ConnectionPair relOrServerToAdd, 
            List<IVolume> sourceBrethren, 
            List<IVolume> targetBrethren)
        {
            if (relOrServerToAdd.FirstVolume != null && relOrServerToAdd.SecondVolume != null)
            {
                resultAccumulator.Add(relOrServerToAdd);
            }

            // This placeholder connection is shared by every generated link. It is not null, so
            // mergeEndpointAddressInformation keeps it instead of looking up an address from the
            // map.
            var nullNic = new NetworkConnection("0.0.0.0");
            var addedVolumes = new List<IVolume>();

            // Add relationships from this source to all the other sources
            if (relOrServerToAdd.FirstVolume != null)
            {
                foreach (var otherSource in sourceBrethren)
                {
                    // Each link joins the added source to one existing source. The inner loop also
                    // joins every earlier brethren volume to this one, so n brethren produce n
                    // links from the new volume plus n(n-1)/2 links among themselves. For example,
                    // 3 sources give 3 + 3 = 6 links.
                    var nextRel = new ConnectionPair(relOrServerToAdd.FirstVolume, nullNic, otherSource, nullNic, true, true);
                    foreach (var prevVol in addedVolumes)
                    {
                        resultAccumulator.Add(new ConnectionPair(prevVol, nullNic, otherSource, nullNic, true, true));
                    }
                    addedVolumes.Add(otherSource);
                        
                    resultAccumulator.Add(nextRel);
                }

                // As a new shared source is accepted, so is every exploding future, 
                // for which we have room to add, in the current candidate list.
                foreach (var otherSource in sourceBrethren)
                {
                    var nextRel = new ConnectionPair(relOrServerToAdd.FirstVolume, nullNic, otherSource, nullNic, true, true);
                    // The accumulator is passed as both the job list and the current list, and it
                    // grows on every pass. So links added for an earlier brethren volume are seen
                    // when the next one is converged, and later passes do not add them again.
                    resultAccumulator.AddRange(GetPotentialMirrorPairs(resultAccumulator, nextRel, resultAccumulator, false));
                }
            }

            // Add relationships from this target to all the other targets
            if (relOrServerToAdd.SecondVolume != null)
            {
                // The same list is reused for targets. Clearing it keeps source volumes out of the
                // target-to-target links.
                addedVolumes.Clear();
                foreach (var otherTarget in targetBrethren)
                {
                    var nextRel = new ConnectionPair(relOrServerToAdd.SecondVolume, nullNic, otherTarget, nullNic, true, true);
                    foreach (var prevVol in addedVolumes)
                    {
                        resultAccumulator.Add(new ConnectionPair(prevVol, nullNic, otherTarget, nullNic, true, true));
                    }
                    addedVolumes.Add(otherTarget);
                    resultAccumulator.Add(nextRel);
                }

                // As a new shared target is accepted, so is every exploding future, 
                // for which we have room to add, in the current candidate list.
                foreach (var otherTarget in targetBrethren)
                {
                    var nextRel = new ConnectionPair(relOrServerToAdd.SecondVolume, nullNic, otherTarget, nullNic, true, true);
                    // The same growth rule applies here on the target side. Targets are expanded
                    // after sources, so the pairs made here can close against source links already
                    // in the accumulator.
                    resultAccumulator.AddRange(GetPotentialMirrorPairs(resultAccumulator, nextRel, resultAccumulator, false));
                }
            }  
            
            // Get rid of the explicitly added relationship, simply the sum of the rest
            resultAccumulator.Remove(relOrServerToAdd);
            return resultAccumulator;
        }

        public static List<ConnectionPair> mergeEndpointAddressInformation(List<ConnectionPair> relationships, Dictionary<string, NetworkConnection> ipAddressMap, bool asynchronous)
        {
            var result = relationships.Select(r =>
            {
                // A connection already on the pair wins over the map. A server name missing from
                // the map leaves the connection null. The volumes must be non-null, or Server.Name
                // throws.
                NetworkConnection firstNic = (r.FirstConnection != null) ? r.FirstConnection
                    : (ipAddressMap.ContainsKey(r.FirstVolume.Server.Name)) ? ipAddressMap[r.FirstVolume.Server.Name]
                    : null;
                NetworkConnection secondNic = (r.SecondConnection != null) ? r.SecondConnection
                    : (ipAddressMap.ContainsKey(r.SecondVolume.Server.Name)) ? ipAddressMap[r.SecondVolume.Server.Name]
                    : null;

                return new ConnectionPair(r.FirstVolume, firstNic, r.SecondVolume, secondNic, asynchronous, r.IsSharedDisk);
            }).ToList();
            return result;
        }

        /// <summary>
        /// Given a list of job volumes looking to remove a source from a mirror on a given target
        /// figure out, from a list of job volumes, which ones to remove in order to remove the
        /// target from the mirror.
        /// </summary>
        /// <param name="jobVolumes">The mirrors for consideration.</param>
        /// <param name="mirror">The mirror we're removing a volume from.</param>
        /// <returns>Job volumes to remove.</returns>
        public static IEnumerable<DorneVik.Model.DataReplication.JobVolume> GetAllRelationshipsToRemove(IEnumerable<DorneVik.Model.DataReplication.JobVolume> jobVolumes, IMirror mirror)
        {
            var targetAsSharedTargets =
                from jv in jobVolumes.Where(jv =>
                {
                    // Only the first endpoint of each job volume is examined, so every job volume
                    // needs at least one endpoint. "D" marks the shared links that are followed
                    // here.
                    if (jv.Endpoints[0].RightVolumePath == mirror.Target.Path)
                        if (jv.Endpoints[0].RightServerName == mirror.Target.Server.Name)
                            return jv.Endpoints[0].SyncType == "D";
                    return false;
                })
                 select new {Path = jv.Endpoints[0].LeftVolumePath, ServerName = jv.Endpoints[0].LeftServerName};

            var targetAsSharedSources =
                from jv in jobVolumes.Where(jv =>
                {
                    if (jv.Endpoints[0].LeftVolumePath == mirror.Target.Path)
                        if (jv.Endpoints[0].LeftServerName == mirror.Target.Server.Name)
                            return jv.Endpoints[0].SyncType == "D";
                    return false;
                })
                 select new {Path = jv.Endpoints[0].RightVolumePath, ServerName = jv.Endpoints[0].RightServerName};

            var sourcesDirectlyConnectedToTarget =
                from jv in jobVolumes.Where(jv =>
                {
                    return jv.Endpoints[0].RightVolumePath == mirror.Target.Path &&
                           jv.Endpoints[0].RightServerName == mirror.Target.Server.Name ||
                           jv.Endpoints[0].LeftVolumePath == mirror.Target.Path &&
                           jv.Endpoints[0].LeftServerName == mirror.Target.Server.Name;
                })
                 select jv;

            var remainingJobVolumes = new List<DorneVik.Model.DataReplication.JobVolume>();
            // Every link touching a volume that shares with the target is collected, so removing
            // the target also removes the links of those shared partners.
            foreach (var sharedSystem in targetAsSharedTargets)
            {
                var shareds = jobVolumes.Where(jv =>
                {
                    if (jv.Endpoints[0].RightVolumePath == sharedSystem.Path && jv.Endpoints[0].RightServerName == sharedSystem.ServerName)
                        return true;
                    return jv.Endpoints[0].LeftVolumePath == sharedSystem.Path && jv.Endpoints[0].LeftServerName == sharedSystem.ServerName;
                }).ToList();
                remainingJobVolumes.AddRange(shareds);
            }
            var remainingJobVolumes2 = new List<DorneVik.Model.DataReplication.JobVolume>();
            foreach (var sharedSystem in targetAsSharedSources)
            {
                var shareds = jobVolumes.Where(jv =>
                {
                    if (jv.Endpoints[0].RightVolumePath == sharedSystem.Path && jv.Endpoints[0].RightServerName == sharedSystem.ServerName)
                        return true;
                    return jv.Endpoints[0].LeftVolumePath == sharedSystem.Path && jv.Endpoints[0].LeftServerName == sharedSystem.ServerName;
                }).ToList();
                remainingJobVolumes2.AddRange(shareds);                    
            }

            // Union removes the duplicates found by several of the queries.
            var relationshipsToRemove =
                sourcesDirectlyConnectedToTarget.Union(remainingJobVolumes).Union(remainingJobVolumes2).ToList();

            // Check there are no other targetAsSharedSources that we are missing.
            var remaining = 
                jobVolumes.Except(relationshipsToRemove).Where(jv => {
                    return jv.Endpoints[0].RightVolumePath == mirror.Source.Path && jv.Endpoints[0].RightServerName == mirror.Source.Server.Name ||
                                jv.Endpoints[0].LeftVolumePath == mirror.Source.Path && jv.Endpoints[0].LeftServerName == mirror.Source.Server.Name;
                });

            // All() is true for an empty sequence, so when nothing else touches the mirror source,
            // this union adds nothing. If any remaining link on the source is not shared ("D"),
            // none of the remaining source links are removed.
            if (remaining.All(jv => jv.Endpoints[0].SyncType == "D"))
            {
                relationshipsToRemove = relationshipsToRemove.Union(remaining).ToList();
            }
            return relationshipsToRemove;
        }
        /// <summary>
        /// Given a list of job volumes looking to remove a shared target, figure out which ones to remove
        /// </summary>
        /// <param name="jobVolumes">The mirrors for consideration.</param>
        /// <param name="sharedVolume">The volume we're removing from the mirror, regardless of source or target</param>
        /// <returns>Job volumes to remove</returns>
        public static IEnumerable<DorneVik.Model.DataReplication.JobVolume> GetAllRelationshipsToRemove(IEnumerable<DorneVik.Model.DataReplication.JobVolume> jobVolumes, IVolume sharedVolume)
        {
            return from jv in jobVolumes
                    .Where(jv => jv.Endpoints[0].RightVolumePath == sharedVolume.Path && jv.Endpoints[0].RightServerName == sharedVolume.Server.Name ||
                                jv.Endpoints[0].LeftVolumePath == sharedVolume.Path && jv.Endpoints[0].LeftServerName == sharedVolume.Server.Name)
            select jv;
        }
    }

    /// <summary>
    /// Extends the service information object with a constructor copying an existing one.
    /// </summary>
    public class ServiceInformation : DorneVik.Model.DataReplication.ServiceInfo
    {

        /// <summary>
        /// Fields are copied one by one. Any field not listed here keeps the default from the base
        /// constructor.
        /// </summary>
        public ServiceInformation(DorneVik.Model.DataReplication.ServiceInfo baseInfo)
        {
            this.driverBuildNumber = baseInfo.DriverBuildNumber;
            this.driverVersion = baseInfo.DriverVersion;
            this.lastModifiedTime = baseInfo.LastModifiedTime;
            this.serviceBuildNumber = baseInfo.ServiceBuildNumber;
            this.serviceBuildType = baseInfo.ServiceBuildType;
            this.serviceDescription = baseInfo.ServiceDescription;
            this.serviceStartTime = baseInfo.ServiceStartTime;
            this.serviceVersion = baseInfo.ServiceVersion;
            this.serverDNSName = baseInfo.ServerDNSName;
            this.targetDispatchPort = baseInfo.TargetDispatchPort;
        }
    }

    /// <summary>
    /// Create a functional Model from the state of the DKApi using an equality merge strategy
    /// </summary>
    public class StateRollerUpper
    {
        public static MirrorContainerStatus CalculateMirrorContainerStatus(IEnumerable<IVolume> volumes)
        {
            List<IMirror> mirrors = new List<IMirror>();
            bool anyShared = false;
            foreach (var vol in volumes)
            {
                mirrors.AddRange(vol.Mirrors);
                // The SharedWithNoMirror status is remembered so that it can replace MissingMirror
                // when no volume has a usable mirror.
                if (vol.Status == MirrorContainerStatus.SharedWithNoMirror)
                    anyShared = true;
            }
            var status = CalculateMirrorContainerStatus(mirrors);
            if (status == MirrorContainerStatus.MissingMirror)
                if (anyShared)
                    status = MirrorContainerStatus.SharedWithNoMirror;
            return status;
        }

        public static MirrorContainerStatus CalculateMirrorContainerStatus(IEnumerable<IMirror> mirrors)
        {
            // States not listed in the switch set no flag. If every mirror is in such a state, the
            // status stays MissingMirror.
            MirrorContainerStatus mirrorStatus = MirrorContainerStatus.MissingMirror;
            bool PAUSED = false;
            bool BROKEN = false;
            bool RESYNCING = false;
            bool RESYNC_PENDING = false;
            bool ACTIVE = false;
            bool HAS_MIRRORS = false;
            bool HAS_INACTIVE_MIRRORS = false;
            var mirrorList = mirrors.ToList();
            HAS_MIRRORS = mirrorList.Count > 0;
            foreach (var mirror in mirrorList)
            {
                switch (mirror.State)
                {
                    case MirrorState.Active:
                        ACTIVE = true;
                        break;
                    case MirrorState.Paused:
                        PAUSED = true;
                        break;
                    case MirrorState.Resyncing:
                        RESYNCING = true;
                        break;
                    case MirrorState.ResyncPending:
                        RESYNC_PENDING = true;
                        break;
                    case MirrorState.Broken:
                        BROKEN = true;
                        break;
                    case MirrorState.None:
                        HAS_INACTIVE_MIRRORS = true;
                        break;
                }
            }
            // Precedence runs: missing or inactive, then broken, paused, resync pending,
            // resyncing, and active. One mirror in state None makes the whole group MissingMirror,
            // even when the others are active.
            if (!HAS_MIRRORS || HAS_INACTIVE_MIRRORS)
            {
                mirrorStatus = MirrorContainerStatus.MissingMirror;
            }
            else if (BROKEN)
            {
                mirrorStatus = MirrorContainerStatus.Broken;
            }
            else if (PAUSED)
            {
                mirrorStatus = MirrorContainerStatus.Paused;
            }
            else if (RESYNC_PENDING)
            {
                mirrorStatus = MirrorContainerStatus.ResyncPending;
            }
            else if (RESYNCING)
            {
                mirrorStatus = MirrorContainerStatus.Resyncing;
            }
            else if (ACTIVE)
            {
                mirrorStatus = MirrorContainerStatus.Mirroring;
            }
            return mirrorStatus;
        }
    }
}
