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
        /// The union and the two Distinct calls all use the loose comparer, so pairs that differ
        /// only in address or sync type merge in each of them.
        /// </summary>
        public bool Equals(JobVolume p1, JobVolume p2)
        {
            IEnumerable<EndpointPair> endpointsUnion = 
                p1.Endpoints.Union(p2.Endpoints, epc);

            return (endpointsUnion.Count() == p1.Endpoints.Distinct(epc).Count()) &&
                    (endpointsUnion.Count() == p2.Endpoints.Distinct(epc).Count()) &&
                    (p1.Endpoints.Count() == p2.Endpoints.Count());
        }

        /// <summary>
        /// Hashes each loosely distinct pair with the loose comparer and folds them in any order,
        /// as Equals compares them as sets; an empty Endpoints list adds 0.
        /// </summary>
        public int GetHashCode(JobVolume jv)
        {
            return unchecked(19 * 79) +
                jv.Endpoints
                .Distinct(epc)
                .Select(ep => epc.GetHashCode(ep))
                .Aggregate(0, (a, b) => a ^ b);
        }
    }
}
