using System;
using System.Collections.Generic;
using System.Net;
using DorneVik.Model.DataReplication;

using System.ComponentModel;

namespace DorneVik.DataKeeper.Simulated
{
    using System.Collections.ObjectModel;
    
    /// <summary>
    /// In-memory server with fixed version and time values and two built-in network connections.
    /// </summary>
    class Server : IServer, INotifyPropertyChanged
    {
        private string label;
        private ServiceInformation serviceInformation;
        private MirrorContainerStatus status;

        public event PropertyChangedEventHandler PropertyChanged;

        // Internal logic
        private ObservableCollection<IVolume> volumes = new ObservableCollection<IVolume>();
        private List<NetworkConnection> networkConnections = new List<NetworkConnection>();

        // Constructor
        internal Server(string label)
        {
            this.label = label;
            // Every server reports the same fixed service information regardless of its label.
            ServiceInfo info = new ServiceInfo(0, "test service", "release", "7.0", "1024", "7.0", "1024", 0, "MYTESTSERVER", 9999);
            serviceInformation = new ServiceInformation(info);
            // Each server starts with the same two /24 connections, so addresses repeat across
            // servers.
            networkConnections.Add(new NetworkConnection(IPAddress.Parse("192.168.22.50"), 24));
            networkConnections.Add(new NetworkConnection(IPAddress.Parse("172.17.108.96"), 24));

        }

        internal void AddVolume(IVolume volume)
        {
            (volume as Volume).server = this;
            this.volumes.Add(volume);
        }

        // Public interface, as defined by IServer
        /// <summary>
        /// Gets an IP address or resolvble host name for the server.
        /// </summary>
        public string Address
        {
            // Address and Name share the label field, so setting Name changes Address too.
            get
            {
                return this.label;
            }
        }


        /// <summary>
        /// Gets information about the DataKeeper service running on this machine
        /// </summary>
        public ServiceInformation ServiceInformation
        {
            get
            {
                return this.serviceInformation;
            }
        }


        /// <summary>
        /// Gets the build number of the DataKeeper kernel driver.
        /// </summary>
        public string DriverBuildNumber
        {
            get
            {
                return "2.3";
            }
        }


        /// <summary>
        /// Gets the version number of the DataKeeper kernel driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                return "1.6";
            }
        }


        /// <summary>
        /// Gets the last modification time of the driver interface (the binary file itself)
        /// </summary>
        public DateTime LastModifiedTime
        {
            get
            {
                // Relative to the current clock, so the value differs on every read.
                return DateTime.Now - TimeSpan.FromDays(3);
            }
        }


        /// <summary>
        /// Gets a collection of IP addresses that the server has available, paired with their netmask.
        /// </summary>
        public List<NetworkConnection> NetworkConnections
        {
            get
            {
                return this.networkConnections;
            }
            set
            {
                this.networkConnections = value;
            }
        }

        private void OnPropertyChanged(string propertyName)
        {
            // Notify anyone listening that a PropertyChanged event has fired
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Gets the build number of the DataKeeper service.
        /// </summary>
        public string ServiceBuildNumber
        {
            get
            {
                return "3.2";
            }
        }


        /// <summary>
        /// Gets the build type of the DataKeeper service.
        /// </summary>
        public string ServiceBuildType
        {
            get
            {
                return "Type";
            }
        }


        /// <summary>
        /// Gets the build description of the DataKeeper service.
        /// </summary>
        public string ServiceDescription
        {
            get
            {
                return "This is the service description";
            }
        }


        /// <summary>
        /// Gets the service start time.
        /// </summary>
        public DateTime ServiceStartTime
        {
            get
            {
                // Also recomputed on every read: always six days before now.
                return DateTime.Now - TimeSpan.FromDays(6);
            }
        }


        /// <summary>
        /// Gets the version number of the DataKeeper service.
        /// </summary>
        public string ServiceVersion
        {
            get
            {
                return "2.0";
            }
        }


        /// <summary>
        /// Gets the collection of physical and logical volumes on the server
        /// </summary>
        public ObservableCollection<IVolume> Volumes
        {
            get
            {
                return this.volumes;
            }
            // Replacing the collection leaves the server field of the new volumes unset; only
            // AddVolume sets it.
            set
            {
                this.volumes = value;
            }
        }

        /// <summary>
        /// Gets or sets the label assigned to the server
        /// </summary>

        public string Name 
        { 
            get
            {
                return this.label;
            }
            set
            {
                this.label = value;
                this.OnPropertyChanged("Name");
                this.OnPropertyChanged("Address");
            }
        }

        public MirrorContainerStatus Status
        {
            get
            {
                return status;
            }
        }

        public bool IsAlive
        {
            get
            {
                return true;
            }
        }

        public void TakeSnapshot(List<IVolume> volumes)
        {
            // do nothing 
        }

        public void DropSnapshot(List<IVolume> volumes)
        {
            // do nothing 
        }
    }
}
