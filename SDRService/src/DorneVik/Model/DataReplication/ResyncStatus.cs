/*
 * ResyncStatus is a read-only record of one resync's progress: its phase, pass number, block
 * counters, start time and last time, all set only through its constructors. The time getters
 * convert the stored values to local time, while ToString prints them as stored.
 */
using System;
using System.Text;

namespace DorneVik.Model.DataReplication
{
    public class ResyncStatus : ModelObject
    {
        #region Private Fields
        private ResyncPhase resyncPhase;
        private ulong pass;
        private ulong totalBlocks;
        private ulong dirtyBlocks;
        private ulong currentBlock;
        private ulong newWrites;
        private DateTime resyncStartTime;
        private DateTime lastResyncTime;
        #endregion

        #region Constructors
        /// <summary>
        /// The parameterless and id-only constructors leave every counter at 0 and both times at
        /// DateTime.MinValue.
        /// </summary>
        public ResyncStatus()
            : base() { }

        public ResyncStatus(long id)
            : base(id) { }

        public ResyncStatus(
            long id,
            ResyncPhase resyncPhase,
            ulong pass,
		    ulong totalBlocks,
		    ulong dirtyBlocks,
		    ulong currentBlock,
		    ulong newWrites,
		    DateTime resyncStartTime,
		    DateTime lastResyncTime
        )
            : base(id)
        {
            this.resyncPhase = resyncPhase;
            this.pass = pass;
            this.totalBlocks = totalBlocks;
            this.dirtyBlocks = dirtyBlocks;
            this.currentBlock = currentBlock;
            this.newWrites = newWrites;
            this.resyncStartTime = resyncStartTime;
            this.lastResyncTime = lastResyncTime;
        }

        public ResyncStatus(
            long id,
            ResyncPhase resyncPhase,
            ulong pass,
		    ulong totalBlocks,
		    ulong dirtyBlocks,
		    ulong currentBlock,
		    ulong newWrites
        )
            : base(id)
        {
            this.resyncPhase = resyncPhase;
            this.pass = pass;
            this.totalBlocks = totalBlocks;
            this.dirtyBlocks = dirtyBlocks;
            this.currentBlock = currentBlock;
            this.newWrites = newWrites;
            // Both times are stamped from DateTime.Now, whose Kind is Local, so the getters return
            // them unchanged; the two calls may differ by a few ticks.
            this.resyncStartTime = DateTime.Now;
            this.lastResyncTime = DateTime.Now;


        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Every property has only a getter, so recording further progress takes a new ResyncStatus
        /// object.
        /// </summary>
        public ResyncPhase ResyncPhase
	{
			get{ return resyncPhase; }
	}

		public ulong Pass
	{
			get{ return pass; }
	}

		public ulong TotalBlocks
	{
			get{ return totalBlocks; }
	}

		public ulong DirtyBlocks
	{
			get{ return dirtyBlocks; }
	}

		public ulong CurrentBlock
	{
			get{ return currentBlock; }
	}

		public ulong NewWrites
	{
			get{ return newWrites; }
	}

		public DateTime ResyncStartTime
	{
			// TimeZone.ToLocalTime returns a Local value unchanged and converts Utc and
			// Unspecified values as if they were UTC, so a time passed in without a Kind is
			// shifted by the local offset.
			get{ return TimeZone.CurrentTimeZone.ToLocalTime(resyncStartTime); }
	}

		public DateTime LastResyncTime
	{
			get{ return TimeZone.CurrentTimeZone.ToLocalTime(lastResyncTime); }
        }

        #endregion

        #region Public Methods

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("ResyncStatus: ");
            sb.Append("resyncPhase = ").Append(resyncPhase).Append(", ");
            sb.Append("pass = ").Append(pass).Append(", ");
            sb.Append("totalBlocks = ").Append(totalBlocks).Append(", ");
            sb.Append("dirtyBlocks = ").Append(dirtyBlocks).Append(", ");
            sb.Append("currentBlock = ").Append(currentBlock).Append(", ");
            sb.Append("newWrites = ").Append(newWrites).Append(", ");
            // Shows the raw stored times, not the converted values the getters return.
            sb.Append("resyncStartTime = ").Append(resyncStartTime).Append(", ");
            sb.Append("lastResyncTime = ").Append(lastResyncTime);

            return sb.ToString();
        }

        #endregion
    }
}
