/*
 * Represents one replication server that SDRService addresses by its label, holding its volumes
 * and a status rolled up from them. Network connections are re-read from the server on each access
 * while it is alive. Service information is fetched once and then cached. Snapshot requests are
 * first checked to involve only this server's volumes, then their paths are sent. Status and
 * IsAlive raise PropertyChanged only on real changes.
 */
using log4net;
using DorneVik.Util;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;

namespace DorneVik.DataKeeper.SDR
{
    public class Server : IServer, INotifyPropertyChanged
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Server));

        private string label;
        /// <summary>
        /// The constructor always overwrites this default, even with null.
        /// </summary>
        private string displayName = "unknown";
        private ObservableCollection<IVolume> volumes = new ObservableCollection<IVolume>();
        private List<NetworkConnection> networkConnections = new List<NetworkConnection>();
        SDRDataKeeperService svc;
        ServiceInformation serviceInfo;
        /// <summary>
        /// Stays MissingMirror until UpdateStatus or the Status setter assigns a computed status.
        /// </summary>
        private MirrorContainerStatus status = MirrorContainerStatus.MissingMirror;
        /// <summary>
        /// Starts true, so the first NetworkConnections read queries the server.
        /// </summary>
        private bool isAlive = true;

        public event PropertyChangedEventHandler PropertyChanged;

        public Server(string label, string displayName, SDRDataKeeperService svc)
        {
            this.label = label;
            this.svc = svc;
            this.displayName = displayName;

            // Through this self-subscription, the server logs every one of its own property
            // changes at debug level.
            this.PropertyChanged += ((object sender, PropertyChangedEventArgs args) => {
                log.Debug("Someone changed my server property: " + args);
            });
        }

        public string Address
        {
            get
            {
                return this.label;
            }
        }

        public string Name
        {
            get
            {
                return this.displayName;
            }
        }

        public ObservableCollection<IVolume> Volumes
        {
            get
            {
                return this.volumes;
            }
        }

        public List<NetworkConnection> NetworkConnections
        {
            get
            {
                // When the server is not alive, the last fetched list is returned as it is,
                // possibly empty, without contacting the server.
                if (this.IsAlive)
                {
                    // The same list object is cleared and refilled, so callers holding an earlier
                    // result see it change.
                    this.networkConnections.Clear();

                    List<String> networkStrings = this.svc.SDRService.getAllIPNetworks(this.label);
                    // IPv6 networks are appended unless the exact same string already came back in
                    // the IPv4 list.
                    foreach (String networkString in this.svc.SDRService.getAllIPV6Networks(this.label))
                    {
                        if (!networkStrings.Contains(networkString))
                        {
                            networkStrings.Add(networkString);
                        }
                    }

                    foreach (String net in networkStrings)
                    {
                        try
                        {
                            String launderedAddress = IPUtils.launderAddress(net);
                            log.Debug("Network to parse2 is: " + net + ", cleaned up it is: " + launderedAddress);

                            if (IPUtils.IsAddressValidForReplication(launderedAddress))
                            {
                                String[] parsedAddress = launderedAddress.Split('/');

                                IPAddress ip = IPAddress.Parse(parsedAddress[0]);
                                int subnetMaskSize = int.Parse(parsedAddress[1]);

                                if (log.IsDebugEnabled)
                                {
                                    log.Debug("Found network: " + ip);
                                }
                                networkConnections.Add(new NetworkConnection(ip, subnetMaskSize));
                            }
                            else
                            {
                                log.Debug("Skipped network: " + launderedAddress);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A malformed entry is logged and skipped, and the remaining networks
                            // are still parsed.
                            log.Error("Bad IP address from server '" + label + "', net = " + net + ": " + ex, ex);
                        }
                    }
                }

                return this.networkConnections;
            }
        }

        public ServiceInformation ServiceInformation
        {
            get
            {
                // Locking on this instance makes concurrent first reads fetch the service
                // information only once. If the fetch throws, the field stays null and the next
                // read tries again.
                lock (this)
                {
                    if (this.serviceInfo == null)
                    {
                        this.serviceInfo = new ServiceInformation(this.svc.SDRService.getServiceInfo(this.label));
                    }
                }

                return this.serviceInfo;
            }
        }

        public MirrorContainerStatus Status
        {
            get
            {
                return this.status;
            }

            set
            {
                if (this.status != value)
                {
                    this.status = value;
                    OnPropertyChanged("Status");
                }
            }
        }


        public bool IsAlive
        {
            get
            {
                return this.isAlive;
            }

            set
            {
                if (this.isAlive != value)
                {
                    this.isAlive = value;
                    OnPropertyChanged("IsAlive");
                }
            }
        }

        public void TakeSnapshot(System.Collections.Generic.List<IVolume> volumes)
        {
            // Volumes are matched by reference against this instance. An empty list passes the
            // check and is sent to the server as is.
            if (volumes.Any((v) => { return v.Server != this; }))
            {
                throw new System.ArgumentException("One or more volumes cannot be snapshotted because they do not belong to this IServer instance");
            }

            this.svc.SDRService.takeSnapshot(this.label, volumes.Select((v) => { return v.Path; }).ToList()); //A 'long' driver-related wait is acceptable here
        }

        public void DropSnapshot(System.Collections.Generic.List<IVolume> volumes)
        {
            // Same ownership check as TakeSnapshot, done before any path reaches the server.
            if (volumes.Any((v) => { return v.Server != this; }))
            {
                throw new System.ArgumentException("One or more volumes cannot have snapshots dropped because they do not belong to this IServer instance");
            }

            this.svc.SDRService.dropSnapshot(this.label, volumes.Select((v) => { return v.Path; }).ToList()); //A 'long' driver-related wait is acceptable here
        }

        public void UpdateStatus()
        {
            // Rolls up the states of this server's volumes and raises Status only when the result
            // differs.
            MirrorContainerStatus newState = StateRollerUpper.CalculateMirrorContainerStatus(volumes);

            if (this.status != newState)
            {
                this.status = newState;
                OnPropertyChanged("Status");
            }
        }

        private void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler outEvent = this.PropertyChanged;

            if (outEvent != null)
            {
                outEvent(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
