/*
 * TargetInfo is a read-only description of one mirror target: its system, volume, mirror state,
 * mirror type and a ResyncStatus, all set only through the six-argument constructor.
 */
using System.Text;

namespace DorneVik.Model.DataReplication
{
	public class TargetInfo: ModelObject
	{
        #region Private Fields
        private string targetSystem;
        private string targetVolume;
        private MirrorState mirrorState;
        private MirrorType mirrorType;
        private ResyncStatus resyncStatus;

        #endregion

        #region Constructors
        /// <summary>
        /// The short constructors leave both strings and resyncStatus null and the two enums at
        /// their zero value.
        /// </summary>
        public TargetInfo()
            : base() { }

        public TargetInfo(long id)
            : base(id) { }

        
        public TargetInfo( 
            long id,
			string targetSystem,
			string targetVolume, 
			MirrorState mirrorState, 
			MirrorType mirrorType, 
			ResyncStatus resyncStatus
        )
            : base(id)
        {
            this.targetVolume = targetVolume;
            this.targetSystem = targetSystem;
            this.mirrorState = mirrorState;
            this.mirrorType = mirrorType;
            // The ResyncStatus reference is stored as given, so this object shares the same status
            // object with the caller.
            this.resyncStatus = resyncStatus;
        }
        #endregion

        #region Public Properties

        public string TargetSystem
	{
			get{ return targetSystem; }
	}

		public string TargetVolume
	{
			get{ return targetVolume; }
	}

		public MirrorState MirrorState
	{
			get{ return mirrorState; }
	}

		public MirrorType MirrorType
	{
			get{ return mirrorType; }
	}

		public ResyncStatus ResyncStatus
	{
			get{ return resyncStatus; }
	}

        #endregion

        #region Public Methods

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("TargetInfo: ");
            sb.Append("targetSystem = ").Append(targetSystem).Append(", ");
            sb.Append("targetVolume = ").Append(targetVolume).Append(", ");
            sb.Append("mirrorState = ").Append(mirrorState).Append(", ");
            sb.Append("mirrorType = ").Append(mirrorType).Append(", ");
            // Nests ResyncStatus.ToString into this text; a null status appends nothing after
            // 'resyncStatus = '.
            sb.Append("resyncStatus = ").Append(resyncStatus);

            return sb.ToString();
        }

        #endregion
    }
}
