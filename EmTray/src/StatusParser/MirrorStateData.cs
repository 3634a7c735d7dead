using System;
using System.Collections.Generic;

namespace StatusParser
{
    /*
     * Public object to house raw data gathered by a call to parseJobsForStates() on the StatusParser object.
     * 
     * Upon creation, this type's instance variables are instantiated as blank collections, with one
     * list per mirror state and one list per error type.
     */
    public class MirrorStateData
    {
        /// <summary>
        /// Both fields are instance lists, so each new MirrorStateData starts with nothing marked
        /// down or missing; _gatherVolData reads and fills them while it walks the jobs.
        /// </summary>
        public List<string> down_servers;
        public List<Endpoint> missing_volumes;
        public List<string> local_config_errors;
        public Dictionary<DorneVik.Model.DataReplication.MirrorState, List<Pair>> mirroring_states;
        public Dictionary<ErrorType, List<Pair>> errors;

        
                public MirrorStateData() 
        {
            this.down_servers = new List<string>();
            this.missing_volumes = new List<Endpoint>();
            this.local_config_errors = new List<string>();
            this.mirroring_states = new Dictionary<DorneVik.Model.DataReplication.MirrorState, List<Pair>>();
            // A list is made for every enum value up front, so callers can index mirroring_states
            // and errors by any key without a missing-key exception.
            foreach (DorneVik.Model.DataReplication.MirrorState t in Enum.GetValues(typeof(DorneVik.Model.DataReplication.MirrorState)))
            {
                this.mirroring_states[t] = new List<Pair>();
            }
            this.errors = new Dictionary<ErrorType, List<Pair>>();
            foreach (ErrorType t in Enum.GetValues(typeof(ErrorType)))
            {
                this.errors[t] = new List<Pair>();
            }
        }
    }
}
