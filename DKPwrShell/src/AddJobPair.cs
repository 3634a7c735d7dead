/*
 * Appends one mirrored volume pair to an existing replication job. The job is fetched from the
 * first node by its ID, a new volume entry built from the node, address and volume parameters is
 * added to its volume list, and the whole job is sent back to that node and written to the
 * pipeline. The fetch has to come before the update so that the volumes the job already holds are
 * sent back with the new one.
 */
using System;
using System.Management.Automation;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using System.Collections.Generic;

namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.Add, "DataKeeperJobPair")]
    public class AddJobPair : Cmdlet
    {
        private string _JobID;
        [Parameter(Position = 0, Mandatory = true)]
        public string JobID
        {
            get { return _JobID; }
            set { _JobID = value; }
        }

        private string _Node1Name;
        [Parameter(Position = 1, Mandatory = true)]
        public string Node1Name
        {
            get { return _Node1Name; }
            set { _Node1Name = value; }
        }
        private string _Node1IP;
        [Parameter(Position = 2, Mandatory = true)]
        public string Node1IP
        {
            get { return _Node1IP; }
            set { _Node1IP = value; }
        }
        private string _Node1Volume;
        [Parameter(Position = 3, Mandatory = true)]
        public string Node1Volume
        {
            get { return _Node1Volume; }
            set { _Node1Volume = value; }
        }
        private string _Node2Name;
        [Parameter(Position = 4, Mandatory = true)]
        public string Node2Name
        {
            get { return _Node2Name; }
            set { _Node2Name = value; }
        }
        private string _Node2IP;
        [Parameter(Position = 5, Mandatory = true)]
        public string Node2IP
        {
            get { return _Node2IP; }
            set { _Node2IP = value; }
        }
        private string _Node2Volume;
        [Parameter(Position = 6, Mandatory = true)]
        public string Node2Volume
        {
            get { return _Node2Volume; }
            set { _Node2Volume = value; }
        }

        private string _SyncType;
        [Parameter(Position = 7, Mandatory = true)]
        public string SyncType
        {
            get { return _SyncType; }
            set
            {
                // Enum.Parse with ignoreCase accepts any casing of a MirrorType name and throws
                // ArgumentException for anything else, so a bad value fails while parameters are
                // bound.
                _SyncType = ((MirrorType)Enum.Parse(typeof(MirrorType), value, true)).ToString();
                // Only the first character of the enum name is kept, uppercased, as the one-letter
                // sync code the endpoint pair stores.
                _SyncType = _SyncType[0].ToString().ToUpper();
            }
        }

        protected override void ProcessRecord()
        {
            // A new service client is built on every ProcessRecord call, so once per pipeline
            // input.
            SDRService sdrService;
            sdrService = new ClientLibrarySDRService(
                         new ClientLibEmServicePrototypeFactory());
            DorneVik.Model.DataReplication.Job job = sdrService.retrieveJob(_Node1Name, _JobID);

            EndpointPair EP = new EndpointPair();
            EP.LeftServerName = _Node1Name;
            EP.LeftAddress = _Node1IP;
            EP.LeftVolumePath = _Node1Volume;
            EP.RightServerName = _Node2Name;
            EP.RightAddress = _Node2IP;
            EP.RightVolumePath = _Node2Volume;
            EP.SyncType = _SyncType;
            // The new volume carries exactly one endpoint pair, linking Node1's volume to Node2's.
            JobVolume jv = new JobVolume(0, new List<EndpointPair>() { EP });
            job.Volumes.Add(jv);

            sdrService.updateJob(_Node1Name, job);
            WriteObject(job);
        }
    }
}
