using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using System.Net;

namespace StatusParser {
	/// <summary>
	/// Builds per-pair health reports for the jobs of one system.
	/// </summary>
	public class StatusParser {

		/// <summary>
		/// Connection to the SDRService that we're interacting with for job/service information
		/// </summary>
		private SDRService svc;
		/// <summary>
		/// Logger for the StatusParser to use
		/// </summary>
		private ILog log;
		// Volume Indicates Shared Storage. Defined in DataKeeper code as DK_VOLUME_SHARED.
		private const UInt32 DK_VOLUME_SHARED_FLAG = 0x00000100;
		// Volume Under Wsfc Protection. Defined in DataKeeper code as DK_VOLUME_WSFC.
		private const UInt32 DK_VOLUME_WSFC_FLAG = 0x00000080;

		/// <summary>
		/// Simple constructor that takes in the two references passed in as arguments.
		/// Will throw exceptions if any arguments are passed in as null.
		/// </summary>
		/// <param name="in_svc">Connection to the SDRService</param>
		/// <param name="in_log">Logger we can use for our logging</param>
		public StatusParser( SDRService in_svc, ILog in_log ) {
			// The logger is checked first because the null check on the service logs through it.
			if( in_log == null ) {
				throw new ArgumentNullException( "in_log" );
			} else {
				log = in_log;
			}
			log.InfoFormat( "Instantiating StatusParser" );

			if( in_svc == null ) {
				log.ErrorFormat( "in_svc was passed in null!" );
				throw new ArgumentNullException( "in_svc" );
			} else {
				svc = in_svc;
			}
		}

		#region Private sub-methods

		/// <summary>
		/// Returns a boolean based on whether the volume passed in is protected as a shared volume or not
		/// </summary>
		private bool _isShared( VolumeInfo _vol ) {
			// A volume counts as shared when the shared bit is set in its attribute mask, whatever
			// other bits are present.
			if( ( _vol.Attributes & DK_VOLUME_SHARED_FLAG ) != 0 ) {
				log.DebugFormat( "Setting shared flag to true." );
				return true;

			} else {
				log.DebugFormat( "Setting shared flag to false." );
				return false;
			}
		}

		/// <summary>
		/// Returns a boolean based on whether the volume passed in is protected as a WSFC volume or not
		/// </summary>
		private bool _isWSFCProtected( VolumeInfo _vol ) {
			// Same test as the shared check, on the WSFC bit instead.
			if( ( _vol.Attributes & DK_VOLUME_WSFC_FLAG ) != 0 ) {
				log.DebugFormat( "Setting WSFC flag to true." );
				return true;

			} else {
				log.DebugFormat( "Setting WSFC flag to false." );
				return false;
			}
		}

		/// <summary>
		/// Finds Job Data for the given system,
		/// and creates a collection of Pairs from the Jobs for it.
		/// </summary>
		private List<Pair> _gatherVolData( string system, MirrorStateData _states ) {
			// Returns one Pair per endpoint pair of every volume in every job. Unreachable
			// endpoints are still included, tagged with isVolReachable false, so later steps can
			// tell missing data from a healthy state.
			log.DebugFormat( "Starting _gatherVolData() for system {0}.", system );
			List<Pair> _mirrors = new List<Pair>();

			// Just in case, find out what this system is referred to by then sub-jobs
			var my_hostname = Dns.GetHostEntry( system ).HostName;

			// Get a list of jobs for this system.
			List<Job> my_jobs = null;
			try {
				my_jobs = svc.retrieveJobs( my_hostname );

			} catch( Exception ex ) {
				log.Error( ex );
				throw ex;
			}

			// Cache volume info per system as it gets fetched
			var volume_cache = new Dictionary<string, List<VolumeInfo>>();

			// Go through the jobs list
			for( int job_counter = 0; job_counter < my_jobs.Count; job_counter++ ) {
				// The three nested loops can yield the same server and volume more than once. The
				// per-server volume cache means each server is asked for its volume list at most
				// once per call.
				Job _subjob = my_jobs[ job_counter ];

				// Go through the volume list
				for( int volume_counter = 0; volume_counter < _subjob.Volumes.Count; volume_counter++ ) {
					JobVolume _volume = _subjob.Volumes[ volume_counter ];

					// Go through the endpoint list for the volume
					for( int endpoint_counter = 0; endpoint_counter < _volume.Endpoints.Count; endpoint_counter++ ) {

						// This dictionary is recreated for every endpoint pair, so it only finds
						// repeats within a single pair, for example both ends on the same server
						// and path.
						Dictionary<string, VolumeInfo> already_counted = new Dictionary<string, VolumeInfo>();
						VolumeInfo this_volume_info = null;
						TargetInfo this_target_info = null;

						// The Left and Right of a pair are filled in below by mutating each
						// Endpoint in place, so the returned pairs carry roles, states and flags.
						Pair this_endpoint_pair = Pair._convertEndpointPair( _volume.Endpoints[ endpoint_counter ] );

						log.DebugFormat( "Examining Endpoint pair: {0}", this_endpoint_pair.ToString() );

						foreach( Endpoint endpoint in this_endpoint_pair ) {

							// Need to contact the system to get information about this pair.
							// If we can't get the info, try to be accurate about the _states we're marking it as
							// then move on to the next iteration immediately.


							string candidate_rep = $"{endpoint.ServerName}-{endpoint.VolumePath}";

							// Servers already judged down, and volumes already judged missing, are
							// skipped before any network call, so a dead server costs one timeout
							// per call rather than one per endpoint.
							if( _states.down_servers.Contains( endpoint.ServerName ) ) {
								// This server is already known to be down
								log.DebugFormat( "Server '{0}' in server_down list. Skipping it.", endpoint.ServerName );
								endpoint.isVolReachable = false;
								continue;
							}

							if( _states.missing_volumes.Where(x => x.isSameVolume( endpoint )).FirstOrDefault() != null ) {
								// This volume is already known to be missing
								log.DebugFormat( "Endpoint '{0}' in missing_volumes list. Skipping it.", endpoint.ToLogFriendlyString() );
								endpoint.isVolReachable = false;
								continue;
							}

							if( already_counted.ContainsKey( candidate_rep ) ) {
								// We've previously processed this server: just grab its record in preparation for processing
								this_volume_info = already_counted[candidate_rep];
								log.DebugFormat( "Found matching left endpoint:\t{0}", this_volume_info.ToString() );

							} else {
								// Haven't encountered this endpoint yet: need to ask the API for data

								// Check up on any possibly-offline systems here
								try {
									// Only a successful fetch is cached. If getVolumeList throws,
									// nothing is stored and the server is not queried again in
									// this call, because it goes onto down_servers or
									// missing_volumes.
									if( !volume_cache.Keys.Contains( endpoint.ServerName ) ) {
										volume_cache.Add( endpoint.ServerName, svc.getVolumeList( endpoint.ServerName ) );
									}
									this_volume_info = volume_cache[endpoint.ServerName].Where(
										x => x.VolumeRoot.Equals( endpoint.VolumePath )
									).FirstOrDefault();

									// The volume is absent from a server that did answer. The
									// endpoint is marked unreachable without being added to
									// missing_volumes, so a later endpoint on the same volume
									// repeats this lookup from the cache.
									if( this_volume_info == null ) {
										log.WarnFormat( "Received null VolumeInfo for Volume '{0}' on system '{1}'.", endpoint.VolumePath, endpoint.ServerName );
										endpoint.isVolReachable = false;
										continue;
									}

								} catch( Exception ex ) {
									// Clearly we can't reach this one at all. Report it and skip it.
									log.WarnFormat( "Error getting VolumeInfo for Volume '{0}' on system '{1}'. Error: {2}",
										endpoint.VolumePath, endpoint.ServerName, ex
									);
									endpoint.isVolReachable = false;

									// A second probe tells the failure modes apart. If the service
									// answers, the volume is recorded as missing. If the service
									// call also throws, the whole server is recorded as down.
									try {
										// Is the DataKeeper Service alive? If yes, assume missing volume. If no, assume service down.
										var info = svc.getServiceInfo( endpoint.ServerName );
										_states.missing_volumes.Add( endpoint );
										log.DebugFormat( "Successfully contacted service. Assuming a missing volume." );

									} catch( Exception secondary_ex ) {
										// If we run into an exception here, we know the primary IP didn't ping.
										// This suggests that the system has died altogether.
										_states.down_servers.Add( endpoint.ServerName );
										log.WarnFormat( "Error contacting service for on system '{0}'. Error: {1}",
											endpoint.ServerName, secondary_ex
										);
									}

									continue;
								}
								// Only reached when the volume was found, so the value stored here
								// is never null.
								already_counted[candidate_rep] = this_volume_info;

								// Tag the endpoint as being reachable, since we got this far
								endpoint.isVolReachable = true;
							}

							// Use the information to retrieve Volume state
							endpoint.MirrorRole = this_volume_info.MirrorRole;

							// Retrieve protection flags
							endpoint.isShared = _isShared( this_volume_info );
							endpoint.isWSFCProtected = _isWSFCProtected( this_volume_info );

							// Find this volume's counterpart
							var other_endpoint = this_endpoint_pair.GetOtherOne( endpoint );
							// Role and flags are already set on the endpoint at this point. Only
							// the mirror state is left unset when the pair has no second end.
							if( other_endpoint == null ) {
								log.WarnFormat( "No other Endpoint found in Pair. Job may be corrupted." );
								continue;
							}

							// If we've got this far, we've got a volume to find info for.
							// Go through its target list and find this job's info.
							// If the target list is empty or missing the background job for this volume, leave the state as it was.
							this_target_info = this_volume_info.TargetList.Where(
								t => t.TargetSystem == other_endpoint.Address
							).FirstOrDefault();

							// MirrorState is left unchanged when no target matches the other end's
							// Address. This also covers an empty TargetList.
							if( this_target_info != null ) {
								endpoint.MirrorState = this_target_info.MirrorState;
							}
							log.DebugFormat( "Endpoint for '{0}', volume '{1}', now has Mirror Role '{2}' and State '{3}'",
								endpoint.ServerName, endpoint.VolumePath, endpoint.MirrorRole, endpoint.MirrorState
							);
						} // Endpoint pair

						// Current endpoint complete, move it into the local mirrors pile
						_mirrors.Add( this_endpoint_pair );

					} // Endpoint
				} // Volume
			} // Job

			return _mirrors;
		}

		/// <summary>
		/// Quick method to search for which volumes match up with which,
		/// based on whether they contain a particular endpoint.
		/// </summary>
		private List<Pair> _searchPairsforVolumes( List<Pair> search_keys, List<Pair> search_domain ) {

			log.DebugFormat( "Starting _searchPairsforVolumes()" );
			// Go through the list of "in" pairs, find any mention of either of these in the "found" list
			List<Pair> found_pairs = new List<Pair>();

			// An empty domain returns an empty list. The caller's do-loop then stops.
			if( search_domain.Count == 0 ) {
				// Exit early
				return found_pairs;
			}

			// The same domain pair can be added more than once here, once for each key endpoint it
			// loosely contains. The caller's Remove only takes out one occurrence per call, and
			// the next round searches only what remains.
			foreach( Pair key in search_keys ) {
				log.DebugFormat( "Examining Key Pair - {0}", key.ToString() );
				foreach( Endpoint key_endpt in key ) {
					foreach( Pair other in search_domain ) {
						log.DebugFormat( "Examining Domain Pair - {0}", other.ToString() );
						if( other.LooselyContains( key_endpt ) ) {
							log.DebugFormat( "Adding Pair - {0}", other.ToLogFriendlyString() );
							found_pairs.Add( other );
						}
					}
				}
			}

			return found_pairs;
		}

		/// <summary>
		/// Steps through the pairs to establish shared-to-shared cliques.
		/// Generally indicates that multiple nodes are attached to a single storage source,
		/// and is only valid in certain circumstances involving WSFC and LK4Win recovery kits.
		/// </summary>
		private List<List<Endpoint>> _determineSharedBuddies( List<Pair> relationships ) {
			log.DebugFormat( "Starting _determineSharedBuddies()" );
			// Container for our lists of Endpoints
			List<List<Endpoint>> _buddies = new List<List<Endpoint>>();

			// Groups pairs into connected components, where pairs are linked when they loosely
			// share an endpoint. Example: A-B, C-D and B-C form one clique {A,B,C,D}. This empties
			// the caller's list, which is endpoints.shared_relationships.
			while( relationships.Count > 0 ) {

				// Pull out the first cluster. Local container.
				List<Pair> _first_buddies = new List<Pair>();
				log.DebugFormat( "Creating new clique chain starting with pair - {0}", relationships[ 0 ].ToLogFriendlyString() );
				_first_buddies.Add( relationships[ 0 ] );
				relationships.RemoveAt( 0 );

				// Occasionally, a duplicate pair will be reported. Our algorithm accounts for this.
				List<Pair> _found_pairs;
				// Repeats until no remaining pair touches the chain, so chains of any length get
				// merged.
				do {
					_found_pairs = _searchPairsforVolumes( _first_buddies, relationships );

					// Add the buddies we found, and remove them from the incoming list.
					foreach( Pair found_pair in _found_pairs ) {
						log.DebugFormat( "Adding new link - {0}", found_pair.ToLogFriendlyString() );
						_first_buddies.Add( found_pair );
						relationships.Remove( found_pair );
					}

				} while( _found_pairs.Count > 0 );

				// Convert first buddies into a single clique
				List<Endpoint> _clique = new List<Endpoint>();
				log.DebugFormat( "Creating new clique from chain" );
				foreach( Pair _pair in _first_buddies ) {
					foreach( Endpoint endpoint in _pair ) {
						// List.Contains uses Endpoint equality, so duplicates are removed only as
						// far as Endpoint defines Equals.
						if( !_clique.Contains( endpoint ) ) {
							log.DebugFormat( "Adding endpoint to clique - {0}", endpoint.ToLogFriendlyString() );
							_clique.Add( endpoint );
						}
					}
				}
				_buddies.Add( _clique );

			}

			return _buddies;
		}

		/// <summary>
		/// Goes through the pairs, determines where endpoints are in relation to each other,
		/// and tags them as appropriate.
		/// </summary>
		private void _parseNonSharedAndMixed( List<Pair> _mirrors, MirrorStateData _states ) {
			log.DebugFormat( "Starting _parseNonSharedAndMixed()" );

			foreach( Pair pair in _mirrors ) {
				log.DebugFormat( "Examining Pair - {0}", pair.ToString() );

				// Both-sides check for missing secondary mirror
				if( pair.Left.MirrorRole == MirrorRole.None && pair.Left.isShared == false
						&& pair.Right.MirrorRole == MirrorRole.None && pair.Right.isShared == false ) {
					if( pair.Left.isVolReachable || pair.Right.isVolReachable ) {
						if( !_states.errors[ErrorType.MissingMirror].Contains( pair ) ) {
							log.DebugFormat( "Adding Endpoint Pair to errors[ErrorType.MissingMirror] list" );
							_states.errors[ErrorType.MissingMirror].Add( pair );
						}
					}
				}

				// Both-sides check for subs missing once
				if( !pair.Left.isVolReachable || !pair.Right.isVolReachable ) {
					log.DebugFormat( "Not enough volume information. Skipping pair." );
					continue;
				}

				// Both-sides check for source-source
				if( pair.Left.MirrorRole == MirrorRole.Source && pair.Right.MirrorRole == MirrorRole.Source ) {
					if( !_states.errors[ErrorType.SplitBrain].Contains( pair ) ) {
						log.DebugFormat( "Adding Endpoint Pair to splitbrain list" );
						_states.errors[ErrorType.SplitBrain].Add( pair );
					}
				}

				// Per-endpoint check for dangling hosts
				foreach( Endpoint endpoint in pair ) {
					Endpoint other = pair.GetOtherOne( endpoint );

					// Both ends were just dereferenced for isVolReachable, so neither can be null
					// here. This branch cannot fire for a pair that got this far.
					if( endpoint == null || other == null ) {
						// CHECK FOR MISSING subEnd.END
						// A job with less than 2 ends is not valid and usually indicates a manual edit of the config file.
						if( !_states.errors[ErrorType.MissingMirror].Contains( pair ) ) {
							log.WarnFormat( "Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list." );
							_states.errors[ErrorType.MissingMirror].Add( pair );
						}
						continue;
					}

					// CHECK FOR DANGLING SOURCE
					if( endpoint.MirrorRole == MirrorRole.Source && endpoint.MirrorState != MirrorState.None ) {
						// The following conditions indicates a Dangling source
						//     (!Other Host has a Target) OR
						//     (!Other Host Bitmap is available to sync from)
						if( other.MirrorRole != MirrorRole.Target || other.MirrorState == MirrorState.None ) {

							// Certain less-severe conditions show up as dangling sources even when they aren't.
							//     Otherend role: SOURCE
							// If the pair had already been tagged as a SplitBrain, don't mark it as a Dangling Source
							if( other.MirrorRole != MirrorRole.Source ) {
								if( !_states.errors[ErrorType.DanglingSource].Contains( pair ) ) {
									log.DebugFormat( "Adding Endpoint Pair to dangling source list" );
									_states.errors[ErrorType.DanglingSource].Add( pair );
								}
							}
						}
					}

					// CHECK FOR DANGLING TARGET
					if( endpoint.MirrorRole == MirrorRole.Target && endpoint.MirrorState != MirrorState.None ) {
						// The following conditions indicates a Dangling target
						//     (!Other Host has a Source) OR
						//     (!Other Host Bitmap is available to sync to)
						if( other.MirrorRole != MirrorRole.Source || other.MirrorState == MirrorState.None ) {

							if( !_states.errors[ErrorType.DanglingTarget].Contains( pair ) ) {
								log.DebugFormat( "Adding Endpoint Pair to dangling target list" );
								_states.errors[ErrorType.DanglingTarget].Add( pair );
							}
						}
					}

				} // Endpoint for

			} // Pair for

		}

		/// <summary>
		/// Goes through the shared cliques and shared-to-shared pairs, determines where endpoints are in relation to each other,
		/// and tags them as appropriate. In the case of shared cliques, this means tagging entire cliques at once,
		/// rather than individual endpoints.
		/// </summary>
		private void _parseShared( List<Pair> _shared_to_shared, List<List<Endpoint>> _cliques, MirrorStateData _states ) {
			log.DebugFormat( "Starting _parseShared()" );

			// Works on whole cliques. Role checks use only the shared_to_shared pairs that contain
			// the endpoint. Cliques come from the SyncType "D" relationships.
			foreach( List<Endpoint> _clique in _cliques ) {
				bool _has_a_role = false;
				bool _is_complete = true;

				foreach( Endpoint endpoint in _clique ) {
					log.DebugFormat( "Examining endpoint - {0}", endpoint.ToLogFriendlyString() );

					// Start by determining completeness
					if( !endpoint.isVolReachable ) {
						// We already know it's incomplete.
						log.DebugFormat( "Volume is unreachable, ignoring missing roles amongst the clique." );
						_is_complete = false;
					}

					// Build a Pairs list to pass into the actual detection loop
					if( endpoint.MirrorRole == MirrorRole.Source ) {
						_has_a_role = true;

						// Get a list of pairs that contain this source
						List<Pair> _source_to_target_sets = _shared_to_shared.Where( x => x.LooselyContains( endpoint ) ).ToList();
						// The continue skips the Target block for this endpoint. That has no
						// effect, because a Source is never also a Target.
						if( _source_to_target_sets.Count == 0 ) {
							// A source with no target is actually fine. Don't bother processing it.
							continue;
						}

						bool connected_to_target = false;

						foreach( Pair source_pair in _source_to_target_sets ) {
							log.DebugFormat( "Examining pair - {0}", source_pair.ToLogFriendlyString() );

							if( !source_pair.Left.isVolReachable || !source_pair.Right.isVolReachable ) {
								log.DebugFormat( "Not enough volume information. Skipping pair." );
								continue;
							}

							Endpoint thisone = null;
							Endpoint otherend = null;
							if( source_pair.Left.ServerName == endpoint.ServerName ) {
								thisone = source_pair.Left;
								otherend = source_pair.Right;
							} else {
								thisone = source_pair.Right;
								otherend = source_pair.Left;
							}

							if( thisone == null || otherend == null ) {
								// CHECK FOR MISSING subEnd.END
								// A job with less than 2 ends is not valid and usually indicates a manual edit of the config file.
								if( !_states.errors[ErrorType.MissingMirror].Contains( source_pair ) ) {
									log.WarnFormat( "Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list." );
									_states.errors[ErrorType.MissingMirror].Add( source_pair );
								}
								continue;
							}

							// The following conditions indicates a Dangling source
							//     (!Other Host has a Target) OR
							//     (!Other Host Bitmap is available to sync from)
							if( thisone.MirrorState != MirrorState.None ) {
								if( otherend.MirrorRole != MirrorRole.Target || otherend.MirrorState == MirrorState.None ) {
									if( !_states.errors[ErrorType.DanglingSource].Contains( source_pair ) ) {
										log.DebugFormat( "Adding pair to the dangling source list." );
										_states.errors[ErrorType.DanglingSource].Add( source_pair );
									}
								}
								// This counts as a connection whenever this end has a mirror
								// state, even if the other end was just found dangling. A
								// half-pair is added below only when no pair had a state at all.
								connected_to_target = true;
							}

							// The following conditions indicates a Splitbrain
							//     (All shared disks are sources?
							if( otherend.MirrorRole == MirrorRole.Source ) {
								if( !_states.errors[ErrorType.SplitBrain].Contains( source_pair ) ) {
									log.DebugFormat( "Adding Endpoint Pair to splitbrain list" );
									_states.errors[ErrorType.SplitBrain].Add( source_pair );
								}
							}
						}

						// Add a Dangling Source if there's no matching targets/bitmaps
						if( !connected_to_target ) {
							// A half-pair with a null Right and SyncType "?". The Contains check
							// on it depends on how Pair defines equality.
							Pair single_pair = new Pair( endpoint, null, "?" );
							if( !_states.errors[ErrorType.DanglingSource].Contains( single_pair ) ) {
								log.DebugFormat( "No matching targets found for this Source. Adding half-pair to dangling source list." );
								_states.errors[ErrorType.DanglingSource].Add( single_pair );
							}
						}
					}

					if( endpoint.MirrorRole == MirrorRole.Target ) {
						_has_a_role = true;

						// All of the dangling target algorithm fits in here.
						List<Pair> _target_to_source_sets = _shared_to_shared.Where( x => x.LooselyContains( endpoint ) ).ToList();
						if( _target_to_source_sets.Count == 0 ) {
							// A target with no sources is actually fine. Don't bother processing it.
							continue;
						}

						bool connected_to_source = false;

						foreach( Pair target_pair in _target_to_source_sets ) {
							log.DebugFormat( "Examining pair - {0}", target_pair.ToLogFriendlyString() );

							if( !target_pair.Left.isVolReachable || !target_pair.Right.isVolReachable ) {
								log.DebugFormat( "Not enough volume information. Skipping pair." );
								continue;
							}

							Endpoint thisone = null;
							Endpoint otherend = null;
							if( target_pair.Left.ServerName == endpoint.ServerName ) {
								thisone = target_pair.Left;
								otherend = target_pair.Right;
							} else {
								thisone = target_pair.Right;
								otherend = target_pair.Left;
							}

							if( thisone == null || otherend == null ) {
								// CHECK FOR MISSING subEnd.END
								// A job with less than 2 ends is not valid and usually indicates a manual edit of the config file.
								if( !_states.errors[ErrorType.MissingMirror].Contains( target_pair ) ) {
									log.WarnFormat( "Pair contains an empty Endpoint. Job may be malformed. Adding to down errors[ErrorType.MissingMirror] list." );
									_states.errors[ErrorType.MissingMirror].Add( target_pair );
								}
								continue;
							}

							// The following conditions indicates a Dangling target
							//     (!Other Host has a Source) OR
							//     (!Other Host Bitmap is available to sync to)
							if( thisone.MirrorState != MirrorState.None ) {
								if( otherend.MirrorRole != MirrorRole.Source || otherend.MirrorState == MirrorState.None ) {
									if( !_states.errors[ErrorType.DanglingTarget].Contains( target_pair ) ) {
										log.DebugFormat( "Adding pair to the dangling target list." );
										_states.errors[ErrorType.DanglingTarget].Add( target_pair );
									}
								}
								connected_to_source = true;
							}
						}

						// Add a Dangling Target if there's no matching sources/bitmaps
						if( !connected_to_source ) {
							Pair single_pair = new Pair( endpoint, null, "?" );
							if( !_states.errors[ErrorType.DanglingTarget].Contains( single_pair ) ) {
								log.DebugFormat( "No matching Source for this Target. Adding half-pair to dangling target list." );
								_states.errors[ErrorType.DanglingTarget].Add( single_pair );
							}
						}
					}

				} // FINISH: endpoints in clique

				// Check for volumes that contain no roles AND reached out ok -- that's a missing mirror
				if( !_has_a_role && _is_complete ) {
					foreach( Endpoint endpoint in _clique ) {
						Pair single_pair = new Pair( endpoint, null, "?" );
						if( !_states.errors[ErrorType.MissingMirror].Contains( single_pair ) ) {
							log.DebugFormat( "Shared disk has no Role. Adding half-pair to errors[ErrorType.MissingMirror] list." );
							_states.errors[ErrorType.MissingMirror].Add( single_pair );
						}
					}
				}
			}
		}

		/// <summary>
		/// Goes through the "In" list, and tags the relevant Endpoints that are in a
		/// mirroring state, sorting them by mirroring status.
		/// </summary>
		private void _countStates( List<Pair> _in, MirrorStateData _states ) {
			// A pair is added once for each of its endpoints that is an active Source. A
			// SplitBrain pair with both ends in the same state is therefore listed twice under
			// that state.
			foreach( Pair pair in _in ) {
				foreach( Endpoint endpoint in pair ) {
					// Only count sources that are in a mirroring state
					if( endpoint.MirrorRole == MirrorRole.Source && endpoint.MirrorState != MirrorState.None ) {
						log.DebugFormat( "Adding pair to State list for state '{0}'", endpoint.MirrorState );
						_states.mirroring_states[endpoint.MirrorState].Add( pair );
					}
				}
			}
		}

		/// <summary>
		/// Retrieves the configuration errors reported by the local system's service
		/// and stores them in the state data.
		/// </summary>
		/// <param name="_states">State data that receives the configuration errors</param>
		private void _findLocalConfigErrors( MirrorStateData _states ) {
			// Always replaces any earlier list. The "." argument asks the service for errors on
			// the local system, not on the system being parsed.
			_states.local_config_errors = new List<string>();
			try {
				foreach( string error in svc.getConfigurationErrors( "." ) ) {
					_states.local_config_errors.Add( error );
				}
			} catch( Exception ex ) {
				log.Error( ex );
				throw ex;
			}
		}
		#endregion

		#region Public API

		/// <summary>
		/// Given a call from an unspecified source, this method will eventually
		/// return a map of specially-allocated mirror job details.
		/// </summary>
		/// <param name="system">System whose jobs are examined</param>
		public Dictionary<MirrorState, List<Pair>> getStateCounts( string system ) {
			log.DebugFormat( "Starting getStateCounts() for system {0}.", system );

			// Launch the method to calculate the dataset
			MirrorStateData _states = new MirrorStateData();
			List<Pair> _mirrors = _gatherVolData( system, _states );
			_countStates( _mirrors, _states );

			// Pass the map back to the caller
			return _states.mirroring_states;
		}

		/// <summary>
		/// Entry point for splitting apart jobs in order to interpret them
		/// into detailed error conditions.
		/// </summary>
		/// <param name="system">System whose jobs are examined</param>
		public MirrorStateData parseJobsForStates( string system ) {
			log.DebugFormat( "Starting parseJobForStates() for system {0}.", system );

			// Launch the method to calculate the dataset
			MirrorStateData _states = new MirrorStateData();
			// Gathering and counting run first, because both parse steps rely on the endpoint
			// fields filled in while gathering.
			List<Pair> _mirrors = _gatherVolData( system, _states );
			_countStates( _mirrors, _states );

			// For local use only: organize all pairs into shared/non-shared states
			var endpoints = _EndpointCollections.sortPairs( _mirrors );

			// Launch the lower-level methods to mark the pairs as needed
			if( endpoints.non_shared_and_mixed.Count > 0 ) {
				_parseNonSharedAndMixed( endpoints.non_shared_and_mixed, _states );
			} else {
				log.DebugFormat( "No non-shared systems found. Skipping parsing non-shared states." );
			}

			if( endpoints.shared_relationships.Count > 0 ) {
				// All shared shared-relationships need to go through decoding
				var _buddies = _determineSharedBuddies( endpoints.shared_relationships );
				_parseShared( endpoints.shared_to_shared, _buddies, _states );
			} else {
				log.DebugFormat( "No shared-to-shared relationships found. Skipping parsing shared-to-shared disk states." );
			}

			// Run a configuration check on the connecting system
			_findLocalConfigErrors( _states );

			// Pass the map back to the caller
			return _states;
		}

		/// <summary>
		/// Public entry point into the local configuration checker.
		/// Looks at the instance that's getting called, and passes itself over as the system to check.
		/// </summary>
		/// <param name="states">State data that receives the configuration errors</param>
		public void FindLocalConfigErrors( MirrorStateData states ) {
			_findLocalConfigErrors( states );
		}

		#endregion

		/// <summary>
		/// Internal class that organizes pairs by their state and volume characteristics.
		/// </summary>
		private class _EndpointCollections {
			public List<Pair> shared_to_shared;
			public List<Pair> non_shared_and_mixed;
			public List<Pair> shared_relationships;

			public _EndpointCollections() {
				shared_to_shared = new List<Pair>();
				non_shared_and_mixed = new List<Pair>();
				shared_relationships = new List<Pair>();
			}

			/// <summary>
			/// Internal-use-only method to segregate pairs into shared/unshared based off their volume characteristics.
			/// </summary>
			public static _EndpointCollections sortPairs( List<Pair> _in ) {
				_EndpointCollections output = new _EndpointCollections();

				foreach( Pair _pair in _in ) {
					// SyncType "D" takes precedence, so a "D" pair is placed only in
					// shared_relationships, even when both ends are shared.
					if( _pair.SyncType == "D" ) {
						output.shared_relationships.Add( _pair );

					} else if( _pair.Left.isShared && _pair.Right.isShared ) {
						output.shared_to_shared.Add( _pair );

					} else {
						output.non_shared_and_mixed.Add( _pair );
					}

				} // Pair for

				return output;
			}
		}
	}

	/// <summary>
	/// Enumeration that indicates the type of error a pair contains.
	/// </summary>
	public enum ErrorType {
		/// <summary>
		/// MAX follows the last real value. With Invalid at -1, the real values run from 0 up to
		/// MAX minus one.
		/// </summary>
		Invalid = -1,
		SplitBrain,
		DanglingSource,
		DanglingTarget,
		MissingMirror,
		MAX
	}
}
