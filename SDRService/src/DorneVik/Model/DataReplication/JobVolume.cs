/*
 * JobVolume wraps a list of EndpointPair values on top of ModelObject's numeric id. Equals treats
 * two volumes as equal when their lists have the same length and hold the same distinct pairs
 * under EndpointPair.Equals, which ignores case and side order; the id takes no part. GetHashCode
 * XOR-folds the distinct pair hashes to match.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using log4net;

namespace DorneVik.Model.DataReplication
{
    public class JobVolume : ModelObject
    {
        #region Private Fields
        
        private List<EndpointPair> endpoints;
        #endregion

        #region Static Fields

        private static readonly ILog log = LogManager.GetLogger(typeof(JobVolume));

        #endregion

        #region Constructors

        public JobVolume ()
        {
            endpoints = new List<EndpointPair>();
        }

        public JobVolume (long id)
            : base(id)
        {
            endpoints = new List<EndpointPair>();
        }

        public JobVolume(long id, List<EndpointPair> endpoints)
            : base(id)
        {
            // Keeps the caller's list reference; a null list makes Equals and GetHashCode throw.
            this.endpoints = endpoints;
        }
        #endregion

        #region Public Properties

        public List<EndpointPair> Endpoints 
        {
            get { return endpoints; }
        }

        #endregion

        #region Public Methods

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("JobVolume: ");
            sb.Append("id = ").Append(id).Append(", ");

            if (endpoints != null)
            {
                sb.Append("endpoints = [");
                foreach (EndpointPair ep in endpoints)
                {
                    sb.Append(ep);
                    sb.Append(", ");
                }
                sb.Append("]");
            }

            return sb.ToString();
        }

        public string ToLogFriendlyString()
        {
            StringBuilder sb = new StringBuilder();
            if (endpoints != null)
            {
                sb.Append("{ ");
                // Pairs appear as '{ p1 p2 }', each in EndpointPair's log form followed by a
                // space; a null list gives an empty string.
                foreach (EndpointPair ep in endpoints)
                {
                    sb.Append(ep.ToLogFriendlyString());
                    sb.Append(" ");
                }
                sb.Append("}");
            }

            return sb.ToString();
        }

        #endregion

        #region IEquatable<Job> Members

        public override bool Equals(object o)
        {
            if ((o != null) && (o is JobVolume))
            {
                // Union relies on EndpointPair's hash and Equals, so a pair and its swapped form
                // count once. For example, [AB] and [BA] give a union of 1, distinct counts of 1
                // and 1, and lengths of 1 and 1, so they are equal.
                IEnumerable<EndpointPair> endpointsUnion = endpoints.Union(((JobVolume)o).endpoints);

                return (endpointsUnion.Count() == endpoints.Distinct().Count()) &&
                        (endpointsUnion.Count() == ((JobVolume)o).endpoints.Distinct().Count()) &&
                        (endpoints.Count() == ((JobVolume)o).endpoints.Count());
            }

            return false;
        }


        /// <summary>
        /// The distinct pairs are folded in any order, as Equals compares them as sets; an empty
        /// list adds 0.
        /// </summary>
        public override int GetHashCode()
        {
            // The constant 19 * 79 only offsets the fold; because EndpointPair hashes survive a
            // side swap, lists of swapped pairs hash alike.
            return unchecked(19 * 79) +
                endpoints
                .Distinct()
                .Select(ep => ep.GetHashCode())
                .Aggregate(0, (a, b) => a ^ b);
        }
        #endregion

        #region Equality Operators

        public static bool operator ==(JobVolume p1, JobVolume p2)
        {
            // Casting to object keeps these comparisons off this operator; two nulls are equal and
            // a single null is unequal.
            return (object)p1 == null && (object)p2 == null || (object)p1 != null && (object)p2 != null && p1.Equals(p2);
        }

        public static bool operator !=(JobVolume p1, JobVolume p2)
        {
            return !(p1 == p2);
        }
        #endregion
    }
}
