/*
 * Creates a mirror of a source volume onto a target system through the service and writes the
 * service's numeric result to the pipeline. When parameters are bound, volume letters are
 * uppercased and the sync type is parsed into the MirrorType enum. The optional CreateFlags value
 * is passed on as MirrorCreateOptions.
 */
using System;
using System.Management.Automation;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;

namespace DKPwrShell
{
    [Cmdlet(VerbsCommon.New, "DataKeeperMirror")]
    public class NewMirror : Cmdlet
    {
        private string _SourceIP;
        /*
         * SourceIP - IP address of the Source DataKeeper system
         */
        [Parameter(Position = 0, Mandatory = true)]
        public string SourceIP
        {
            get { return _SourceIP; }
            set { _SourceIP = value; }
        }

        private string _SourceVolume;
        /*
         * SourceVolume - Letter of the Source volume for the mirror
         */
        [Parameter(Position = 1, Mandatory = true)]
        public string SourceVolume
        {
            get { return _SourceVolume; }
            // The whole value is uppercased, not cut to one character, so "e:" becomes "E:".
            set { _SourceVolume = value.ToUpper(); }
        }

        private string _TargetIP;
        /*
         * TargetIP - IP address of the Target DataKeeper system
         */
        [Parameter(Position = 2, Mandatory = true)]
        public string TargetIP
        {
            get { return _TargetIP; }
            set { _TargetIP = value; }
        }

        private string _TargetVolume = "";
        /*
         * Target volume letter for the mirror.
         */
        [Parameter(Position=3, Mandatory=true)]
        public string TargetVolume
        {
            get { return _TargetVolume; }
            set { _TargetVolume = value.ToUpper(); }
        }

        private MirrorType _SyncType;
        [Parameter(Position = 4, Mandatory = true)]
        public string SyncType
        {
            get { return _SyncType.ToString(); }
            // Parsed ignoring case, so a string that isn't a MirrorType name throws during
            // binding; the getter returns the enum name.
            set { _SyncType = (MirrorType)Enum.Parse(typeof(MirrorType), value, true); }
        }

        /// <summary>
        /// Stays 0 when the optional parameter is left out, and is cast straight to
        /// MirrorCreateOptions for the call.
        /// </summary>
        private uint _CreateFlags = 0;
        /*
         * CreateFlags - mirror creation options
         */
        [Parameter(Position = 5, Mandatory = false)]
        public uint CreateFlags
        {
            get { return _CreateFlags; }
            set { _CreateFlags = value; }
        }
        protected override void ProcessRecord()
        {
            SDRService service = new ClientLibrarySDRService(
                                     new ClientLibEmServicePrototypeFactory()
                                 );
            // An empty target letter falls back to the source letter, so the mirror uses the same
            // letter on both sides.
            if (_TargetVolume == "") _TargetVolume = _SourceVolume;
            // SourceIP is passed as both of the first two arguments.
            uint ret = service.createMirror(_SourceIP, _SourceIP, _TargetIP, _SourceVolume, _TargetVolume, _SyncType, (MirrorCreateOptions)_CreateFlags);
            WriteObject(ret);
        }
    }
}
