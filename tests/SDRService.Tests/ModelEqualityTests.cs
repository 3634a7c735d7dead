/*
 * Checks the equality and hashing of EndpointPair, JobVolume and Job, and of the two loose
 * comparers. It covers pairs with unset fields, empty jobs and volumes, pairs listed in different
 * orders, and fields the loose comparers ignore. Pair and Volume build fixtures between the same
 * two nodes that differ only in volume letter and sync type.
 */
using System.Collections.Generic;
using DorneVik.Model.DataReplication;
using Xunit;

namespace DorneVik.Tests
{
    /// <summary>The equality and hash rules of the job model, which dictionaries, sets and Distinct rest on.</summary>
    public class ModelEqualityTests
    {
        /// <summary>
        /// The volume comparer is built around the loose endpoint comparer, so the pairs inside a
        /// volume are compared by the loose pair rules.
        /// </summary>
        private static readonly JobVolumesMostlyEqualComparer Loose = new JobVolumesMostlyEqualComparer(new EndpointsMostlyEqualComparer());

        private static EndpointPair Pair(string volume, string syncType)
        {
            return new EndpointPair { LeftServerName = "NODE1", LeftAddress = "192.0.2.11", LeftVolumePath = volume, RightServerName = "NODE2", RightAddress = "192.0.2.12", RightVolumePath = volume, SyncType = syncType };
        }

        private static JobVolume Volume(params EndpointPair[] pairs)
        {
            return new JobVolume(0, new List<EndpointPair>(pairs));
        }

        [Fact]
        public void PairsWithUnsetFieldsCompareAndHash()
        {
            var leftOnly = new EndpointPair { LeftServerName = "NODE1" };

            Assert.True(new EndpointPair() == new EndpointPair());
            Assert.True(leftOnly != Pair("E", "S"));
            // Pairs with every field null must hash without throwing, and must hash alike.
            Assert.Equal(new EndpointPair().GetHashCode(), new EndpointPair().GetHashCode());
            Assert.False(new EndpointsMostlyEqualComparer().Equals(leftOnly, Pair("E", "S")));
            // Under the loose comparer, "NODE1" and "node1" must give the same hash, so its hash
            // ignores the case of the left server name.
            Assert.Equal(new EndpointsMostlyEqualComparer().GetHashCode(leftOnly), new EndpointsMostlyEqualComparer().GetHashCode(new EndpointPair { LeftServerName = "node1" }));
        }

        [Fact]
        public void EmptyJobsAndVolumesHash()
        {
            // A parameterless Job and a Job built with 1 count as one set member, so they are
            // equal and share a hash; the same holds for JobVolume.
            Assert.Single(new HashSet<Job> { new Job(), new Job(1) });
            Assert.Single(new HashSet<JobVolume> { new JobVolume(), new JobVolume(1) });
            Assert.Equal(Loose.GetHashCode(new JobVolume()), Loose.GetHashCode(new JobVolume(1)));
        }

        [Fact]
        public void EqualVolumesAndJobsHashAlikeWhateverTheirOrder()
        {
            JobVolume ef = Volume(Pair("E", "S"), Pair("F", "S")), fe = Volume(Pair("F", "S"), Pair("E", "S")), g = Volume(Pair("G", "A"));

            // The same two pairs listed in reverse order make one set member, so a volume's hash
            // and equality must not depend on pair order; the Job case extends this to the order
            // of its volumes.
            Assert.Single(new HashSet<JobVolume> { ef, fe });
            Assert.Single(new HashSet<Job> { new Job(0, "j1", "Data", "", new List<JobVolume> { ef, g }), new Job(0, "j1", "Data", "", new List<JobVolume> { g, fe }) });
        }

        [Fact]
        public void LooseComparerMergesPairsThatDifferOnlyInIgnoredFields()
        {
            JobVolume twoSyncTypes = Volume(Pair("E", "S"), Pair("E", "A"));

            Assert.True(Loose.Equals(twoSyncTypes, twoSyncTypes));
            // Volumes that differ only in sync type (S against A) and in pair order must hash
            // alike under the loose comparer.
            Assert.Equal(Loose.GetHashCode(Volume(Pair("E", "S"), Pair("F", "S"))), Loose.GetHashCode(Volume(Pair("F", "A"), Pair("E", "A"))));
        }
    }
}
