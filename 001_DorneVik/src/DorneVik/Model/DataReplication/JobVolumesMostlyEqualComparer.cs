using System;
using System.Collections.Generic;
using System.Linq;

namespace DorneVik.Model.DataReplication
{
    public class JobVolumesMostlyEqualComparer : IEqualityComparer<JobVolume>
    {
        private EndpointsMostlyEqualComparer epc;

        public JobVolumesMostlyEqualComparer(EndpointsMostlyEqualComparer epc)
        {
            this.epc = epc;
        }

        /// <summary>
        /// The union uses the loose comparer, but the two Distinct calls use EndpointPair's own,
        /// stricter equality. Pairs that differ only in address or sync type therefore stay
        /// separate in Distinct but merge in the union, and the counts can differ.
        /// </summary>
        public bool Equals(JobVolume p1, JobVolume p2)
        {
            IEnumerable<EndpointPair> endpointsUnion = 
                p1.Endpoints.Union(p2.Endpoints, epc);

            return (endpointsUnion.Count() == p1.Endpoints.Distinct().Count()) &&
                    (endpointsUnion.Count() == p2.Endpoints.Distinct().Count()) &&
                    (p1.Endpoints.Count() == p2.Endpoints.Count());
        }

        /// <summary>
        /// Hashes each pair with the loose comparer, but the fold depends on list order; it throws
        /// on an empty Endpoints list.
        /// </summary>
        public int GetHashCode(JobVolume jv)
        {
            return unchecked(19 * 79) +
                jv.Endpoints
                .Select(ep => epc.GetHashCode(ep))
                .Aggregate((a, b) => a * 97 + b);
        }
    }
}
