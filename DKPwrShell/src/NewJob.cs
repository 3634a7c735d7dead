/*
 * Creates a new replication job holding a single volume pair between two nodes and registers it
 * through the service at Node1's address. The volume-letter and sync-type setters check their
 * values while parameters are bound and stop the command with an InvalidArgument error when they
 * don't match. ProcessRecord therefore only sees normalized values: uppercase letters and a
 * one-letter sync code. The created job object is then written to the pipeline.
 */
using System;
using System.Management.Automation;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using System.Management.Automation.Runspaces;
using System.Management.Automation.Provider;
using System.Text.RegularExpressions;
using System.Collections.Generic;

namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.New, "DataKeeperJob")]
    public class NewJob : Cmdlet
    {
		private string _JobName;
		[Parameter(Position = 0, Mandatory = true)]
		public string JobName
		{
			get { return _JobName; }
			set { _JobName = value; }
		}

        private string _JobDescription = "";
        /// <summary>
        /// AllowEmptyString lets this mandatory description be passed as "", the same value the
        /// field starts with.
        /// </summary>
        [Parameter(Position = 1, Mandatory = true),
        AllowEmptyString]
        public string JobDescription
        {
            get { return _JobDescription; }
            set { _JobDescription = value; }
        }

        private string _Node1Name;
        [Parameter(Position = 2, Mandatory = true)]
        public string Node1Name
        {
            get { return _Node1Name; }
            set { _Node1Name = value; }
        }

        private string _Node1IP;
        [Parameter(Position = 3, Mandatory = true)]
        public string Node1IP
        {
            get { return _Node1IP; }
            set { _Node1IP = value; }
        }

        private string _Node1Volume;
        [Parameter(Position = 4, Mandatory = true)]
        public string Node1Volume
        {
            get { return _Node1Volume; }
            set
            {
                // The pattern needs exactly one character from the class, so "e" becomes "E" while
                // "E:" or "EF" is rejected.
                Regex re = new Regex(@"^[a-z|A-Z]{1}$");
                if (re.Match(value).Success)
                {
                    _Node1Volume = value.ToUpper();
                }
                else
                    ThrowTerminatingError(new ErrorRecord(new ParameterBindingException("-Node1Volume (" + value + ") must be a single volume letter"), null, ErrorCategory.InvalidArgument, null));
                    
            }
        }

        private string _Node2Name;
        [Parameter(Position = 5, Mandatory = true)]
        public string Node2Name
        {
            get { return _Node2Name; }
            set { _Node2Name = value; }
        }
        private string _Node2IP;
        [Parameter(Position = 6, Mandatory = true)]
        public string Node2IP
        {
            get { return _Node2IP; }
            set { _Node2IP = value; }
        }

        private string _Node2Volume;
        [Parameter(Position = 7, Mandatory = true)]
        public string Node2Volume
        {
            get { return _Node2Volume; }
            set
            {
                // Same one-character check and uppercasing as Node1Volume.
                Regex re = new Regex(@"^[a-z|A-Z]{1}$");
                if (re.Match(value).Success)
                {
                    _Node2Volume = value.ToUpper();
                }
                else
                    ThrowTerminatingError(new ErrorRecord(new ParameterBindingException("-Node2Volume (" + value + ") must be a single volume letter"), null, ErrorCategory.InvalidArgument, null));
            }
        }

        private string _SyncType;
        [Parameter(Position = 8, Mandatory = true)]
        public string SyncType
        {
            get { return _SyncType; }
            set
            {
                // Anchored and case-insensitive, so "ASYNC" matches but "async2" does not.
                Regex re = new Regex(@"^(sync|async|disk)$", RegexOptions.IgnoreCase);
                if (re.Match(value).Success)
                {
                    // Stores the first letter uppercased: "sync" gives "S", "async" gives "A" and
                    // "disk" gives "D".
                    _SyncType = value.Substring(0, 1).ToUpper();
                }
                else
                    ThrowTerminatingError(new ErrorRecord(new ParameterBindingException("-SyncType (" + value + ") must be one of the following: Sync, Async, or Disk"), null, ErrorCategory.InvalidArgument, null));
            }
        }

        protected override void ProcessRecord()
        {
            DorneVik.DAO.DataReplication.SDRService sdrService;
            // A new service client is created on each ProcessRecord call.
            sdrService = new ClientLibrarySDRService(
                         new DorneVik.DAO.Impl.DataReplication.ClientLibEmServicePrototypeFactory());

            EndpointPair EP = new EndpointPair();
            EP.LeftServerName = _Node1Name;
            EP.LeftAddress = _Node1IP;
            EP.LeftVolumePath = _Node1Volume;
            EP.RightServerName = _Node2Name;
            EP.RightAddress = _Node2IP;
            EP.RightVolumePath = _Node2Volume;
            EP.SyncType = _SyncType;
            JobVolume jv = new JobVolume(0, new List<EndpointPair>() { EP });
            // The job wraps the single volume built above, so it starts with exactly one pair.
            DorneVik.Model.DataReplication.Job job = new DorneVik.Model.DataReplication.Job(3, "-new-", _JobName, _JobDescription, new List<JobVolume>() { jv });

            // The job is sent to Node1's IP address rather than to Node1Name.
            sdrService.addJob(_Node1IP, job);

            WriteObject(job);
        }
    }
}
