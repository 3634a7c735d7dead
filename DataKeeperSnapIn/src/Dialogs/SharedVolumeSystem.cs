using System;
using System.Collections.Generic;
using System.Linq;

using DorneVik.DataKeeper;
using DorneVik.Shared;

namespace DorneVik.Dialogs
{
    /// <summary>
    /// A volume on another server that lies on the same shared disk as a mirror's source or
    /// target, as the shared volume pages list it: checked or not, with the address its server
    /// uses for the mirror.
    /// </summary>
    public class SharedVolumeSystem
    {
        /// <summary>
        /// The address defaults to the server's first one on the subnet of connection, the
        /// mirror's own address on its side.
        /// </summary>
        public SharedVolumeSystem(IVolume volume, NetworkConnection connection, bool isSelected)
        {
            Volume = volume;
            IsSelected = isSelected;
            // Read once: the server makes new address objects on every read, and the row's list
            // must hold the one selected.
            NetworkConnections = volume.Server.NetworkConnections.ToList();
            if (connection != null)
            {
                string subnet = Utilities.GetSubnet(connection).ToString();
                SelectedConnection = NetworkConnections.FirstOrDefault(nc => Utilities.GetSubnet(nc).ToString() == subnet);
            }
        }

        public IVolume Volume { get; private set; }

        /// <summary>
        /// Bound to the row's checkbox.
        /// </summary>
        public bool IsSelected { get; set; }

        /// <summary>
        /// Bound to the row's address list; null while the server has no address on the subnet
        /// of the mirror's own address and none was chosen.
        /// </summary>
        public NetworkConnection SelectedConnection { get; set; }

        public List<NetworkConnection> NetworkConnections { get; private set; }

        public override string ToString()
        {
            return new CommonUtils().formattedString(Volume.Server.Name, Volume.Path);
        }

        /// <summary>
        /// The volumes of the other connected servers whose disk signature is that of volume. A
        /// volume already in a shared relationship or in a mirror is left out, unless
        /// includeShared is set and that relationship is with volume itself: such a volume is
        /// listed checked, so unchecking it removes it. No volume, or one without a signature,
        /// gives an empty list.
        /// </summary>
        public static List<SharedVolumeSystem> GetAllSharedVolumes(DataKeeperService service, IVolume volume, NetworkConnection connection, bool includeShared)
        {
            List<SharedVolumeSystem> result = new List<SharedVolumeSystem>();
            if (volume == null || String.IsNullOrEmpty(volume.Signature))
            {
                return result;
            }
            List<ConnectionPair> relationships = service.Jobs.SelectMany(job => job.SharedRelationships).ToList();
            foreach (IServer server in service.Servers.Where(s => s.Name != volume.Server.Name))
            {
                foreach (IVolume v in server.Volumes.Where(v => v.Signature == volume.Signature))
                {
                    bool sharedWithVolume = relationships.Any(sr => (IsVolume(sr.FirstVolume, v) && IsVolume(sr.SecondVolume, volume))
                        || (IsVolume(sr.FirstVolume, volume) && IsVolume(sr.SecondVolume, v)));
                    bool bound = v.MirrorRole != MirrorRole.None || relationships.Any(sr => IsVolume(sr.FirstVolume, v) || IsVolume(sr.SecondVolume, v));
                    if (includeShared ? (sharedWithVolume || !bound) : !bound)
                    {
                        result.Add(new SharedVolumeSystem(v, connection, sharedWithVolume));
                    }
                }
            }
            return result;
        }

        private static bool IsVolume(IVolume a, IVolume b)
        {
            return a.Path == b.Path && a.Server.Name == b.Server.Name;
        }
    }
}
