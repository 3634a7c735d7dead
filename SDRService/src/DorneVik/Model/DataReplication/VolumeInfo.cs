/*
 * VolumeInfo describes one volume: its root, role, label, filesystem, size, attributes, signature,
 * a last-modified time and a list of TargetInfo entries for its mirror targets. The three full
 * constructors differ in how the signature, the time and the target list are supplied. Only
 * Signature can be changed afterwards. The LastModified getter converts to local time, while
 * ToString prints the stored time and renders every target through TargetInfo.ToString.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace DorneVik.Model.DataReplication
{
    public class VolumeInfo : ModelObject
    {
        #region Private Fields
        private string volumeRoot;
        private DateTime lastModified;
        private MirrorRole mirrorRole;
        private string label;
        private string filesystem;
        private ulong size;
        private int targetCount;
        private uint attributes;
        private string signature;
        private List<TargetInfo> targetList;

        #endregion

        #region Constructors
        /// <summary>
        /// The parameterless and id-only constructors leave the strings and targetList null, the
        /// numbers at 0 and lastModified at DateTime.MinValue.
        /// </summary>
        public VolumeInfo()
            : base() { }

        public VolumeInfo(long id)
            : base(id) { }

        /// <summary>
        /// This constructor does not include the signature.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="volumeRoot"></param>
        /// <param name="lastModified"></param>
        /// <param name="mirrorRole"></param>
        /// <param name="label"></param>
        /// <param name="filesystem"></param>
        /// <param name="size"></param>
        /// <param name="targetCount"></param>
        /// <param name="otherAttributes"></param>
        /// <param name="targetList"></param>
        public VolumeInfo(
            long id,
		    string volumeRoot,
		    DateTime lastModified,
		    MirrorRole mirrorRole,
		    string label,
		    string filesystem,
		    ulong size,
		    int targetCount,
		    uint otherAttributes,
		    List<TargetInfo> targetList
        )
            : base(id)
        {
            this.volumeRoot = volumeRoot;
            this.lastModified = lastModified;
            this.mirrorRole = mirrorRole;
            this.label = label;
            this.filesystem = filesystem;
            this.size = size;
            // targetCount is stored as given and is never checked against or derived from
            // targetList, so the two values can disagree.
            this.targetCount = targetCount;
            this.attributes = otherAttributes;
            // The list is kept by reference, so later changes by the caller show through
            // TargetList.
            this.targetList = targetList;
            // Signature starts as "" here rather than null; ToString prints nothing for either,
            // but code that tests for null will see the difference.
            this.signature = "";
        }

        /// <summary>
        /// This constructor includes the volume signature.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="volumeRoot"></param>
        /// <param name="lastModified"></param>
        /// <param name="mirrorRole"></param>
        /// <param name="label"></param>
        /// <param name="filesystem"></param>
        /// <param name="size"></param>
        /// <param name="targetCount"></param>
        /// <param name="otherAttributes"></param>
        /// <param name="signature"></param>
        /// <param name="targetList"></param>
        public VolumeInfo(
            long id,
            string volumeRoot,
            DateTime lastModified,
            MirrorRole mirrorRole,
            string label,
            string filesystem,
            ulong size,
            int targetCount,
            uint otherAttributes,
            string signature,
            List<TargetInfo> targetList
        )
            : base(id)
        {
            this.volumeRoot = volumeRoot;
            this.lastModified = lastModified;
            this.mirrorRole = mirrorRole;
            this.label = label;
            this.filesystem = filesystem;
            this.size = size;
            this.targetCount = targetCount;
            this.attributes = otherAttributes;
            this.targetList = targetList;
            // Here the signature is taken as given, null included.
            this.signature = signature;
        }

        /// <summary>
        /// This constructor creates a VolumeInfo instance whose target list only
        /// contains the specified TargetInfo instance. The lastModified value is
        /// set to the current time.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="volumeRoot"></param>
        /// <param name="mirrorRole"></param>
        /// <param name="label"></param>
        /// <param name="filesystem"></param>
        /// <param name="size"></param>
        /// <param name="targetCount"></param>
        /// <param name="otherAttributes"></param>
        /// <param name="targetInfo"></param>
        public VolumeInfo(
            long id,
            string volumeRoot,
            MirrorRole mirrorRole,
            string label,
            string filesystem,
            ulong size,
            int targetCount,
            uint otherAttributes,
            TargetInfo targetInfo
        )
            : base(id)
        {
            this.volumeRoot = volumeRoot;
            // DateTime.Now has Kind Local, so the LastModified getter returns it unchanged.
            this.lastModified = DateTime.Now;
            this.mirrorRole = mirrorRole;
            this.label = label;
            this.filesystem = filesystem;
            this.size = size;
            this.targetCount = targetCount;
            this.attributes = otherAttributes;
            // A fresh one-element list is built, so targetList is never null here. If targetInfo
            // is null, the list holds a single null entry, and targetCount is still taken from the
            // argument.
            List<TargetInfo> multi = new List<TargetInfo>();
            multi.Add(targetInfo);
            // signature is not assigned in this constructor, so it stays null until the Signature
            // setter runs.
            targetList = multi;
        }
        #endregion

        #region Public Properties

        public string VolumeRoot
	    {
            get { return volumeRoot; }
	    }

		public DateTime LastModified
	    {
            // Values with Kind Utc or Unspecified are shifted by the local offset, since
            // TimeZone.ToLocalTime treats Unspecified as UTC; Local values pass through unchanged.
            get { return TimeZone.CurrentTimeZone.ToLocalTime(lastModified); }
	    }

		public MirrorRole MirrorRole
	    {
            get { return mirrorRole; }
	    }

		public string Label
	    {
            get { return label; }
	    }

		public string Filesystem
	    {
            get { return filesystem; }
	    }

		public ulong Size
	    {
            get { return size; }
	    }

		public int TargetCount
	    {
            get { return targetCount; }
	    }

		public uint Attributes
	    {
            get { return attributes; }
	    }

        /// <summary>
        /// Returns the live list, not a copy, so callers can add or remove targets.
        /// </summary>
        public List<TargetInfo> TargetList
        {
            get { return targetList; }
        }

        public string Signature
        {
            get { return signature; }
            set { signature = value; }
        }

        #endregion

        #region Public Methods

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("VolumeInfo: ");
            sb.Append("volumeRoot = ").Append(volumeRoot).Append(", ");
            // Prints lastModified as stored, without the local-time conversion the getter applies.
            sb.Append("lastModified = ").Append(lastModified).Append(", ");
            sb.Append("mirrorRole = ").Append(mirrorRole).Append(", ");
            sb.Append("label = ").Append(label).Append(", ");
            sb.Append("filesystem = ").Append(filesystem).Append(", ");
            sb.Append("size = ").Append(size).Append(", ");
            sb.Append("targetCount = ").Append(targetCount).Append(", ");
            sb.Append("attributes = ").Append(attributes).Append(", ");
            sb.Append("signature = ").Append(signature).Append(", ");
            sb.Append("targetList = [");
            // A null targetList still prints 'targetList = []'; each entry is followed by ', ',
            // the last one included.
            if (targetList != null)
            {
                foreach (TargetInfo t in targetList)
                {
                    // A null entry, possible through the single-target constructor, appends
                    // nothing before its separator.
                    sb.Append(t).Append(", ");
                }
            }
            sb.Append("]");

            return sb.ToString();
        }

        #endregion
    }
}
