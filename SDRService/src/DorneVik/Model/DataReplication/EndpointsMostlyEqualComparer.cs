/*
 * A loose IEqualityComparer for EndpointPair that matches pairs by server names and volume paths
 * alone, in either orientation. It suits LINQ set operations and dictionaries that should ignore
 * addresses and sync type.
 */
using System;
using System.Collections.Generic;

namespace DorneVik.Model.DataReplication
{
    public class EndpointsMostlyEqualComparer : IEqualityComparer<EndpointPair>
    {
        /// <summary>
        /// Looser than EndpointPair.Equals: only server names and volume paths are compared,
        /// ignoring addresses and sync type, case-insensitively and in either orientation. A null
        /// name or path equals only null.
        /// </summary>
        public bool Equals(EndpointPair p1, EndpointPair p2)
        {
            // Starts false and is set by either check; both checks always run, so a pair matching
            // in both orientations still yields true.
            bool equal = false;

            if ((p1.LeftServerName?.ToLower() == p2.LeftServerName?.ToLower()) &&
                (p1.LeftVolumePath?.ToLower() == p2.LeftVolumePath?.ToLower()) &&
                (p1.RightServerName?.ToLower() == p2.RightServerName?.ToLower()) &&
                (p1.RightVolumePath?.ToLower() == p2.RightVolumePath?.ToLower()))
                equal = true;

            // Check reverse equality
            if ((p1.LeftServerName?.ToLower() == p2.RightServerName?.ToLower()) &&
                (p1.LeftVolumePath?.ToLower() == p2.RightVolumePath?.ToLower()) &&
                (p1.RightServerName?.ToLower() == p2.LeftServerName?.ToLower()) &&
                (p1.RightVolumePath?.ToLower() == p2.LeftVolumePath?.ToLower()))
                equal = true;

            return equal;
        }

        public int GetHashCode(EndpointPair ep)
        {
            int leftEPHash = 59;
            int rightEPHash = 59;

            // Addresses and sync type are left out of the hash too, since pairs that differ only
            // there must hash alike.
            leftEPHash = leftEPHash * 29 + (ep.LeftServerName ?? "").ToLower().GetHashCode();
            leftEPHash = leftEPHash * 29 + (ep.LeftVolumePath ?? "").ToLower().GetHashCode();
            rightEPHash = rightEPHash * 29 + (ep.RightServerName ?? "").ToLower().GetHashCode();
            rightEPHash = rightEPHash * 29 + (ep.RightVolumePath ?? "").ToLower().GetHashCode();

            // Summing the two side hashes gives the same result for a pair and its swapped form,
            // matching the reverse check in Equals.
            return leftEPHash + rightEPHash;
        }
    }
}
