/*
 * Deletes the mirror of one source volume through the service and writes the service's numeric
 * result to the pipeline.
 */
using System.Management.Automation;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using System.Management;
using System.Management.Automation.Host;

namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.Remove, "DataKeeperMirror")]
    public class RemoveMirror : Cmdlet
    {
        private string _Source;
        /// <summary>
        /// Source - IP address of the source DataKeeper server
        /// </summary>
        [Parameter(Position = 0, Mandatory = true)]
        public string Source
        {
            get { return _Source; }
            set { _Source = value; }
        }

        private string _Volume;
        /// <summary>
        /// Volume - Source volume letter for the mirror
        /// </summary>
        [Parameter(Position = 1, Mandatory = true)]
        public string Volume
        {
            get { return _Volume; }
            // The letter is passed through unchanged, without uppercasing or trimming.
            set { _Volume = value; }
        }

        /// <summary>
        /// Optional; when it is left out, the empty string is passed to deleteMirror as the target.
        /// </summary>
        private string _Target = "";
        /// <summary>
        /// Target - Name/IP address of target DataKeeper server
        /// </summary>
        [Parameter(Position = 2, Mandatory = false)]
        public string Target
        {
            get { return _Target; }
            set { _Target = value; }
        }
        protected override void ProcessRecord()
        {
            // A new service client is made for each ProcessRecord call.
            SDRService service = new ClientLibrarySDRService(
                                     new ClientLibEmServicePrototypeFactory()
                                 );
            // Source, volume and target go to deleteMirror in that order, and its uint return is
            // output as is.
            uint ret = service.deleteMirror(_Source, _Volume, _Target);
            WriteObject(ret);
        }
    }
}
