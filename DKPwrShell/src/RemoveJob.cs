/*
 * Empties a replication job of all its volume pairs. The job is fetched by ID from the given node,
 * its volume list is cleared, and the job is written back to that node and to the pipeline.
 */
using System.Management.Automation;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using System.Collections.Generic;


namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.Remove, "DataKeeperJob")]
    public class RemoveJob : Cmdlet
    {
        private string _JobID;
        [Parameter(Position = 0, Mandatory = true)]
        public string JobID
        {
            get { return _JobID; }
            set { _JobID = value; }
        }

        private string _Node;
        [Parameter(Position = 1, Mandatory = true)]
        public string Node
        {
            get { return _Node; }
            set { _Node = value; }
        }
        protected override void ProcessRecord()
        {
            SDRService sdrService;
            sdrService = new ClientLibrarySDRService(
                         new ClientLibEmServicePrototypeFactory());
            DorneVik.Model.DataReplication.Job job = sdrService.retrieveJob(_Node, _JobID);
            // The job record itself is kept; only its volume list is sent back empty.
            job.Volumes.Clear();
            sdrService.updateJob(Node, job);
            WriteObject(job);
        }
    }
}
