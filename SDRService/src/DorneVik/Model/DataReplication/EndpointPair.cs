/*
 * Holds the two ends of a replication pair as flat per-side fields plus a sync type, with a copy
 * constructor, plain accessors and two text renderings. Equality and hashing read only each side's
 * server name, address and volume path, plus the sync type. Both lowercase every value and also
 * accept a match with the sides swapped. GetHashCode sums one hash per side, so swapping sides
 * leaves it unchanged, which keeps it consistent with Equals for dictionaries and LINQ set
 * operations. Because EndpointPair is a struct, each assignment or argument passing copies all
 * fields, and a setter changes only the copy it is called on.
 */
using System;
using System.Text;
using log4net;

namespace DorneVik.Model.DataReplication
{
    /// <summary>
    /// This class is a light-weight representation of an Endpoint network
    /// entity (see Design Document for more details); essentially, the class
    /// is a collection of data that represents both ends of a replication pair.
    /// The structure of this class is "flatter" than the Endpoint-based
    /// notation used in the XML marshal/unmarshal code. Also, the data categorized
    /// as "immutable" state (as defined in the Design Document) is treated
    /// as immutable in this class. Data categorized as "mutable" state may be
    /// treated as immutable or mutable depending on how useful that characteristic
    /// is on a case-by-care basis.
    /// </summary>
    public struct EndpointPair
    {
        // Immutable state properties

        private string leftServerName;

        /// <summary>
        /// Together with leftServerName and leftVolumePath, this is one of the three left-side
        /// fields that Equals and GetHashCode compare; the other left-side fields ride along
        /// without affecting equality.
        /// </summary>
        private string leftAddress;

        private string leftVolumePath;

        private MirrorRole leftMirrorRole;

        private MirrorState leftMirrorState;

        private string leftVolumeLabel;

        private string leftVolumeFilesystem;

        private ulong leftVolumeSize;

        private string rightServerName;
        
        private string rightVolumePath;

        private string rightAddress;

        private MirrorRole rightMirrorRole;

        private MirrorState rightMirrorState;

        private string rightVolumeLabel;

        private string rightVolumeFilesystem;

        private ulong rightVolumeSize;


        // Mutable state properties

        private string syncType;

        /// <summary>
        /// Fields that were not in the schema for version 1.0
        /// </summary>
        private string leftVolumeSignature;

        /// <summary>
        /// Stays at DateTime.MinValue until set; neither ToString nor Equals reads it, so it is
        /// seen only through its property.
        /// </summary>
        private DateTime leftVolumeLastModified;

        private uint leftVolumeAttributes;

        private string rightVolumeSignature;

        private DateTime rightVolumeLastModified;

        private uint rightVolumeAttributes;

        /// <summary>
        /// Fields added for version 2.0
        /// </summary>
        private string leftRemoteAddress;

        /// <summary>
        /// The four remote fields and the two snapshot fields are printed by ToString but take no
        /// part in equality or hashing.
        /// </summary>
        private string leftRemoteVolume;

        private string rightRemoteAddress;

        private string rightRemoteVolume;

        private string leftSnapshotLocation;

        private string rightSnapshotLocation;

        /// <summary>
        /// Static, so one logger is shared by all instances and the copy constructor does not touch
        /// it.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(JobVolume));

        /// <summary>
        /// Copy constructor for convenience
        /// </summary>
        /// <param name="template">Instance of EndpointPair to use as a copy
        /// template</param>
        public EndpointPair (EndpointPair template)
        {
            // Assigns each of the 29 instance fields from the template. A field added to the
            // struct must also be assigned here for the copy to carry it. Strings are shared by
            // reference, and since strings cannot change, the two copies stay independent.
            this.leftServerName = template.leftServerName;
            this.leftAddress = template.leftAddress;
            this.leftVolumePath = template.leftVolumePath;
            this.leftMirrorRole = template.leftMirrorRole;
            this.leftMirrorState = template.leftMirrorState;
            this.leftVolumeLabel = template.leftVolumeLabel;
            this.leftVolumeFilesystem = template.leftVolumeFilesystem;
            this.leftVolumeSize = template.leftVolumeSize;
            this.leftVolumeSignature = template.leftVolumeSignature;
            this.leftVolumeLastModified = template.leftVolumeLastModified;
            this.leftVolumeAttributes = template.leftVolumeAttributes;
            this.rightServerName = template.rightServerName;
            this.rightVolumePath = template.rightVolumePath;
            this.rightAddress = template.rightAddress;
            this.rightMirrorRole = template.rightMirrorRole;
            this.rightMirrorState = template.rightMirrorState;
            this.rightVolumeLabel = template.rightVolumeLabel;
            this.rightVolumeFilesystem = template.rightVolumeFilesystem;
            this.rightVolumeSize = template.rightVolumeSize;
            this.rightVolumeSignature = template.rightVolumeSignature;
            this.rightVolumeLastModified = template.rightVolumeLastModified;
            this.rightVolumeAttributes = template.rightVolumeAttributes;
            this.syncType = template.syncType;
            this.leftRemoteAddress = template.leftRemoteAddress;
            this.leftRemoteVolume = template.leftRemoteVolume;
            this.rightRemoteAddress = template.rightRemoteAddress;
            this.rightRemoteVolume = template.rightRemoteVolume;
            this.leftSnapshotLocation = template.leftSnapshotLocation;
            this.rightSnapshotLocation = template.rightSnapshotLocation;
        }

        /// <summary>
        /// Setters act on the variable they are called through: an EndpointPair read from a
        /// List&lt;EndpointPair&gt; is a copy, so after changing it the caller must store it back
        /// into the list.
        /// </summary>
        public string LeftServerName
        {
            get { return leftServerName; }
            set { leftServerName = value; }
        }

        public string LeftAddress
        {
            get { return leftAddress; }
            set { leftAddress = value; }
        }

        public string LeftVolumePath
        {
            get { return leftVolumePath; }
            set { leftVolumePath = value; }
        }

        public string RightServerName
        {
            get { return rightServerName; }
            set { rightServerName = value; }
        }

        public string RightAddress
        {
            get { return rightAddress; }
            set { rightAddress = value; }
        }

        public string RightVolumePath
        {
            get { return rightVolumePath; }
            set { rightVolumePath = value; }
        }

        public string SyncType
        {
            get { return syncType; }
            set { syncType = value; }
        }

        public MirrorRole LeftMirrorRole
        {
            get { return leftMirrorRole; }
            set { leftMirrorRole = value; }
        }

        public MirrorState LeftMirrorState
        {
            get { return leftMirrorState; }
            set { leftMirrorState = value; }
        }

        public string LeftVolumeLabel
        {
            get { return leftVolumeLabel; }
            set { leftVolumeLabel = value; }
        }

        public string LeftVolumeFilesystem
        {
            get { return leftVolumeFilesystem; }
            set { leftVolumeFilesystem = value; }
        }

        public ulong LeftVolumeSize
        {
            get { return leftVolumeSize; }
            set { leftVolumeSize = value; }
        }

        public MirrorRole RightMirrorRole
        {
            get { return rightMirrorRole; }
            set { rightMirrorRole = value; }
        }

        public MirrorState RightMirrorState
        {
            get { return rightMirrorState; }
            set { rightMirrorState = value; }
        }

        public string RightVolumeLabel
        {
            get { return rightVolumeLabel; }
            set { rightVolumeLabel = value; }
        }

        public string RightVolumeFilesystem
        {
            get { return rightVolumeFilesystem; }
            set { rightVolumeFilesystem = value; }
        }

        public ulong RightVolumeSize
        {
            get { return rightVolumeSize; }
            set { rightVolumeSize = value; }
        }

        public string LeftVolumeSignature
        {
            get { return leftVolumeSignature; }
            set { leftVolumeSignature = value; }
        }

        public string RightVolumeSignature
        {
            get { return rightVolumeSignature; }
            set { rightVolumeSignature = value; }
        }

        public uint LeftVolumeAttributes
        {
            get { return leftVolumeAttributes; }
            set { leftVolumeAttributes = value; }
        }

        public uint RightVolumeAttributes
        {
            get { return rightVolumeAttributes; }
            set { rightVolumeAttributes = value; }
        }

        /// <summary>
        /// DateTime values are returned as stored, with no time-zone conversion, unlike the time
        /// properties of ResyncStatus and VolumeInfo.
        /// </summary>
        public DateTime LeftVolumeLastModified
        {
            get { return leftVolumeLastModified; }
            set { leftVolumeLastModified = value; }
        }

        public DateTime RightVolumeLastModified
        {
            get { return rightVolumeLastModified; }
            set { rightVolumeLastModified = value; }
        }

        public string LeftRemoteAddress
        {
            get { return leftRemoteAddress; }
            set { leftRemoteAddress = value; }
        }

        public string LeftRemoteVolume
        {
            get { return leftRemoteVolume; }
            set { leftRemoteVolume = value; }
        }

        public string RightRemoteAddress
        {
            get { return rightRemoteAddress; }
            set { rightRemoteAddress = value; }
        }

        public string RightRemoteVolume
        {
            get { return rightRemoteVolume; }
            set { rightRemoteVolume = value; }
        }

        public string RightSnapshotLocation
        {
            get { return rightSnapshotLocation; }
            set { rightSnapshotLocation = value; }
        }

        public string LeftSnapshotLocation
        {
            get { return leftSnapshotLocation; }
            set { leftSnapshotLocation = value; }
        }

        public override string ToString()
        {
            // Lists every field except the two last-modified timestamps: left side first, then
            // right, then syncType with no trailing separator. A null string appends nothing,
            // giving text such as 'leftAddress = , '.
            StringBuilder sb = new StringBuilder("EndpointPair: ");
            sb.Append("leftServerName = ").Append(leftServerName).Append(", ");
            sb.Append("leftAddress = ").Append(leftAddress).Append(", ");
            sb.Append("leftVolumePath = ").Append(leftVolumePath).Append(", ");
            sb.Append("leftRemoteAddress = ").Append(leftRemoteAddress).Append(", ");
            sb.Append("leftRemoteVolume = ").Append(leftRemoteVolume).Append(", ");
            // Enum fields go through Append(object), which writes the enum's ToString text,
            // normally the member name.
            sb.Append("leftMirrorRole = ").Append(leftMirrorRole).Append(", ");
            sb.Append("leftMirrorState = ").Append(leftMirrorState).Append(", ");
            sb.Append("leftVolumeLabel = ").Append(leftVolumeLabel).Append(", ");
            sb.Append("leftVolumeFilesystem = ").Append(leftVolumeFilesystem).Append(", ");
            sb.Append("leftVolumeSize = ").Append(leftVolumeSize).Append(", ");
            sb.Append("leftVolumeSignature = ").Append(leftVolumeSignature).Append(", ");
            sb.Append("leftVolumeAttributes = ").Append(leftVolumeAttributes).Append(", ");
            sb.Append("leftSnapshotLocation = ").Append(leftSnapshotLocation).Append(", ");

            sb.Append("rightServerName = ").Append(rightServerName).Append(", ");
            sb.Append("rightAddress = ").Append(rightAddress).Append(", ");
            sb.Append("rightVolumePath = ").Append(rightVolumePath).Append(", ");
            sb.Append("rightRemoteAddress = ").Append(rightRemoteAddress).Append(", ");
            sb.Append("rightRemoteVolume = ").Append(rightRemoteVolume).Append(", ");
            sb.Append("rightMirrorRole = ").Append(rightMirrorRole).Append(", ");
            sb.Append("rightMirrorState = ").Append(rightMirrorState).Append(", ");
            sb.Append("rightVolumeLabel = ").Append(rightVolumeLabel).Append(", ");
            sb.Append("rightVolumeFilesystem = ").Append(rightVolumeFilesystem).Append(", ");
            sb.Append("rightVolumeSize = ").Append(rightVolumeSize).Append(", ");
            sb.Append("rightVolumeSignature = ").Append(rightVolumeSignature).Append(", ");
            sb.Append("rightVolumeAttributes = ").Append(rightVolumeAttributes).Append(", ");
            sb.Append("rightSnapshotLocation = ").Append(rightSnapshotLocation).Append(", ");

            sb.Append("syncType = ").Append(syncType);

            return sb.ToString();
        }

        public string ToLogFriendlyString()
        {
            StringBuilder sb = new StringBuilder();
            // Produces 'left server; left address; left path <=> right server; right address;
            // right path; sync type', for example 'srvA; addrA; D: <=> srvB; addrB; E:; mode'.
            sb.Append(leftServerName).Append("; ");
            sb.Append(leftAddress).Append("; ");
            sb.Append(leftVolumePath).Append(" <=> ");
            sb.Append(rightServerName).Append("; ");
            sb.Append(rightAddress).Append("; ");
            sb.Append(rightVolumePath).Append("; ");
            sb.Append(syncType);

            return sb.ToString();
        }
        #region IEquatable<EndpointPair> Members

        /// <summary>
        /// Equality uses only the two servers, addresses, volume paths and the sync type; roles,
        /// states, sizes, signatures, timestamps, remote and snapshot fields never affect it. A null
        /// string equals only null.
        /// </summary>
        public override bool Equals(object o)
        {
            // A null or a value of any other type fails the is test and falls through to false; a
            // boxed EndpointPair is unboxed into a local copy for comparison.
            if (o is EndpointPair)
            {
                // Each field is lowered before comparing, so 'SRV1' and 'srv1' match; ToLower
                // follows the current culture.
                EndpointPair epOther = (EndpointPair)o;

                // All comparisons should be insensitive to case
                if ((leftServerName?.ToLower() == epOther.leftServerName?.ToLower()) &&
                    (leftAddress?.ToLower() == epOther.leftAddress?.ToLower()) &&
                    (leftVolumePath?.ToLower() == epOther.leftVolumePath?.ToLower()) &&
                    (rightServerName?.ToLower() == epOther.rightServerName?.ToLower()) &&
                    (rightAddress?.ToLower() == epOther.rightAddress?.ToLower()) &&
                    (rightVolumePath?.ToLower() == epOther.rightVolumePath?.ToLower()) &&
                    (syncType?.ToLower() == epOther.syncType?.ToLower()))
                {
                    // Same orientation: left matches left and right matches right.
                    return true;
                }

                // Check reverse equality
                if ((leftServerName?.ToLower() == epOther.rightServerName?.ToLower()) &&
                    (leftAddress?.ToLower() == epOther.rightAddress?.ToLower()) &&
                    (leftVolumePath?.ToLower() == epOther.rightVolumePath?.ToLower()) &&
                    (rightServerName?.ToLower() == epOther.leftServerName?.ToLower()) &&
                    (rightAddress?.ToLower() == epOther.leftAddress?.ToLower()) &&
                    (rightVolumePath?.ToLower() == epOther.leftVolumePath?.ToLower()) &&
                    (syncType?.ToLower() == epOther.syncType?.ToLower()))
                {
                    // Swapped orientation: a pair with left srvA/addrA/pathA and right
                    // srvB/addrB/pathB equals one whose left is srvB/addrB/pathB and right is
                    // srvA/addrA/pathA, provided the sync types match ignoring case. syncType is
                    // compared directly in both checks because it belongs to neither side.
                    return true;
                }
            }

            // Reached when the type differs or neither orientation matches.
            return false;
        }

        public override int GetHashCode()
        {
            // Both side hashes start from the same seed 59 and use the same multiplier 29, so each
            // is the same function of (server, address, path). That is what lets the final sum
            // survive a side swap.
            int leftEPHash = 59;
            int rightEPHash = 59;
            int hash = 37;

            // Null is hashed as the empty string, so null and "" hash alike although Equals keeps
            // them apart, which a hash code permits. Lowering keeps the hash in step with the
            // case-insensitive Equals.
            leftEPHash = leftEPHash * 29 + (leftServerName ?? "").ToLower().GetHashCode();
            leftEPHash = leftEPHash * 29 + (leftAddress ?? "").ToLower().GetHashCode();
            leftEPHash = leftEPHash * 29 + (leftVolumePath ?? "").ToLower().GetHashCode();

            rightEPHash = rightEPHash * 29 + (rightServerName ?? "").ToLower().GetHashCode();
            rightEPHash = rightEPHash * 29 + (rightAddress ?? "").ToLower().GetHashCode();
            rightEPHash = rightEPHash * 29 + (rightVolumePath ?? "").ToLower().GetHashCode();
            // syncType gets its own chain, from seed 37 and multiplier 41, because Equals compares
            // it directly rather than per side.
            hash = hash * 41 + (syncType ?? "").ToLower().GetHashCode();

            // Addition is commutative, so a pair and its swapped form give L + R = R + L. For
            // example, if the left side hashes to 100 and the right to 7, both orientations return
            // hash + 107.
            return hash + leftEPHash + rightEPHash;
        }

        #endregion

        #region Equality Operators

        /// <summary>
        /// Both operators forward to Equals, so they carry the same case-insensitive,
        /// order-insensitive meaning.
        /// </summary>
        public static bool operator ==(EndpointPair p1, EndpointPair p2)
        {
            // p2 is boxed to call Equals(object); default(EndpointPair) values, whose strings are
            // all null, compare equal to one another.
            return p1.Equals(p2);
        }

        public static bool operator !=(EndpointPair p1, EndpointPair p2)
        {
            // Negation of the same Equals, so != is false exactly when == is true, swapped pairs
            // included.
            return !p1.Equals(p2);
        }

        #endregion
    }
}
