/*
 * A tab page shows one server's driver and service versions, its service start time, name and
 * network connections. It also lists the volumes on other servers that share a relationship with
 * the current mirror's volumes on this server. The server comes from the page's DataContext and
 * the mirror from Refresh. EvalResources recomputes everything when the page loads and on each
 * Refresh, and fills the fields only when both are set. The shared hosts collect, without
 * duplicates, in an observable collection exposed through the cvsShared CollectionViewSource
 * resource, and ClearResources blanks the fields.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using log4net;

using DorneVik.DataKeeper;
using System.Windows.Data;
using DorneVik.Model.DataReplication;
using DorneVik.Model;
using DorneVik.Dialogs;
using DorneVik.Shared;

namespace DorneVik.Views
{
    /// <summary>
    /// Tab page showing server properties and the systems sharing its volumes.
    /// </summary>
    public partial class ServerPropertiesPage : TabItem
    {
        #region Data Members

        /// <summary>
        /// Logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Server.
        /// </summary>
        private IServer server;
        /// <summary>
        /// Only Refresh sets this. Until it does, the mirror is null, so an evaluation triggered by
        /// Loaded shows no server data.
        /// </summary>
        private IMirror mirror;
        /// <summary>
        /// The same instance is cleared and refilled on each evaluation, so a view source bound to
        /// it sees changes made in place.
        /// </summary>
        private ObservableCollection<String> sharedHosts = new ObservableCollection<String>();

        /// <summary>
        /// Commonly used functions
        /// </summary>
        private CommonUtils commonUtils = new CommonUtils();
        #endregion

        #region Constructor

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServerPropertiesPage()
            : base()
        {
            InitializeComponent();
            // Loaded triggers one evaluation with whatever DataContext and mirror are set at that
            // moment.
            this.Loaded += new RoutedEventHandler(ServerPropertiesPage_Loaded);
        }

        void ServerPropertiesPage_Loaded(object sender, RoutedEventArgs e)
        {
            EvalResources();
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Refreshes the view after resource state change.
        /// </summary>
        /// <param name="mirror">Mirror.</param>
        public void Refresh(IMirror mirror)
        {
            this.mirror = mirror;
            EvalResources();
        }

        /// <summary>
        /// Entries are compared after formatting. A server and path reached through several
        /// relationships is therefore listed only once.
        /// </summary>
        private void SetupSharedSystems(String serverName, String path)
        {
            if (!sharedHosts.Contains(commonUtils.formattedStringNoSpaces(serverName, path)))
            {
                sharedHosts.Add(commonUtils.formattedStringNoSpaces(serverName, path));
            }
        }

        public void ClearResources()
        {
            // The view source and the networks list get an empty string, which enumerates no
            // items. The shared-systems label and the sharedHosts collection are left as they are.
            CollectionViewSource cvs = this.Resources["cvsShared"] as CollectionViewSource;
            cvs.Source = "";
            this.ServerDriverInfo.Text = "";
            this.ServerServiceInfo.Text = "";
            this.ServerServiceTime.Text = "";
            this.ServerName.Text = "";
            this.ServerNetworks.ItemsSource = "";
        }

        /// <summary>
        /// Evaluate and iterate through all the items in the Shared Resources.
        /// </summary>
        private void EvalResources()
        {
            // shared becomes true only if at least one relationship in this pass names this
            // server's volume.
            bool shared = false;
            try
            {
                CollectionViewSource cvs = this.Resources["cvsShared"] as CollectionViewSource;
                // The server is read from DataContext on every evaluation, so a new DataContext
                // takes effect on the next Refresh.
                server = this.DataContext as IServer;
                if (this.mirror != null && this.server != null)
                {
                    // The list is cleared only inside this guard. When the mirror or server is
                    // missing, the old entries stay, but shared stays false, so the list is not
                    // shown.
                    sharedHosts.Clear();
                    // For each volume on this server, mirrors matching the current one by both
                    // paths and both server names are found. For each shared relationship of such
                    // a mirror's job, if either side is this server and volume, the other side is
                    // added. For example, with server A and volume P, both (A,P)-(B,Q) and
                    // (B,Q)-(A,P) add B with Q once.
                    foreach (IVolume v in server.Volumes)
                    {
                        foreach (IMirror m in v.Mirrors)
                        {
                            if (m.Source.Path == this.mirror.Source.Path
                                && m.Source.Server.Name == this.mirror.Source.Server.Name
                                && m.Target.Path == this.mirror.Target.Path
                                && m.Target.Server.Name == this.mirror.Target.Server.Name)
                            {
                                foreach (ConnectionPair cp in m.Job.SharedRelationships)
                                {
                                    if (cp.FirstVolume.Server.Name == this.server.Name
                                        && cp.FirstVolume.Path == v.Path)
                                    {
                                        SetupSharedSystems(cp.SecondVolume.Server.Name, cp.SecondVolume.Path);
                                        shared = true;
                                    }
                                    else if (cp.SecondVolume.Server.Name == this.server.Name
                                        && cp.SecondVolume.Path == v.Path)
                                    {
                                        SetupSharedSystems(cp.FirstVolume.Server.Name, cp.FirstVolume.Path);
                                        shared = true;
                                    }
                                }
                            }
                        }
                    }
                    // Version and build are joined with a dot.
                    this.ServerDriverInfo.Text = this.server.ServiceInformation.DriverVersion + "." + this.server.ServiceInformation.DriverBuildNumber;
                    this.ServerServiceInfo.Text = this.server.ServiceInformation.ServiceVersion + "." + this.server.ServiceInformation.ServiceBuildNumber;
                    this.ServerServiceTime.Text = this.server.ServiceInformation.ServiceStartTime.ToString();
                    this.ServerName.Text = this.server.Name;
                    this.ServerNetworks.ItemsSource = this.server.NetworkConnections;

                }
                // The first match always adds to the freshly cleared list, so shared and a
                // non-empty list go together. Otherwise the label and the list are both emptied.
                if (shared && sharedHosts.Count > 0)
                {
                    tbSharedSystemsLabel.Text = DorneVik.Properties.Resources.Label_SharedRelation;
                    cvs.Source = sharedHosts;
                }
                else
                {
                    tbSharedSystemsLabel.Text = "";
                    cvs.Source = "";
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading the server, mirror or relationships is logged, and
                // fields set before the failure keep their new values.
                ServerPropertiesPage.log.Error("ServerPropertiesPage.EvalResources failed with ", ex);
            }
        }
        #endregion
    }
}
