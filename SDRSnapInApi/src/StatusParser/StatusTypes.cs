using System.Collections.Generic;
using DorneVik.Model.DataReplication;
using System;

namespace StatusParser {
    /// <summary>
    /// Parsed mirror status. Every MirrorState and every ErrorType key is filled in up front with
    /// an empty list, so callers can index or add to any key without checking for it first.
    /// </summary>
    public class MirrorStateData {
        public List<string> down_servers;
        public List<Endpoint> missing_volumes; // only the team witnessing the server going down would have this filled in.
        public List<string> local_config_errors; // valid only for the team on the server in question

        public Dictionary<MirrorState, List<Pair>> mirroring_states;
        public Dictionary<ErrorType, List<Pair>> errors;

        public MirrorStateData() {
            down_servers = new List<string>();
            missing_volumes = new List<Endpoint>();
            local_config_errors = new List<string>();

            mirroring_states = new Dictionary<MirrorState, List<Pair>>();
            foreach (MirrorState val in Enum.GetValues(typeof(MirrorState))) {
                mirroring_states[val] = new List<Pair>();
            }
            errors = new Dictionary<ErrorType, List<Pair>>();
            foreach (ErrorType val in Enum.GetValues(typeof(ErrorType))) {
                errors[val] = new List<Pair>();
            }
        }
    }

    public class Endpoint {
        // These are the attributes for an endpoint:
        public MirrorRole MirrorRole;
        public MirrorState MirrorState;
        public string ServerName;
        public string Address;
        public string VolumePath;
        public bool isShared;
        public bool isWSFCProtected;
        public bool isVolReachable;

        // These are some member functions to lend some
        // functionality to an endpoint

        public override bool Equals(object obj) {
            // Check for null and compare run-time types.
            if (obj == null || GetType() != obj.GetType()) {
                return false;
            }
            Endpoint p = (Endpoint)obj;
            // Full equality needs all eight fields to match, including role, state and the flags.
            // Use isSameVolume for matching on volume identity only.
            if (p.MirrorRole == this.MirrorRole &&
                p.MirrorState == this.MirrorState &&
                p.ServerName == this.ServerName &&
                p.Address == this.Address &&
                p.VolumePath == this.VolumePath &&
                p.isShared == this.isShared &&
                p.isWSFCProtected == this.isWSFCProtected &&
                p.isVolReachable == this.isVolReachable) {
                return true;
            } else {
                return false;
            }
        }

        public static bool operator ==(Endpoint lhs, Endpoint rhs)
        {
            // The cast to object avoids calling this operator again. Two nulls are equal; a null
            // on one side only is not equal.
            if ((object)lhs == null)
            {
                return (object)rhs == null;
            }

            return lhs.Equals(rhs);
        }

        public static bool operator !=(Endpoint lhs, Endpoint rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        /// Looser match on server name and path only, ignoring role, state, address and flags.
        /// </summary>
        public bool isSameVolume(object obj) {
            // Check for null and compare run-time types.
            if (obj == null || GetType() != obj.GetType()) {
                return false;
            }
            Endpoint other = (Endpoint)obj;
            if (other.ServerName == this.ServerName &&
                other.VolumePath == this.VolumePath) {
                return true;
            } else {
                return false;
            }
        }

        public override int GetHashCode() {
            // The hash leaves out the three bool flags. That is consistent with Equals, because
            // endpoints that are equal still hash alike.
            return (this.MirrorRole.ToString() + this.MirrorState.ToString() + this.ServerName + this.Address + this.VolumePath).GetHashCode();
        }

        public override string ToString() {
            string ret = "ServerName = " + this.ServerName +
                         "; Address = " + this.Address +
                         "; VolumePath = " + this.VolumePath +
                         "; MirrorRole = " + this.MirrorRole.ToString() +
                         "; MirrorState = " + this.MirrorState.ToString();
            if (this.isShared) {
                ret += "; isShared = true";
            } else {
                ret += "; isShared = false";
            }
            if (this.isWSFCProtected) {
                ret += "; isWSFCProtected = true";
            } else {
                ret += "; isWSFCProtected = false";
            }
            if (this.isVolReachable) {
                ret += "; isVolReachable = true";
            } else {
                ret += "; isVolReachable = false";
            }

            return ret;
        }

        public string ToLogFriendlyString() {
            return this.ServerName + "; " + this.Address + "; " + this.VolumePath;
        }
    }

    /// <summary>
    /// Two endpoints with a sync type. endpoints must hold at least two entries, or Left and Right
    /// throw.
    /// </summary>
    public class Pair: IEnumerable<Endpoint> {
        public Endpoint[] endpoints;

        public string SyncType;

        public Endpoint Left { get { return endpoints[0]; } }
        public Endpoint Right { get { return endpoints[1]; } }



        // This should mirror the xml structure which
        // is as follows:
        //
        // <Mirror_Containment>
        //   <Endpoint_Pair>
        //     <Type> nsyncdr | raw_disk | shared_disk </Type>
        //     <Left>
        //       <Server_Name> jjdfsdfasdjja </Server_Name>
        //       <Address> 10.1.1.2 </IP_Address>
        //       <Volume_Path> F: </Volume_Path>
        //       <Mirror_Role> Source | Target </Mirror_Role>
        //       <Volume_State>
        //         <Mirror_State> Mirroring </Mirror_State>
        //         <Error_State> {Insufficient Permissions | Invalid Replication Type | Invalid RAID Type | OK | JobNullError} </Error_State>
        //       </State>
        //     </Left>
        //     <Right>
        //       ...SAME FORMAT AS FOR LEFT...
        //     </Right>
        //   </Endpoint_Pair>
        //   ... EXTRA ENDPOINT PAIRS GO HERE ...
        // </Mirror_Containment>
        //
        private Pair() {
        }

        public Pair(Endpoint lhs, Endpoint rhs, string SyncType) {
            endpoints = new Endpoint[] { lhs, rhs };

            this.SyncType = SyncType;
        }

        public override bool Equals(object obj) {
            // Check for null and compare run-time types.
            if (obj == null || GetType() != obj.GetType()) {
                return false;
            }
            Pair p = (Pair)obj;
            if(p.SyncType == this.SyncType) {
                // The order of the endpoints does not matter: A-B equals B-A when the sync types
                // match.
                if( (p.Left == this.Left && p.Right == this.Right) ||
                    (p.Left == this.Right && p.Right == this.Left)) {
                    return true;
                }
            }
            return false;
        }

        public static bool operator ==(Pair lhs, Pair rhs)
        {
            if ((object)lhs == null)
            {
                return (object)rhs == null;
            }

            return lhs.Equals(rhs);
        }

        public static bool operator !=(Pair lhs, Pair rhs)
        {
            return !(lhs == rhs);
        }

        public override int GetHashCode() {
            // XOR'ing works better than addition assuming that the most significant bits
            // tend to be equal which is especially true for our IPv4 addresses.
            return ((Left.GetHashCode() ^ (Right == null ? 0 : Right.GetHashCode())).ToString() + SyncType).GetHashCode();
        }
        public System.Collections.Generic.IEnumerator<Endpoint> GetEnumerator() {
            yield return Left;
            yield return Right;
        }
        // IEnumerable interface requires the old enumerator as well as the generic version.
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return GetEnumerator();
        }

        public Endpoint GetOtherOne(Endpoint _in) {
            // This uses Endpoint full equality rather than reference identity. It returns null
            // when the input matches neither side.
            if (_in == Left) {
                return Right;
            } else if (_in == Right) {
                return Left;
            }
            return null;
        }

        public bool Contains(Endpoint _in) {
            if(_in == Left || _in == Right) {
                return true;
            }
            return false;
        }

        public bool LooselyContains(Endpoint _in) {
            // Left must not be null here, since isSameVolume is called on it; a half-pair's null
            // Right matches nothing.
            if(Left.isSameVolume(_in) || (Right != null && Right.isSameVolume(_in))){
                return true;
            }
            return false;
        }

        public override string ToString() {
            string ret="";
            if(Left != null) {
                ret += Left.ToString();
            } else {
                ret += "<Unknown>";
            }

            ret += " <= " + SyncType + " => ";

            if (Right != null) {
                ret += Right.ToString();
            } else {
                ret += "<Unknown>";
            }

            return ret;
        } //end ToString()

        public string ToLogFriendlyString() {
            string ret = "";
            if (Left != null) {
                ret += Left.ToLogFriendlyString();
            } else {
                ret += "<Unknown>";
            }

            ret += " <= " + SyncType + " => ";

            if (Right != null) {
                ret += Right.ToLogFriendlyString();
            } else {
                ret += "<Unknown>";
            }

            return ret;
        } //end ToLogFriendlyString()


        public static Pair _convertEndpointPair(EndpointPair _in) {
            Endpoint left_ep = new Endpoint();
            left_ep.MirrorRole = _in.LeftMirrorRole;
            left_ep.MirrorState = _in.LeftMirrorState;
            left_ep.ServerName = _in.LeftServerName;
            left_ep.Address = _in.LeftAddress;
            left_ep.VolumePath = _in.LeftVolumePath;
            // The status pair does not carry these flags, so they default to false. Any later
            // comparison with Equals will then see them as false.
            left_ep.isShared = false; // blank
            left_ep.isWSFCProtected = false; // blank
            left_ep.isVolReachable = false; // blank

            Endpoint right_ep = new Endpoint();
            right_ep.MirrorRole = _in.RightMirrorRole;
            right_ep.MirrorState = _in.RightMirrorState;
            right_ep.ServerName = _in.RightServerName;
            right_ep.Address = _in.RightAddress;
            right_ep.VolumePath = _in.RightVolumePath;
            right_ep.isShared = false; // blank
            right_ep.isWSFCProtected = false; // blank
            right_ep.isVolReachable = false; // blank

            return new Pair(left_ep, right_ep, _in.SyncType);
        }
    }
}
