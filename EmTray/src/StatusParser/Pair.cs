/*
 * Ties two Endpoints and a sync-type string into one mirroring relationship, stored in a two-slot
 * array with Left at index 0 and Right at index 1. Equality ignores which side is which, and
 * enumeration yields Left then Right, so callers can loop over both sides the same way.
 * GetOtherOne and Contains match endpoints by full value, while LooselyContains matches by server
 * name and volume path only. _convertEndpointPair builds a Pair from a job's endpoint pair.
 * Half-pairs with a null Right are also built elsewhere, and the formatting, hashing and
 * loose-matching code handles them.
 */
using System;
using System.Collections.Generic;

namespace StatusParser
{
    // This class contains two tied Endpoints.
    public class Pair : IEnumerable<Endpoint>
    {
        public Endpoint[] endpoints;
        public string SyncType;
        public Endpoint Left
        {
            get
            {
                return this.endpoints[0];
            }
        }
        public Endpoint Right
        {
            get
            {
                return this.endpoints[1];
            }
        }

        private Pair() { }

        public Pair(Endpoint lhs, Endpoint rhs, string SyncType)
        {
            this.endpoints = new Endpoint[2] { lhs, rhs };
            this.SyncType = SyncType;
        }

        public override bool Equals(object obj)
        {
            if (((obj == null) || (GetType() != obj.GetType())))
            {
                return false;
            }
            else
            {
                Pair e = (Pair)obj;
                // Sides may be swapped: Pair(A, B, s) equals Pair(B, A, s), but not Pair(A, B, t)
                // with a different SyncType. The Endpoint == operator tolerates null, so
                // half-pairs with a null Right compare without throwing.
                if (((this.SyncType == e.SyncType) && ((((this.Left == e.Left) && (this.Right == e.Right)) || ((this.Left == e.Right) && (this.Right == e.Left))))))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        public static bool operator ==(Pair lhs, Pair rhs)
        {

            if (((object)lhs == null))
            {
                return ((object)rhs == null);
            }
            return (lhs.Equals(rhs));
        }

        public static bool operator !=(Pair lhs, Pair rhs)
        {
            return (!(lhs == rhs));
        }

        public override int GetHashCode()
        {
            // XOR is symmetric, so swapped sides hash the same, matching the order-insensitive
            // Equals. A half-pair's null Right hashes as 0.
            return ((this.Left.GetHashCode() ^ (this.Right == null ? 0 : this.Right.GetHashCode())).ToString() + this.SyncType).GetHashCode();
        }

        /// <summary>
        /// Always yields exactly two items, including a null Right in a half-pair, so foreach loops
        /// over a Pair can meet a null endpoint.
        /// </summary>
        public IEnumerator<Endpoint> GetEnumerator()
        {
            yield return this.Left;
            yield return this.Right;
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        /// <summary>
        /// Compares by value through Endpoint ==. It returns Right for any endpoint equal to Left,
        /// Left for one equal to Right, and null for one equal to neither. On a half-pair, passing
        /// Left returns the null Right.
        /// </summary>
        public Endpoint GetOtherOne(Endpoint _in)
        {
            if (_in == Left)
            {
                return Right;
            }
            else if (_in == Right)
            {
                return Left;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Full value match against either side; LooselyContains is the match by volume alone.
        /// </summary>
        public bool Contains (Endpoint _in)
        {
            if (_in == Left || _in == Right)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public bool LooselyContains(Endpoint _in)
        {
            // Left is dereferenced without a check, so this throws on a half-pair whose Left is
            // null; a half-pair's null Right matches nothing.
            if (Left.isSameVolume(_in) || (Right != null && Right.isSameVolume(_in)))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public override string ToString()
        {
            string s = "";
            // A null side prints as <Unknown>, so half-pairs can be logged, and the SyncType is
            // shown between the two sides.
            if (this.Left != null)
            {
                s = s + Left.ToString();
            }
            else
            {
                s = s + "<Unknown>";
            }

            s = s + " <= " + this.SyncType + " => ";

            if (this.Right != null)
            {
                s = s + Right.ToString();
            }
            else
            {
                s = s + "<Unknown>";
            }
            return s;
        }

        public string ToLogFriendlyString()
        {
            string s = "";
            if (this.Left != null)
            {
                s = s + Left.ToLogFriendlyString();
            }
            else
            {
                s = s + "<Unknown>";
            }

            s = s + " <= " + this.SyncType + " => ";

            if (this.Right != null)
            {
                s = s + Right.ToLogFriendlyString();
            }
            else
            {
                s = s + "<Unknown>";
            }
            return s;
        }

        /// <summary>
        /// Copies the role, state, server name, address and volume path of each side from the job
        /// data. The shared, WSFC and reachability flags start false, and _gatherVolData sets them
        /// once it reads volume information.
        /// </summary>
        public static Pair _convertEndpointPair(DorneVik.Model.DataReplication.EndpointPair _in)
        {
            Endpoint lhs = new Endpoint();
            lhs.MirrorRole = _in.LeftMirrorRole;
            lhs.MirrorState = _in.LeftMirrorState;
            lhs.ServerName = _in.LeftServerName;
            lhs.Address = _in.LeftAddress;
            lhs.VolumePath = _in.LeftVolumePath;
            lhs.isShared = false;
            lhs.isWSFCProtected = false;
            lhs.isVolReachable = false;

            Endpoint rhs = new Endpoint();
            rhs.MirrorRole = _in.RightMirrorRole;
            rhs.MirrorState = _in.RightMirrorState;
            rhs.ServerName =  _in.RightServerName;
            rhs.Address = _in.RightAddress;
            rhs.VolumePath = _in.RightVolumePath;
            rhs.isShared = false;
            rhs.isWSFCProtected = false;
            rhs.isVolReachable = false;

            return new Pair(lhs, rhs, _in.SyncType);
        }
    }
}
