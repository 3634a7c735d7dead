/*
 * Holds one side of a mirroring relationship: its role and state, server name, address and volume
 * path, and flags for shared, WSFC-protected and reachable volumes. Equals and the == and !=
 * operators compare all eight fields by value. isSameVolume compares only the server name and
 * volume path, so two endpoints can name the same volume yet be unequal. The two formatting
 * methods give either a full dump or a short identifying form for logs.
 */
using System;

namespace StatusParser
{
    // This class forms the components of a Pair.
    public class Endpoint
    {
        public DorneVik.Model.DataReplication.MirrorRole MirrorRole;
        public DorneVik.Model.DataReplication.MirrorState MirrorState;
        public string ServerName;
        public string Address;
        public string VolumePath;
        public bool isShared;
        public bool isWSFCProtected;
        public bool isVolReachable;

        public override bool Equals(object obj)
        {
            // The exact-type test means an instance of a derived class never equals a base
            // Endpoint, and a null argument returns false instead of throwing.
            if (((obj == null) || (GetType() != obj.GetType())))
            {
                return false;
            }
            else
            {
                Endpoint e = (Endpoint)obj;
                if ((((((((e.MirrorRole == this.MirrorRole) && (e.MirrorState == this.MirrorState)) && (e.ServerName == this.ServerName)) &&
                           (e.Address == this.Address)) && (e.VolumePath == this.VolumePath)) && (e.isShared == this.isShared)) &&
                    (e.isWSFCProtected == this.isWSFCProtected)) && (e.isVolReachable == this.isVolReachable))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Two nulls are equal, and a null left side with a non-null right side is unequal. In
        /// every other case Equals decides, and it returns false for a null right side. Because ==
        /// compares by value, List.Contains and the Pair methods match endpoints by content, not by
        /// reference.
        /// </summary>
        public static bool operator ==(Endpoint lhs, Endpoint rhs)
        {
            if (((object)lhs == null))
            {
                return ((object)rhs == null);
            }
            return (lhs.Equals(rhs));
        }

        public static bool operator !=(Endpoint lhs, Endpoint rhs)
        {
            return (!(lhs == rhs));
        }

        /// <summary>
        /// Matches on ServerName and VolumePath alone, using string ==, so case matters; role,
        /// state, address and the flags are ignored.
        /// </summary>
        public bool isSameVolume(object obj)
        {
            if (((obj == null) || (GetType() != obj.GetType())))
            {
                return false;
            }
            else
            {
                Endpoint e = (Endpoint)obj;
                if ((e.ServerName == this.ServerName) && (e.VolumePath == this.VolumePath))
	            {
                    return true;
	            }
                else
	            {
                    return false;
                }
            }
        }

        /// <summary>
        /// The three flags are left out of the hash. Equal endpoints still hash alike, because
        /// Equals checks a superset of these fields. Null strings concatenate as empty.
        /// </summary>
        public override int GetHashCode()
        {
            return ((((this.MirrorRole.ToString() + this.MirrorState.ToString()) + this.ServerName) + this.Address) + this.VolumePath).GetHashCode();
        }

        public override string ToString()
        {
            string x = string.Format("ServerName = {0}; Address = {1}; VolumePath = {2}; MirrorRole = {3}; MirrorState = {4}", ServerName, Address, VolumePath, MirrorRole.ToString(), MirrorState.ToString());
            if (this.isShared)
            {
                x = x + "; isShared = true";
            }
            else
            {
                x = x + "; isShared = false";
            }

            if (this.isWSFCProtected)
            {
                x = x + "; isWSFCProtected = true";
            }
            else
            {
                x = x + "; isWSFCProtected = false";
            }

            if (this.isVolReachable)
            {
                x = x + "; isVolReachable = true";
            }
            else
            {
                x = x + "; isVolReachable = false";
            }
            return x;
        }

        public string ToLogFriendlyString()
        {
            return string.Format("{0}; {1}; {2}", this.ServerName, this.Address, this.VolumePath);
        }
    }
}
