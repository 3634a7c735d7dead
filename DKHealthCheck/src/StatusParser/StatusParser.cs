/*
 * Turns the job list from a replication service into a MirrorStateData report for one host.
 * parseJobsForStates fetches every job and keeps the replication jobs whose source machine equals
 * the host string. It then fills the report in a fixed order: it pairs mirrors into split-brain or
 * dangling-source entries, collects unreachable volumes and servers across all jobs, and checks
 * the paging-file location. Every list except errors is created inside those steps, so a report is
 * complete only after parseJobsForStates returns. The pairing step also rewrites machine names on
 * the job objects it holds.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Text.RegularExpressions;
using DorneVik.DAO.DataReplication;
using SwcFile=DorneVik.DAO.DataReplication.SwcFile;
using Arguments = DorneVik.DAO.DataReplication.SDRService.JobInfo.Arguments;
using JobInfo = DorneVik.DAO.DataReplication.SDRService.JobInfo;
using LogFriendly = DorneVik.DAO.DataReplication.SDRService.LogFriendly;

using log4net;
using log4net.Config;

namespace StatusParser
{
    //Poor man's std::pair
    public class Pair
    {
        public JobInfo Left;
        public JobInfo Right;
        
        /// <summary>
        /// Right is null for single-job entries such as dangling sources, and only Left is printed
        /// then. Left must be set, or FriendlyString throws.
        /// </summary>
        public String ToLogFriendlyString()
        {
            if(Right == null) 
                return Left.FriendlyString;
            else
                return String.Format("{0} - {1}",Left.FriendlyString,Right.FriendlyString);
        }
    }

    /// <summary>
    /// The constructor loop creates lists only from SplitBrain up to, but not including, MAX. A new
    /// error type must sit before MAX to get a list, and Invalid never gets one.
    /// </summary>
    public enum ErrorType 
    {
        Invalid = -1,
        SplitBrain = 0,
        DanglingSource = 1,
        DanglingTarget = 2,
        MissingMirror = 3,
        MAX = 4
    };


    public class MirrorStateData
    {
        public MirrorStateData()
        {
            // Only errors is created here. The other lists stay null until parseJobsForStates
            // assigns them.
            errors = new Dictionary<ErrorType, List<Pair>>();
           
            for (ErrorType i = ErrorType.SplitBrain; i < ErrorType.MAX; i++)
            {
                errors[i] = new List<Pair>();
            }         
        }
        
        public Dictionary<ErrorType, List<Pair>> errors;             //Collection of errors by type
        public List<JobInfo> mirrors;           //List of all mirrors

        public List<Endpoint> missing_volumes;  //List of all missing_volumes
        public List<String>   down_servers;     //List of all servers which could not be contacted
        public List<String> local_config_errors; //list of low level issues detected when parsing local configuration.  Like pagefile is on mirrored volumne.

        
        
    }


    public class StatusParser
    {
        /*
         * Assumptions :
         *    - This module is accessed only using the parseJobsForStates() method.
         *    - Instances of this class are NOT thread safe 
         *           [eg: creating 2 sets of states by calling detectMirrorStates() and requesting the job_list 
         *                multiple times for each job id will have unexpected results.
         * 
         */

        public StatusParser(SDRService serviceDr, ILog log)
        {
            parser = serviceDr;
            this.log = log;
        }

        public MirrorStateData 
            parseJobsForStates(String host)
        {
            MirrorStateData data = new MirrorStateData();

            data.mirrors = new List<JobInfo>();

            List<SwcFile> alljobs = new List<SwcFile>();

            log.InfoFormat("Requesting job list from {0}", host);
            // The service fills the list passed in rather than returning a new one.
            parser.getJobList(host, alljobs);
            log.InfoFormat("Job list request from {0} complete.", host);

            for (int i = 0; i < alljobs.Count; i++)
            {
                // Jobs from other sources are dropped from the mirror list, but all jobs still go
                // to the missing-volume check.
                if (alljobs[i].isReplicationJob() &&
                    alljobs[i].SourceMachine == host)
                {
                    data.mirrors.Add(alljobs[i]);
                }

            }

            log.InfoFormat("Received {0} mirrors.", data.mirrors.Count);

            log.DebugFormat("Determining {0} mirror states.", data.mirrors.Count);
            _determineMirrorStates(data);
            log.DebugFormat("Determined {0} mirrors.", data.mirrors.Count);

            log.DebugFormat("Listing all missing volumes.");
            _getMissingVolumesAndDownServers(alljobs, data);
            log.DebugFormat("Found {0} missing volumes  and {1} servers cannot be connected to.", data.missing_volumes.Count,data.down_servers.Count);

            log.DebugFormat("Listing all Local config file errors.");
            _getLocalConfigErrors(data);
            log.DebugFormat("Found {0} local config errors.", data.local_config_errors.Count);
            

            return data;
        }


        private void 
            _determineMirrorStates(MirrorStateData data)
        {
            // Each mirror is compared with every mirror, itself included. After the first match
            // for mirror i, the remaining j values are skipped by matchFound. This step adds only
            // to the SplitBrain and DanglingSource lists.
            for (int i = 0; i < data.mirrors.Count; i++)
            {
                bool matchFound = false;

                for (int j = 0; j < data.mirrors.Count; j++)
                {                                     
                    const string sw             = "SW_";

                    // Replace with a count of 1 removes only the first "SW_", wherever it occurs.
                    // For example, "SW_NODE1" becomes "NODE1", and "A_SW_B" becomes "A_B".
                    Regex rgx = new Regex(sw);
                    // Only the first target of each job is used, and a job with no targets throws
                    // here.
                    String target_without_sw = rgx.Replace(data.mirrors[j].TargetMachines[0].Machine, "", 1);                    
                    String source_without_sw = rgx.Replace(data.mirrors[i].SourceMachine, "", 1);

                    if (false == matchFound)
                    {
                        String source_without_ip = data.mirrors[i].SourceVolume;
                        
                        Pair pair = new Pair();

                        //eg host IP/path <=> target_ip/path
                        if( source_without_ip == data.mirrors[j].TargetMachines[0].Volume &&
                            data.mirrors[i].TargetMachines[0].Machine == data.mirrors[j].SourceMachine)
                        {
                            pair.Left = data.mirrors[i];
                            pair.Right = data.mirrors[j];
                            data.errors[ErrorType.SplitBrain].Add(pair);
                            matchFound = true; //we found a mirrored host
                        }
                        //eg host IP/path <=> target + /path
                        else if( source_without_sw == data.mirrors[j].TargetMachines[0].Volume &&
                                target_without_sw == data.mirrors[i].SourceVolume)
                        {
                            pair.Left = data.mirrors[i];
                            pair.Right = data.mirrors[j];

                            data.errors[ErrorType.SplitBrain].Add(pair);
                            matchFound = true; //we found a mirrored host
                        }
                    }
                }

                // A mirror with no partner becomes a dangling source with a null Right.
                if (false == matchFound)
                {
                    Pair pair = new Pair();
                    pair.Left = data.mirrors[i];
                    pair.Right = null;

                    data.errors[ErrorType.DanglingSource].Add(pair);
                }

            }

            // Prefixes are stripped only after every pair has been compared, so each comparison
            // sees the names as they came.
            for (int i = 0; i < data.mirrors.Count; i++)
            {
                data.mirrors[i].SourceMachine = _removeIPPrefix(data.mirrors[i].SourceMachine);
                data.mirrors[i].TargetMachines[0].Machine = _removeIPPrefix(data.mirrors[i].TargetMachines[0].Machine);
            }
        }

        private void
            _getMissingVolumesAndDownServers(List<SwcFile> alljobs, MirrorStateData data)
        {

            // Both lists are replaced on every call, so results from an earlier call are not
            // carried over.
            data.missing_volumes = new List<Endpoint>();
            data.down_servers = new List<String>();

            for (int j = 0; j < alljobs.Count; j++)
            {
                if (alljobs[j].SourcePingable == false)
                {
                    data.missing_volumes.Add(alljobs[j].SourceEP);
                }

                // Only the first target of each job is checked for reachability.
                if (alljobs[j].TargetMachines[0].Pingable == false )
                {
                    data.missing_volumes.Add(alljobs[j].TargetMachines[0].EP);
                }
            }
                        
            // Down servers are taken from the first job alone, using its local reachability flags
            // for the source and for every target. With no jobs, the list stays empty.
            if (alljobs.Count > 0)
            {
                SwcFile tmp = alljobs[0];

                if (tmp.LocalSourcePingable == false)
                {
                    data.down_servers.Add(tmp.SourceEP.IP);
                }

                for (int j = 0; j < tmp.TargetMachines.Count; j++)
                {
                    // The Contains check keeps a target IP from being added twice, including one
                    // that equals the source IP added above.
                    if (tmp.TargetMachines[j].LocalPingable == false && false == data.down_servers.Contains(tmp.TargetMachines[j].EP.IP))
                        data.down_servers.Add(tmp.TargetMachines[j].EP.IP);
                }
            }

        }

        private void
            _getLocalConfigErrors(MirrorStateData data)
        {
            data.local_config_errors = new List<String>();

            //Verify pagefile is not on mm enabled volume
            log.DebugFormat("Verifying Pagefile is not on mm enabled volume.");
            // The mirror check runs only when isPageFileEnabled returns true.
            if (parser.isPageFileEnabled())
            {
                for (int i = 0; i < data.mirrors.Count; i++)
                {
                    // The location is fetched again on each pass and compared to the volume as an
                    // exact string.
                    if (data.mirrors[i].SourceVolume == parser.getPageFileLocation())
                    {
                        // The three strings are one message split across three list entries, and
                        // the display prints each on its own line. The break adds the message at
                        // most once, however many mirrors match.
                        data.local_config_errors.Add("One or more mirrors has the paging file located on it, which can ");
                        data.local_config_errors.Add("cause great instability and performance problems when that mirror is resynchronizing. ");
                        data.local_config_errors.Add("Service Alert 956559192 outlines the proper configuration for both Windows Server 2012 and Windows Server 2008.");
                        break;
                    }
                }
            }
        }

        private String
            _removeIPPrefix(String machine)
        {
            int firstOccurance = machine.IndexOf("-");
            // A dash at index 0 does not count, so "-NODE" and names without a dash are returned
            // unchanged.
            if (firstOccurance > 0)
            {
                return machine.Substring(firstOccurance + 1);
            }
            else
            {
                return machine;
            }

        }


        ILog log;
        /// <summary>
        /// Both fields are set only by the constructor.
        /// </summary>
        SDRService parser;
    }
}
