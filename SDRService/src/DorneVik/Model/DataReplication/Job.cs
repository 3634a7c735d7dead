/*
 * Job groups a job identifier, a name, a description and a list of JobVolume entries on top of
 * ModelObject's numeric id. Equals compares the three text fields case-insensitively and compares
 * the volume lists as sets, plus an equal-length check. GetHashCode mirrors this by hashing the
 * lowered text and XOR-folding the distinct volume hashes. The == and != operators handle nulls
 * before deferring to Equals.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using log4net;

namespace DorneVik.Model.DataReplication
{
    public class Job : ModelObject
    {
        #region Private Fields
        private string jobId;
        private string name;
        private string description;
        private List<JobVolume> volumes;

        #endregion



        #region Constructors

        public Job()
            : base()
        {
            jobId = "";
            name = "";
            description = "";
            // The parameterless constructors start every text field at "" and volumes at an empty
            // list, so Equals and GetHashCode can call ToLower and Union without a null check.
            volumes = new List<JobVolume>();
        }

        public Job(long id)
            : base(id)
        {
            jobId = "";
            name = "";
            description = "";
            volumes = new List<JobVolume>();
        }

        public Job(long id, string jobId, string name, string description, List<JobVolume> volumes)
            : base(id)
        {
            this.jobId = jobId;
            this.name = name;
            this.description = description;
            // The caller's list is stored as the same reference, not copied, so later changes
            // through either reference show in Volumes. Null values passed here make Equals and
            // GetHashCode throw.
            this.volumes = volumes;
        }

        #endregion

        #region Public Properties

        public string Name
        {
            get { return name; }
        }

        public string JobId
        {
            get { return jobId; }
            set { jobId = value; }
        }

        public string Description
        {
            get { return description; }
        }

        public List<JobVolume> Volumes
        {
            get { return volumes; }
        }

        #endregion

        #region Public Methods

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("Job: ");
            sb.Append("id = ").Append(id).Append(", ");
            sb.Append("jobId = ").Append(jobId).Append(", ");
            sb.Append("name = ").Append(name).Append(", ");
            sb.Append("description = ").Append(description).Append(", ");
            if (volumes != null)
            {
                sb.Append("volumes = [");
                foreach (JobVolume volume in volumes)
                {
                    sb.Append(volume);
                    sb.Append(", ");
                }
                sb.Append("]");
            }

            return sb.ToString();
        }

        public string ToLogFriendlyString()
        {
            StringBuilder sb = new StringBuilder();
            // The line labelled id carries jobId, not the ModelObject id that ToString prints.
            sb.Append("id = ").Append(jobId).Append("\n");
            sb.Append("name = ").Append(name).Append("\n");
            sb.Append("description = ").Append(description).Append("\n");
            if (volumes != null)
            {
                sb.Append("relationships = [\n");
                foreach (JobVolume jv in volumes)
                {
                    sb.Append(jv.ToLogFriendlyString()).Append("\n");
                }
                sb.Append("]");
            }

            return sb.ToString();
        }

        public override bool Equals(object o)
        {
            if ((o != null) && (o is Job))
            {
                Job oJob = (Job)o;

                if (jobId.ToLower() == oJob.jobId.ToLower() &&
                    name.ToLower() == oJob.name.ToLower() &&
                    description.ToLower() == oJob.description.ToLower())
                {
                    // Union drops duplicates using JobVolume.Equals and GetHashCode. If the union
                    // is no larger than either list's distinct set, the two lists hold the same
                    // distinct volumes.
                    IEnumerable<JobVolume> unionVols = volumes.Union(oJob.volumes);

                    // The raw counts reject lists of unequal length, but how often each volume
                    // appears is not compared. For example, [A, A, B] and [A, B, B] give a union
                    // of 2, distinct counts of 2 and 2, and lengths of 3 and 3, so they are equal.
                    return (unionVols.Count() == volumes.Distinct().Count()) &&
                            (unionVols.Count() == oJob.volumes.Distinct().Count()) &&
                            (volumes.Count() == oJob.volumes.Count());
                }


                return false;
            }

            return false;
        }

        /// <summary>
        /// Each text field is lowered to match the case-insensitive Equals. The distinct volumes are
        /// folded in any order, as Equals compares them as sets; an empty list adds 0.
        /// </summary>
        public override int GetHashCode()
        {
            // Removing duplicates before folding keeps the hash in step with Equals: [A, A, B] and
            // [A, B, B] both fold to hash(A) ^ hash(B).
            return (((unchecked(17 * 23) +
                jobId.ToLower().GetHashCode()) * 23 +
                name.ToLower().GetHashCode()) * 23 +
                description.ToLower().GetHashCode()) * 23 +
                volumes
                .Distinct()
                .Select(ep => ep.GetHashCode())
                .Aggregate(0, (a, b) => a ^ b);

        }

        #endregion

        #region Equality Operators

        public static bool operator ==(Job p1, Job p2)
        {
            // Casting to object avoids calling this operator recursively. Two nulls are equal, a
            // single null is unequal, and otherwise Equals decides.
            return (object)p1 == null && (object)p2 == null || (object)p1 != null && (object)p2 != null && p1.Equals(p2);
        }

        public static bool operator !=(Job p1, Job p2)
        {
            return !(p1 == p2);
        }

        #endregion
    }
}
