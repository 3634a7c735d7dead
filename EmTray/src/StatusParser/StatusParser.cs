/*
 * Polls the replication service for the jobs of one system, turns each job endpoint pair into a
 * Pair enriched with live volume data, and sorts the results into per-state lists and error lists
 * inside one MirrorStateData. parseJobsForStates drives the full path. _gatherVolData builds the
 * pairs, _countStates buckets active sources by state, and sortPairs splits the pairs into three
 * groups. _parseNonSharedAndMixed checks the plain pairs, _determineSharedBuddies groups shared
 * volumes into cliques for _parseShared, and _findLocalConfigErrors runs last. The same
 * MirrorStateData passes through every step; while gathering, its down_servers and missing_volumes
 * lists let later endpoints skip servers and volumes that already failed. Contains checks keep the
 * error lists free of duplicates, using Pair's order-insensitive value equality.
 */
using System;
using System.Collections.Generic;
using System.Linq;

// Use SDRService to poll SDR jobs.

namespace StatusParser
{
    public class StatusParser
    {
        /// <summary>
        /// Service client used for job retrieval, volume lists, the service reachability probe and
        /// configuration errors.
        /// </summary>
        private DorneVik.DAO.DataReplication.SDRService svc;
        private log4net.ILog log;

        /// <summary>
        /// Three buckets of pairs filled by sortPairs; each pair lands in exactly one of them.
        /// </summary>
        private class _EndpointCollections
        {
            public List<Pair> shared_to_shared;
            public List<Pair> non_shared_and_mixed;
            public List<Pair> shared_relationships;

            public _EndpointCollections()
            {
                shared_to_shared = new List<Pair>();
                non_shared_and_mixed = new List<Pair>();
                shared_relationships = new List<Pair>();
            }

            // returns a list of mirroring relationships dealing with shared disks, and a list of mirroring relationships
            // dealing with non-shared disks. 
            public static _EndpointCollections sortPairs(List<Pair> _in)
            {
                _EndpointCollections output = new _EndpointCollections();
                foreach (Pair i in _in)
                {
                    // The SyncType test comes first, so a pair with SyncType "D" goes to
                    // shared_relationships even when both sides are shared. Other pairs go to
                    // shared_to_shared only when both sides carry the shared flag. Example: a pair
                    // with another SyncType, a shared Left and an unshared Right lands in
                    // non_shared_and_mixed.
                    if (i.SyncType == "D")
                    {
                        output.shared_relationships.Add(i);
                    }
                    else if (i.Left.isShared && i.Right.isShared)
                    {
                        output.shared_to_shared.Add(i);
                    }
                    else
                    {
                        output.non_shared_and_mixed.Add(i);
                    }
                }
                return output;
            }
        }
        
        /// <summary>
        /// Bit masks tested against VolumeInfo.Attributes by _isShared and _isWSFCProtected.
        /// </summary>
        private const uint DK_VOLUME_SHARED_FLAG = 0x100;
        private const uint DK_VOLUME_WSFC_FLAG = 0x80;

        // Instance constructor
        public StatusParser(DorneVik.DAO.DataReplication.SDRService in_svc, log4net.ILog in_log)
        {
            // The logger is checked first so that a null service can be logged before its
            // exception is thrown.
            if (in_log == null)
            {
                throw new ArgumentNullException("in_log");
            }
            else
            {
                log = in_log;
            }

            log.InfoFormat("Instantiating StatusParser");
            if (in_svc == null)
            {
                log.ErrorFormat("in_svc was passed in null!");
                throw new ArgumentNullException("in_svc");
            }
            else
            {
                svc = in_svc;
            }    

        }

        private bool _isShared(DorneVik.Model.DataReplication.VolumeInfo _vol)
        {
            // Single-bit test: Attributes 0x180 sets both this flag and the WSFC flag, 0x80 sets
            // only the WSFC flag, and 0x0 sets neither.
            if ((_vol.Attributes & DK_VOLUME_SHARED_FLAG) != 0)
            {
                log.DebugFormat("Setting shared flag to true.");
                return true;
            }
            else
            {
                log.DebugFormat("Setting shared flag to false.");
                return false;
            }

        }

        private bool _isWSFCProtected(DorneVik.Model.DataReplication.VolumeInfo _vol)
        {
            if ((_vol.Attributes & DK_VOLUME_WSFC_FLAG) != 0)
            {
                log.DebugFormat("Setting WSFC flag to true.");
                return true;
            }
            else
            {
                log.DebugFormat("Setting WSFC flag to false.");
                return false;
            }
        }


        /// <summary>
        /// Builds one Pair per job endpoint pair and fills each side from its server's volume list:
        /// the reachability and shared flags, the role, and the mirror state toward the other side.
        /// A failure on one endpoint marks it unreachable and records its server in down_servers or
        /// the endpoint itself in missing_volumes. Failures in host resolution and job retrieval
        /// propagate to the caller.
        /// </summary>
        private List<Pair> _gatherVolData(string system, MirrorStateData _states)
        {
            log.DebugFormat("Starting _gatherVolData() for system {0}.", system);
            List<Pair> mirroring_relationships = new List<Pair>();
            // The caller's system name is resolved through DNS to a host name before jobs are
            // requested. A resolution failure is not caught here and ends the whole call.
            string system_name = System.Net.Dns.GetHostEntry(system).HostName;
            List<DorneVik.Model.DataReplication.Job> job_list = null;

            try
            {
                job_list = svc.retrieveJobs(system_name);
            }
            catch (Exception e)
            {
                log.Error(e);
                // A job retrieval failure is logged and rethrown, so no partial result is
                // returned.
                throw (e);
            }
            
            // Caches each server's volume list for the whole call, so a list fetched once serves
            // every later endpoint on the same server. An entry is added only when getVolumeList
            // returns without throwing.
            Dictionary<string, List<DorneVik.Model.DataReplication.VolumeInfo>> systemvols_dict = new Dictionary<string, List<DorneVik.Model.DataReplication.VolumeInfo>>();
            for (int i = 0; i < job_list.Count; i++)
            {
                DorneVik.Model.DataReplication.Job curr_job = job_list[i];
                for (int j = 0; j < curr_job.Volumes.Count; j++)
                {
                    DorneVik.Model.DataReplication.JobVolume curr_jobvol = curr_job.Volumes[j];
                    for (int k = 0; k < curr_jobvol.Endpoints.Count; k++)
                    {
                        // Created fresh for each endpoint pair and keyed by "server-volume". It
                        // only lets the second side reuse the first side's VolumeInfo when both
                        // sides name the same server and volume.
                        Dictionary<string, DorneVik.Model.DataReplication.VolumeInfo> host_volume_dict = new Dictionary<string, DorneVik.Model.DataReplication.VolumeInfo>();
                        DorneVik.Model.DataReplication.VolumeInfo left_vol = null;
                        DorneVik.Model.DataReplication.TargetInfo mirror_info = null;

                        Pair relationship = Pair._convertEndpointPair(curr_jobvol.Endpoints[k]);
                        log.DebugFormat("Examining Endpoint pair: {0}", relationship.ToString());
                        // The volume info for _both_ machines is fetched up front.
                        foreach (Endpoint e in relationship)
                        {
                            var server_var_index = System.String.Format("{0}-{1}", e.ServerName, e.VolumePath);

                            // A server already recorded as down, in this pair or an earlier one,
                            // is skipped without being contacted. Its endpoint keeps the role and
                            // state copied from the job.
                            if (_states.down_servers.Contains(e.ServerName))
                            {
                                log.DebugFormat("Server '{0}' in server_down list. Skipping it.", e.ServerName);
                                e.isVolReachable = false;
                                continue;
                            }

                            // The same skip for volumes already found missing, matched by server
                            // name and volume path only.
                            if ((from x in _states.missing_volumes
                                 where x.isSameVolume(e)
                                 select x).FirstOrDefault() != null)
                            {
                                log.DebugFormat("Endpoint '{0}' in missing_volumes list. Skipping it.", e.ToLogFriendlyString());
                                e.isVolReachable = false;
                                continue;
                            }

                            if (host_volume_dict.ContainsKey(server_var_index))
                            {
                                left_vol = host_volume_dict[server_var_index];
                                log.DebugFormat("Found matching left endpoint:\t{0}", left_vol.ToString());
                            }
                            else
                            {
                                try
                                {
                                    if (!systemvols_dict.Keys.Contains(e.ServerName))
                                    {
                                        systemvols_dict.Add(e.ServerName, svc.getVolumeList(e.ServerName));
                                    }
                                    // Picks the first volume whose VolumeRoot equals the
                                    // endpoint's path, using an exact, case-sensitive string
                                    // comparison.
                                    left_vol = (from x in systemvols_dict[e.ServerName]
                                                where x.VolumeRoot.Equals(e.VolumePath)
                                                select x).FirstOrDefault();

                                    // A server that returned its list but lacks the volume marks
                                    // the endpoint unreachable without adding it to
                                    // missing_volumes, unlike the exception path below.
                                    if (left_vol == null)
                                    {
                                        log.WarnFormat("Received null VolumeInfo for Volume '{0}' on system '{1}'.", e.VolumePath, e.ServerName);
                                        e.isVolReachable = false;
                                        continue;
                                    }
                                }
                                catch (Exception exc)
                                {
                                    log.WarnFormat("Error getting VolumeInfo for Volume '{0}' on system '{1}'. Error: {2}", e.VolumePath, e.ServerName, exc);
                                    /*
                                     * If the volume can't be found on this endpoint, then we need to test
                                     *   whether it's actually missing the volume or if we just can't contact
                                     *   the SDR service. 
                                     * If we can contact it, then we'll add it to _states.missing_volumes
                                     *   which is checked before trying to contact the endpoint via getVolumeList.
                                     * If we can't contact it, then we'll add it to _states.down_servers list
                                     *   which reports this volume as 'down'.
                                     */
                                    e.isVolReachable = false;
                                    try
                                    {
                                        // Only the success or failure of this call matters; its
                                        // result is discarded.
                                        svc.getServiceInfo(e.ServerName);
                                        _states.missing_volumes.Add(e);
                                        log.DebugFormat("Successfully contacted service. Assuming a missing volume.");
                                        continue;
                                    }
                                    catch (Exception server_exc)
                                    {
                                        _states.down_servers.Add(e.ServerName);
                                        log.WarnFormat("Error contacting service for on system '{0}'. Error: {1}", e.ServerName, server_exc);
                                        continue;
                                    }


                                }
                                host_volume_dict[server_var_index] = left_vol;
                                e.isVolReachable = true;
                            }

                            // The role and both flags come from the live volume info and overwrite
                            // the role copied from the job. The mirror state is replaced only when
                            // a matching target entry is found below.
                            e.MirrorRole = left_vol.MirrorRole;
                            e.isShared = _isShared(left_vol);
                            e.isWSFCProtected = _isWSFCProtected(left_vol);

                            // If these are on opposite servers, fetch the TargetState data! 
                            Endpoint other = relationship.GetOtherOne(e);
                            if (other == null)
                            {
                                log.WarnFormat("No other Endpoint found in Pair. Job may be corrupted.");
                            }
                            else
                            {
                                // The target entry is matched by comparing TargetSystem with the
                                // other side's Address, not its server name. With no match, the
                                // state copied from the job stays.
                                mirror_info = (from t in left_vol.TargetList
                                               where t.TargetSystem == other.Address
                                               select t).FirstOrDefault();
                                if (mirror_info != null)
                                {
                                    e.MirrorState = mirror_info.MirrorState;
                                }

                                log.DebugFormat("Endpoint for '{0}', volume '{1}', now has Mirror Role '{2}' and State '{3}'",
                                    e.ServerName, e.VolumePath, e.MirrorRole, e.MirrorState);
                            }
                        }
                        // Every pair is returned, including ones with unreachable sides; the
                        // parsers check isVolReachable themselves.
                        mirroring_relationships.Add(relationship);
                    }
                }
            }
            return mirroring_relationships;
        }

        /// <summary>
        /// Returns every domain pair that shares a server name and volume path with any endpoint of
        /// any key pair. A domain pair matched by several key endpoints is added once per match, so
        /// the result can hold repeats.
        /// </summary>
        private List<Pair> _searchPairsforVolumes(List<Pair> search_keys, List<Pair> search_domain)
        {
            log.DebugFormat("Starting _searchPairsforVolumes()");
            List<Pair> matched_pairs = new List<Pair>();
            if (search_domain.Count == 0)
            {
                return matched_pairs;
            }

            foreach (Pair key in search_keys)
            {
                log.DebugFormat("Examining Key Pair - {0}", key.ToString());
                foreach (Endpoint key_endpt in key)
                {
                    foreach (Pair domain in search_domain)
                    {
                        log.DebugFormat("Examining Domain Pair - {0}", domain.ToString());
                        if (domain.LooselyContains(key_endpt))
                        {
                            log.DebugFormat("Adding Pair - {0}", domain.ToLogFriendlyString());
                            matched_pairs.Add(domain);
                        }
                    }
                }
            }
            return matched_pairs;
        }

        /// <summary>
        /// Groups pairs into connected sets. A pair joins a chain whenever it shares a volume with
        /// any pair already in it, and each chain becomes one list of distinct endpoints. Example:
        /// pairs A-B, B-C and D-E give two cliques, [A, B, C] and [D, E]. The argument list is
        /// emptied as its pairs are consumed.
        /// </summary>
        private List<List<Endpoint>> _determineSharedBuddies(List<Pair> relationships)
        {
            log.DebugFormat("Starting _determineSharedBuddies()");

            List<List<Endpoint>> output = new List<List<Endpoint>>();
            while (relationships.Count > 0)
            {
                List<Pair> clique_chain = new List<Pair>();
                log.DebugFormat("Creating new clique chain starting with pair - {0}", relationships[0].ToLogFriendlyString());
                clique_chain.Add(relationships[0]);
                relationships.RemoveAt(0);
                List<Pair> found_matches;

                // Repeats until a search finds nothing new. Each match is removed from
                // relationships, so the list shrinks on every round that finds something, and the
                // loop ends once the chain stops growing.
                do
	            {
                    found_matches = _searchPairsforVolumes(clique_chain, relationships);
                    foreach (Pair match in found_matches)
                    {
                        log.DebugFormat("Adding new link - {0}", match.ToLogFriendlyString());
                        clique_chain.Add(match);
                        relationships.Remove(match);
                    }
	            } while (found_matches.Count > 0);

                List<Endpoint> new_clique = new List<Endpoint>();
                log.DebugFormat("Creating new clique from chain");
                foreach (Pair x in clique_chain)
                {
                    foreach (Endpoint y in x)
                    {
                        // An endpoint equal in every field to one already listed is skipped. A
                        // volume seen in several pairs is therefore listed once, unless its role,
                        // state or flags differ between those pairs.
                        if (!new_clique.Contains(y))
                        {
                            log.DebugFormat("Adding endpoint to clique - {0}", y.ToLogFriendlyString());
                            new_clique.Add(y);
                        }
                    }
                }
                output.Add(new_clique);
            }
            return output;
        }

        /// <summary>
        /// Checks each pair outside the shared groups and appends it at most once to each of the
        /// MissingMirror, SplitBrain, DanglingSource and DanglingTarget lists.
        /// </summary>
        private void _parseNonSharedAndMixed(List<Pair> _mirrors, MirrorStateData _states)
        {
            log.DebugFormat("Starting _parseNonSharedAndMixed()");
            foreach (Pair _pair in _mirrors)
            {
                log.DebugFormat("Examining Pair - {0}", _pair.ToString());
                // If both sides are unshared with role NEITHER and at least one side is reachable,
                // the pair is reported as missing a mirror. This check runs before the
                // reachability gate below, so a pair with one unreachable side can still be
                // reported.
                if (_pair.Left.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.NEITHER && !_pair.Left.isShared &&
                    _pair.Right.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.NEITHER && !_pair.Right.isShared)
                {
                    // Black magic to make sure one of the Pairs was reachable, meaning it can
                    //   be considered 'missing a mirror.' If we can't reach either, then
                    //   it could *potentially* have a mirror. 
                    if (_pair.Left.isVolReachable || _pair.Right.isVolReachable)
                    {
                        if (!_states.errors[ErrorType.MissingMirror].Contains(_pair))
                        {
                            log.DebugFormat("Adding Endpoint Pair to errors[ErrorType.MissingMirror] list");
                            _states.errors[ErrorType.MissingMirror].Add(_pair);
                        }
                    }
                }

                // The later checks need the role and state of both sides, so an unreachable side
                // ends the examination of this pair here.
                if (!_pair.Left.isVolReachable || !_pair.Right.isVolReachable)
                {
                    // We can't gather information on pairs where one of the endpoints isn't reachable.
                    log.DebugFormat("Not enough volume information. Skipping pair.");
                    continue;
                }

                // Two SOURCE sides form a split brain, whatever their states.
                if (_pair.Left.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                    _pair.Right.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                    !_states.errors[ErrorType.SplitBrain].Contains(_pair))
                {
                    log.DebugFormat("Adding Endpoint Pair to splitbrain list");
                    _states.errors[ErrorType.SplitBrain].Add(_pair);
                }


                foreach (Endpoint _e in _pair)
                {
                    Endpoint _o = _pair.GetOtherOne(_e);
                    if (_e == null || _o == null)
                    {
                        if (!_states.errors[ErrorType.MissingMirror].Contains(_pair))
                        {
                            log.WarnFormat("Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list.");
                            _states.errors[ErrorType.MissingMirror].Add(_pair);
                        }
                        continue;
                    }

                    // Example: Left is SOURCE with a state other than INACTIVE, and Right is
                    // TARGET with state INACTIVE. For Left, the target clause fails and Right is
                    // not SOURCE, so the pair becomes a dangling source and the loop moves on. For
                    // Right, the TARGET check below fails because Right is INACTIVE. A
                    // SOURCE-SOURCE pair is excluded here because the split-brain check covers it.
                    if (_e.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                        _e.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE &&
                        ! (_o.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.TARGET &&
                        _o.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE) && 
                        _o.MirrorRole != DorneVik.Model.DataReplication.MirrorRole.SOURCE)
                    {
                        if (!_states.errors[ErrorType.DanglingSource].Contains(_pair))
                        {
                            log.DebugFormat("Adding Endpoint Pair to dangling source list");
                            _states.errors[ErrorType.DanglingSource].Add(_pair);
                        }
                        continue;
                    }

                    // Unlike the source check, there is no exclusion when the other side is also
                    // TARGET, so two targets that are both not INACTIVE make a dangling target.
                    if (_e.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.TARGET &&
                        _e.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE &&
                        ! (_o.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                        _o.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE))
                    {
                        if (!_states.errors[ErrorType.DanglingTarget].Contains(_pair))
                        {
                            log.DebugFormat("Adding Endpoint Pair to dangling target list");
                            _states.errors[ErrorType.DanglingTarget].Add(_pair);
                        }
                        continue;
                    }
                }
            }
        }

        /// <summary>
        /// Checks shared disks clique by clique. For each SOURCE or TARGET endpoint, it looks up
        /// the shared-to-shared pairs that hold the same volume and records dangling, split-brain
        /// and malformed pairs. When no pair shows the endpoint active in its role, it adds a
        /// half-pair with a null Right and SyncType "?". A clique where no endpoint holds either
        /// role is reported as MissingMirror, one endpoint at a time, unless some endpoint was
        /// unreachable.
        /// </summary>
        private void _parseShared(List<Pair> _shared_to_shared, List<List<Endpoint>> _cliques, MirrorStateData _states)
        {
            log.DebugFormat("Starting _parseShared()");

            foreach (List<Endpoint> _clique in _cliques)
            {
                bool atLeastOneRole = false;
                // Any unreachable endpoint in the clique clears this. It only suppresses the
                // no-role report at the end, not the role checks.
                bool roleStatesAreReliable = true;
                foreach (Endpoint endpoint in _clique)
                {
                    log.DebugFormat("Examining endpoint - {0}", endpoint.ToLogFriendlyString());
                    if (endpoint.isVolReachable == false)
                    {
                        log.DebugFormat("Volume is unreachable, ignoring missing roles amongst the clique.");
                        roleStatesAreReliable = false;
                    }

                    if (endpoint.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE)
                    {
                        atLeastOneRole = true;
                        // Matches by server name and volume path, so a pair still counts when its
                        // copy of this endpoint differs in role or state.
                        List<Pair> _all_mirrors = _shared_to_shared.Where(x => x.LooselyContains(endpoint)).ToList<Pair>();

                        if (_all_mirrors.Count == 0)
                        {
                            // This case is only valid if there exists an additional node in this clique that has a target role.
                            // Otherwise it's an invalid configuration and you should use SingleNode DR for the shared disk.
                            continue;
                        }

                        bool atLeastOneSourceState= false;

                        foreach (Pair _pair in _all_mirrors)
                        {
                            log.DebugFormat("Examining pair - {0}", _pair.ToLogFriendlyString());
                            if (!_pair.Left.isVolReachable || !_pair.Right.isVolReachable)
                            {
                                log.DebugFormat("Not enough volume information. Skipping pair.");
                                continue;
                            }

                            Endpoint _rhs, _lhs;
                            // Sides are told apart by server name: _lhs is the side on this
                            // endpoint's server and _rhs is the other side. If both sides sit on
                            // the same server, the Left side is taken as this endpoint.
                            if (_pair.Left.ServerName == endpoint.ServerName)
                            {
                                _rhs = _pair.Right;
                                _lhs = _pair.Left;
                            }
                            else
                            {
                                _rhs = _pair.Left;
                                _lhs = _pair.Right;
                            }

                            if (_rhs == null || _lhs == null)
                            {
                                if (!_states.errors[ErrorType.MissingMirror].Contains(_pair))
                                {
                                    log.WarnFormat("Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list.");
                                    _states.errors[ErrorType.MissingMirror].Add(_pair);
                                }
                                continue;
                            }

                            bool hasATarget = (_rhs.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.TARGET &&
                                _rhs.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE);
                            // Example: _lhs is not INACTIVE and _rhs is a TARGET that is INACTIVE.
                            // hasATarget is then false, so the pair is recorded as a dangling
                            // source. atLeastOneSourceState is still set, so no half-pair is added
                            // for this endpoint.
                            if (_lhs.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE)
                            {
                                if (!hasATarget)
                                {
                                    if (!_states.errors[ErrorType.DanglingSource].Contains(_pair))
                                    {
                                        log.DebugFormat("Adding pair to the dangling source list.");
                                        _states.errors[ErrorType.DanglingSource].Add(_pair);
                                    }
                                }
                                atLeastOneSourceState = true;
                            }

                            // If the other side is SOURCE too, the pair is a split brain
                            // regardless of either state.
                            if (_rhs.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE)
                            {
                                if (!_states.errors[ErrorType.SplitBrain].Contains(_pair))
                                {
                                    log.DebugFormat("Adding Endpoint Pair to splitbrain list");
                                    _states.errors[ErrorType.SplitBrain].Add(_pair);
                                }
                                continue;
                            }
                        }

                        // None of the examined pairs had this endpoint's side in a state other
                        // than INACTIVE, so a half-pair of the endpoint alone stands for it.
                        // Contains uses Pair value equality, so the same endpoint is not added
                        // twice.
                        if (!atLeastOneSourceState)
                        {
                            Pair dummypair = new Pair(endpoint, null, "?");
                            if (!_states.errors[ErrorType.DanglingSource].Contains(dummypair))
                            {
                                log.DebugFormat("No matching targets found for this Source. Adding half-pair to dangling source list.");
                                _states.errors[ErrorType.DanglingSource].Add(dummypair);
                            }
                        }
                    }

                    if (endpoint.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.TARGET)
                    {
                        atLeastOneRole = true;
                        List<Pair> _all_mirrors = _shared_to_shared.Where(x => x.LooselyContains(endpoint)).ToList<Pair>();
                        
                        if (_all_mirrors.Count == 0)
                        {
                            // This case is only valid if there exists an additional node in this clique that has a Source role.
                            // Otherwise it's an invalid configuration and you should use SingleNode for the shared disk.
                            continue;
                        }
                        
                        bool atLeastOneTargetState = false;

                        foreach (Pair _pair in _all_mirrors)
                        {
                            log.DebugFormat("Examining pair - {0}", _pair.ToLogFriendlyString());
                            if (!_pair.Left.isVolReachable || !_pair.Right.isVolReachable)
                            {
                                log.DebugFormat("Not enough volume information. Skipping pair.");
                                continue;
                            }

                            Endpoint _rhs, _lhs;
                            // The names are reversed from the SOURCE branch: here _rhs is the side
                            // on this endpoint's server and _lhs is the other side.
                            if (_pair.Left.ServerName == endpoint.ServerName)
                            {
                                _rhs = _pair.Left;
                                _lhs = _pair.Right;
                            }
                            else
                            {
                                _rhs = _pair.Right;
                                _lhs = _pair.Left;
                            }

                            if (_rhs == null || _lhs == null)
                            {
                                if (!_states.errors[ErrorType.MissingMirror].Contains(_pair))
                                {
                                    log.WarnFormat("Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list.");
                                    _states.errors[ErrorType.MissingMirror].Add(_pair);
                                }
                                continue;
                            }
                            
                            // A target counts as served only when the other side is SOURCE and not
                            // INACTIVE; a target that is not INACTIVE without such a source
                            // becomes a dangling target. Unlike the SOURCE branch, no split-brain
                            // check runs here.
                            bool hasASource = (_lhs.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                                _lhs.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE);

                            if (_rhs.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE)
                            {
                                if (!hasASource)
                                {
                                    if (!_states.errors[ErrorType.DanglingTarget].Contains(_pair))
                                    {
                                        log.DebugFormat("Adding pair to the dangling target list.");
                                        _states.errors[ErrorType.DanglingTarget].Add(_pair);
                                    }
                                }
                                atLeastOneTargetState = true;
                            }
                        }
                        
                        if (!atLeastOneTargetState)
                        {
                            Pair dummypair = new Pair(endpoint, null, "?");
                            if (!_states.errors[ErrorType.DanglingTarget].Contains(dummypair))
                            {
                                log.DebugFormat("No matching Source for this Target. Adding half-pair to dangling target list.");
                                _states.errors[ErrorType.DanglingTarget].Add(dummypair);
                            }
                        }
                    }

                }
                // Fires only when no endpoint in the clique had SOURCE or TARGET and every
                // endpoint was reachable. Each endpoint is then reported separately as a
                // half-pair.
                if (!atLeastOneRole && roleStatesAreReliable)
                {
                    foreach (Endpoint endpoint in _clique)
                    {
                        Pair dummypair = new Pair(endpoint, null, "?");
                        if (!_states.errors[ErrorType.MissingMirror].Contains(dummypair))
                        {
                            log.DebugFormat("Shared disk has no Role. Adding half-pair to errors[ErrorType.MissingMirror] list.");
                            _states.errors[ErrorType.MissingMirror].Add(dummypair);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Files each pair under the state of every side that is SOURCE and not INACTIVE. A pair
        /// with two such sides is added twice, once per state, and a pair with none is not counted.
        /// The MirrorStateData constructor creates a list for every defined state, so the indexer
        /// finds a list for any defined state.
        /// </summary>
        private void _countStates(List<Pair> _in, MirrorStateData _states)
        {
            foreach (Pair _pair in _in)
            {
                foreach (Endpoint _endpoint in _pair)
                {
                    if (_endpoint.MirrorRole == DorneVik.Model.DataReplication.MirrorRole.SOURCE &&
                        _endpoint.MirrorState != DorneVik.Model.DataReplication.MirrorState.INACTIVE)
                    {
                        log.DebugFormat("Adding pair to State list for state '{0}'", _endpoint.MirrorState);
                        _states.mirroring_states[_endpoint.MirrorState].Add(_pair);
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the configuration error list with a fresh one, so a repeat call on the same
        /// MirrorStateData discards earlier entries instead of appending to them. A service failure
        /// is logged and rethrown.
        /// </summary>
        private void _findLocalConfigErrors(MirrorStateData _states)
        {
            _states.local_config_errors = new List<string>();

            try
            {
                foreach (string cf in svc.getConfigurationErrors("."))
                {
                    _states.local_config_errors.Add(cf);
                }

            }
            catch (Exception e)
            {
                log.Error(e);
                throw (e);
            }
        }

        /// <summary>
        /// Lighter path: gathers volume data and counts active sources by state, without checking
        /// for errors or reading configuration errors. Each call starts from an empty
        /// MirrorStateData, so down and missing lists from earlier calls are not reused.
        /// </summary>
        public Dictionary<DorneVik.Model.DataReplication.MirrorState, List<Pair>> getStateCounts(string system)
        {
            log.DebugFormat("Starting getStateCounts() for system {0}.", system);

            MirrorStateData states = new MirrorStateData();
            List<Pair> mirroring_relationships = _gatherVolData(system, states);

            _countStates(mirroring_relationships, states);

            return states.mirroring_states;
        }

        /// <summary>
        /// Runs the full path in a fixed order. _countStates and sortPairs must follow
        /// _gatherVolData, which fills in the roles, states and shared flags they read. An
        /// exception from host resolution, job retrieval or the configuration error lookup
        /// propagates, and no data is returned.
        /// </summary>
        public MirrorStateData parseJobsForStates(string system)
        {
            log.DebugFormat("Starting parseJobForStates() for system {0}.", system);

            MirrorStateData states = new MirrorStateData();

            List<Pair> mirroring_relationships = _gatherVolData(system, states);

            _countStates(mirroring_relationships, states);

            _EndpointCollections sorted_pairs = _EndpointCollections.sortPairs(mirroring_relationships);

            if (sorted_pairs.non_shared_and_mixed.Count > 0)
            {
                _parseNonSharedAndMixed(sorted_pairs.non_shared_and_mixed, states);
            }
            else
            {
                log.DebugFormat("No non-shared systems found. Skipping parsing non-shared states.");
            }

            if (sorted_pairs.shared_relationships.Count > 0)
            {
                // _determineSharedBuddies empties sorted_pairs.shared_relationships; only the
                // cliques and the shared_to_shared list are used after this call.
                List<List<Endpoint>> buddies = _determineSharedBuddies(sorted_pairs.shared_relationships);

                _parseShared(sorted_pairs.shared_to_shared, buddies, states);
            }
            else
            {
                log.DebugFormat("No shared-to-shared relationships found. Skipping parsing shared-to-shared disk states.");
            }

            _findLocalConfigErrors(states);

            return states;
        }

        /// <summary>
        /// Public entry for refreshing only the configuration errors on an existing
        /// MirrorStateData; the earlier list is replaced, not extended.
        /// </summary>
        public void FindLocalConfigErrors(MirrorStateData states)
        {
            _findLocalConfigErrors(states);
        }
    }
}
