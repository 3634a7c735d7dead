/*
 * Chooses the network connections for a set of connection pairs and writes them back into the
 * pairs when the user confirms. ShowDialog first rejects any list in which a pair's first server
 * is also some pair's second server, then opens the window. The constructor keeps the pairs whose
 * first volume is the first pair's, or is linked to it by a shared relationship. It builds
 * deduplicated source and target VolumeX lists and joins them by index into sharedHost rows shown
 * through cvsHosts. The two combo box handlers change one side's subnet filter and chosen
 * connection, then refresh the rows. OnOK copies each row's top listed connection into the
 * matching pairs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Management;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using log4net;
using DorneVik.DataKeeper;
using DataKeeperAPI = DorneVik.DataKeeper.DataKeeperService;

namespace DorneVik.Dialogs
{
    using Microsoft.Win32;

    /// <summary>
    /// Interaction logic for CompleteMirrorPairsWindow.xaml
    /// </summary>
    public partial class CompleteMirrorPairsWindow : Window
    {
        #region Fields ***************************************************************

        static readonly ILog log = LogManager.GetLogger(typeof(CompleteMirrorPairsWindow));

        #endregion Fields

        /// <summary>
        /// Subset of secondary tied to the first pair's first volume; it is the DataContext and the
        /// source of the rows. It keeps secondary's order, so its first item is secondary's first.
        /// </summary>
        List<ConnectionPair> connectionPairs;
        /// <summary>
        /// Full list passed to ShowDialog; OnOK writes the chosen connections and the async choice
        /// into its pairs, and a pair without a matching row keeps its values.
        /// </summary>
        List<ConnectionPair> secondary;
        CollectionViewSource cvsHosts;
        /// <summary>
        /// Rows behind cvsHosts; the source and target of a row are the i-th entries of each list,
        /// not necessarily the two ends of one pair.
        /// </summary>
        List<sharedHost> listSharedHosts;
        /// <summary>
        /// Current filter for each side, replaced by the combo box handlers when a different
        /// connection is picked; they are compared by string form.
        /// </summary>
        NetworkConnection sourceFilter;
        NetworkConnection targetFilter;

        #region Construction *********************************************************

        /// <summary>
        /// Expects secondary to hold at least one pair; ElementAt(0) throws on an empty list, and
        /// the catch below logs the error and throws it on, so the window is not shown.
        /// </summary>
        private CompleteMirrorPairsWindow (DataKeeperService svc, List<ConnectionPair> secondary, ObservableCollection<ConnectionPair> sharedRelations, NetworkConnection ncTarget)
        {
            try
            {
                InitializeComponent ();
                this.secondary = secondary;
                // These two values name the main volume. sharedBuddies holds "server,volume"
                // strings for the opposite end of each shared relationship that touches it, from
                // either side.
                var firstHost = secondary.ElementAt (0).FirstVolume.Server.Name;
                var firstHostVolume = secondary.ElementAt (0).FirstVolume.Name;

                // Get entire list of share volume instances for this host and its volume
                var sharedBuddies = sharedRelations.Where (pair1 => pair1.FirstVolume.Server.Name == firstHost && pair1.FirstVolume.Name == firstHostVolume).Select (pair1 => pair1.SecondVolume.Server.Name + "," + pair1.SecondVolume.Name).ToList ().Union (sharedRelations.Where (pair1 => pair1.SecondVolume.Server.Name == firstHost && pair1.SecondVolume.Name == firstHostVolume).Select (pair1 => pair1.FirstVolume.Server.Name + "," + pair1.FirstVolume.Name)).ToList ();
                // Include all instances shared including the first instance chosen
                connectionPairs = secondary.Where (pair2 => (pair2.FirstVolume.Server.Name == firstHost && pair2.FirstVolume.Name == firstHostVolume) || sharedBuddies.Contains (pair2.FirstVolume.Server.Name + "," + pair2.FirstVolume.Name)).ToList ();

                this.DataContext = connectionPairs;

                // SOURCE HOST AND VOLUME, create source network connection objects

                // Get reference to the main pair, used to set the network filters by default
                ConnectionPair firstPair = connectionPairs.ElementAt (0);
                // Default source filter is the first connection of the main source server; it is
                // replaced once the main volume is handled in the loop below.
                sourceFilter = firstPair.FirstVolume.Server.NetworkConnections.ElementAt (0);
                //
                // If target NC has been set then use it as the filter else go with what the ConnectionPair has.
                //
                if (ncTarget != null)
                {
                    targetFilter = ncTarget;
                }
                else
                {
                    // ElementAt(0) throws when that server has no connections; the catch logs the
                    // error and rethrows it.
                    targetFilter = firstPair.SecondVolume.Server.NetworkConnections.ElementAt (0);
                }
                cvsHosts = Resources["cvsHosts"] as CollectionViewSource;
                listSharedHosts = new List<sharedHost> ();

                List<VolumeX> listSource = new List<VolumeX> ();
                List<VolumeX> listTarget = new List<VolumeX> ();

                foreach (var cp in connectionPairs)
                {
                    if (cp.FirstVolume.Server.NetworkConnections.Count > 0)
                    {
                        VolumeX firstVolume = new VolumeX ();
                        firstVolume.Name = cp.FirstVolume.Name;
                        firstVolume.ServerName = cp.FirstVolume.Server.Name;
                        // The main source volume is filtered against the target side, so its
                        // Networks lists connections on the target filter's subnet first, followed
                        // by the rest. Other source volumes use sourceFilter and list only
                        // connections on its subnet.
                        if (cp.FirstVolume.Server.Name == firstPair.FirstVolume.Server.Name &&
                            cp.FirstVolume.Name == firstPair.FirstVolume.Name)
                        {
                            firstVolume.Filter = targetFilter;
                            firstVolume.MainVolume = true;
                        }
                        else
                        {
                            firstVolume.Filter = sourceFilter;
                        }
                        foreach (var connection in cp.FirstVolume.Server.NetworkConnections)
                        {
                            firstVolume.AddNetwork (connection);
                        }
                        // Duplicates are found by server name and volume name, so a volume in
                        // several pairs gets one entry: the first one built.
                        var found = false;
                        foreach (VolumeX volume in listSource)
                        {
                            if (volume.ServerName == firstVolume.ServerName && volume.Name == firstVolume.Name)
                            {
                                found = true;
                                break;
                            }
                        }
                        if (!found)
                        {
                            listSource.Add (firstVolume);
                        }

                        // connectionPairs starts with firstPair, so the main volume is handled
                        // first, and sourceFilter becomes its top listed connection before any
                        // later source volume takes it. A string "x/y" gives
                        // NetworkConnection("x", "y") after trimming; a string without '/' makes
                        // nc[1] throw.
                        if (firstVolume.MainVolume)
                        {
                            var nc = firstVolume.Networks.ElementAt (0).Split ('/');
                            sourceFilter = new NetworkConnection (nc[0].Trim (), nc[1].Trim ());
                        }

                    }

                    if (cp.SecondVolume.Server.NetworkConnections.Count > 0)
                    {
                        VolumeX secondVolume = new VolumeX ();
                        secondVolume.Name = cp.SecondVolume.Name;
                        secondVolume.ServerName = cp.SecondVolume.Server.Name;
                        secondVolume.Filter = targetFilter;
                        // Only the server name is compared, so every target volume on the first
                        // pair's target server is marked main and lists all its connections, not
                        // just those on the filter's subnet.
                        if (cp.SecondVolume.Server.Name == firstPair.SecondVolume.Server.Name)
                        {
                            secondVolume.MainVolume = true;
                        }
                        foreach (var connection in cp.SecondVolume.Server.NetworkConnections)
                        {
                            secondVolume.AddNetwork (connection);
                        }
                        var found = false;
                        foreach (VolumeX volume in listTarget)
                        {
                            if (volume.ServerName == secondVolume.ServerName && volume.Name == secondVolume.Name)
                            {
                                found = true;
                                break;
                            }
                        }
                        if (!found)
                        {
                            listTarget.Add (secondVolume);
                        }

                    }
                }

                // Select the network connection in selectedNC field that was passed in and not based on filter
                foreach (var vtmp in listTarget)
                {
                    // Networks is the filtered list, so ncTarget is selected only on target
                    // volumes where it passes the filter; SelectedNC then puts it first.
                    if (ncTarget != null && vtmp.Networks != null && vtmp.Networks.Contains (ncTarget.ToString ()))
                    {
                        vtmp.SelectedNC = ncTarget;
                    }
                }

                // Rows join the lists by index, and the extra rows of the longer list get null on
                // the other side. With 2 sources and 3 targets, the third row has a null source.
                for (var i = 0; i < Math.Max (listSource.Count, listTarget.Count); i++)
                {

                    sharedHost host = new sharedHost ();
                    if (i < listSource.Count)
                    {
                        host.source = listSource.ElementAt (i);
                    }
                    if (i < listTarget.Count)
                    {
                        host.target = listTarget.ElementAt (i);
                    }

                    listSharedHosts.Add (host);
                }

                // Can enable the OK button if each host volume has at least 1 NC to select
                var bAllOK = true;
                // Networks is null exactly when a volume lists no connection, so a single such
                // volume keeps OK disabled.
                foreach (VolumeX vol in listSource)
                {
                    if (vol != null)
                    {
                        if (vol.Networks == null)
                        {
                            bAllOK = false;
                        }
                    }
                }
                foreach (VolumeX vol in listTarget)
                {
                    if (vol != null)
                    {
                        if (vol.Networks == null)
                        {
                            bAllOK = false;
                        }
                    }
                }
                okBtn.IsEnabled = bAllOK;

                cvsHosts.Source = listSharedHosts;
            }
            catch (Exception ex)
            {
                log.Warn ("Failed to initialize CompleteMirrorPairsWindow", ex);
                throw;
            }
        }
        #endregion *******************************************************************

        #region Event Handlers *******************************************************

        private void OnCancel (object sender, RoutedEventArgs e)
        {
            Close ();
        }

        /// <summary>
        /// Parses the picked string back into a NetworkConnection and sets it as SelectedNC on each
        /// source volume that owns it. That volume's Networks then shows it first, even if its
        /// filter would leave it out.
        /// </summary>
        private void cboboxSource_OnChanged (object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            try
            {
                if (e.AddedItems.Count > 0)
                {
                    var nc = e.AddedItems[0].ToString ().Split ('/');
                    var selectedNC = new NetworkConnection (nc[0].Trim (), nc[1].Trim ());
                    // Walk host shares sets and align the selected item in the combobox to show first
                    foreach (sharedHost host in listSharedHosts)
                    {
                        if (host.source != null)
                        {
                            if (host.source.UnfilteredNetworks.Contains (selectedNC.ToString ()))
                            {
                                host.source.SelectedNC = selectedNC;
                            }
                        }
                    }
                    // Only a new connection resets the filter. Every source volume then filters on
                    // its subnet; this includes the main volume, which moves from the target
                    // filter to this one. OK is re-evaluated for the source side. VolumeX rebuilds
                    // Networks on each read and raises no change notice, so the view is refreshed.
                    // Picking the current filter again only reorders and does not refresh.
                    if (selectedNC.ToString () != sourceFilter.ToString ())
                    {
                        sourceFilter = selectedNC;
                        // Update the filter on all working VolumeX objects so the filtering works
                        var bAllOK = true;
                        foreach (sharedHost host in listSharedHosts)
                        {
                            if (host.source != null)
                            {
                                host.source.Filter = selectedNC;
                                if (host.source.Networks == null)
                                {
                                    bAllOK = false;
                                }
                            }
                        }
                        okBtn.IsEnabled = bAllOK;
                        // Refresh the big listView in the dialog
                        cvsHosts.View.Refresh ();
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors such as a string without '/' are logged as warnings and not rethrown, so
                // the dialog stays open.
                log.Warn ("Failed to filter connections on source side", ex);
            }
        }

        /// <summary>
        /// Same steps as the source handler for target volumes and targetFilter. Every target
        /// volume was created with targetFilter, so a new pick refilters all of them.
        /// </summary>
        private void cboboxTarget_OnChanged (object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            try
            {
                if (e.AddedItems.Count > 0)
                {
                    var nc = e.AddedItems[0].ToString ().Split ('/');
                    var selectedNC = new NetworkConnection (nc[0].Trim (), nc[1].Trim ());
                    // Walk host shares sets and align the selected item in the combobox to show first
                    foreach (sharedHost host in listSharedHosts)
                    {
                        if (host.target != null)
                        {
                            if (host.target.UnfilteredNetworks.Contains (selectedNC.ToString ()))
                            {
                                host.target.SelectedNC = selectedNC;
                            }
                        }
                    }
                    if (selectedNC.ToString () != targetFilter.ToString ())
                    {
                        targetFilter = selectedNC;
                        // Update the filter on all working VolumeX objects so the filtering works
                        var bAllOK = true;
                        foreach (sharedHost host in listSharedHosts)
                        {
                            if (host.target != null)
                            {
                                host.target.Filter = selectedNC;
                                if (host.target.Networks == null)
                                {
                                    bAllOK = false;
                                }
                            }
                        }
                        okBtn.IsEnabled = bAllOK;
                        // Refresh the big listView in the dialog
                        cvsHosts.View.Refresh ();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Warn ("Failed to filter connections on target side", ex);
            }
        }

        private void OnOK (object sender, RoutedEventArgs e)
        {
            if (secondary != null)
            {
                // The selected item's Tag is compared with the string "true"; any other tag means
                // synchronous.
                var isAsync = ((ComboBoxItem)isAsyncCtrl.SelectedItem).Tag.ToString() == "true";
                foreach (ConnectionPair cp in secondary)
                {
                    // Rows pair the volumes by position, so the pair's target volume may stand in
                    // another row than its source volume.
                    sharedHost targetHost = listSharedHosts.Find (h => h.target != null && h.target.Name == cp.SecondVolume.Name && h.target.ServerName == cp.SecondVolume.Server.Name);
                    // For each row whose source matches the pair's first volume, the top entry of
                    // that source's Networks and of the target row's Networks become the pair's
                    // two connections. The stored connection is therefore the one SelectedNC or
                    // the subnet order placed first. A pair whose target volume has no row is left
                    // unchanged, and Networks[0] throws when that list is null.
                    foreach (sharedHost host in listSharedHosts)
                    {
                        if (host.source != null && targetHost != null)
                        {
                            if (host.source.Name == cp.FirstVolume.Name && host.source.ServerName == cp.FirstVolume.Server.Name)
                            {
                                var nc = host.source.Networks[0].ToString().Split('/');
                                NetworkConnection source = new NetworkConnection(nc[0].Trim(), nc[1].Trim());
                                cp.FirstConnection = source;
                                nc = targetHost.target.Networks[0].ToString ().Split ('/');
                                NetworkConnection target = new NetworkConnection (nc[0].Trim (), nc[1].Trim ());
                                cp.SecondConnection = target;
                                cp.IsAsynchronous = isAsync;
                            }
                        }
                    }
                }
            }
            DialogResult = true;
            Close ();
        }

        #endregion *******************************************************************

        #region Public Methods *******************************************************

        /// <summary>
        /// Returns false without showing the window when the check fails, when the constructor
        /// throws, or when the dialog is not confirmed. A constructor error is logged as a warning
        /// there and again here as an error.
        /// </summary>
        public static bool ShowDialog (DataKeeperService svc, List<ConnectionPair> secondary, ObservableCollection<ConnectionPair> sharedRelations, NetworkConnection ncTarget)
        {
            try
            {
                // Determine that there is not another with same host as the 1st volume
                foreach (var pair in secondary)
                {
                    // Each pair's first server is checked against every pair's second server, its
                    // own included, so a single pair with the same server on both ends is rejected
                    // too.
                    var firstHost = pair.FirstVolume.Server.Name;
                    foreach (ConnectionPair otherpair in secondary)
                    {
                        if (otherpair.SecondVolume.Server.Name.Equals (firstHost))
                        {
                            log.Error ("Failed to create the relationship. This is an invalid configuration and is not supported.");
                            MessageBox.Show (Properties.Resources.MsgBoxErrCreateMirror,
                                Properties.Resources.ApplicationName,
                                MessageBoxButton.OK, MessageBoxImage.Hand);
                            return false;
                        }
                    }
                }

                if (!DataKeeperSnapIn.ShowModalWindow (new CompleteMirrorPairsWindow (svc, secondary, sharedRelations, ncTarget)).GetValueOrDefault ())
                    return false;

                return true;
            }
            catch (Exception ex)
            {
                log.Error ("Failed to show Complete Mirror Pairs dialog", ex);
                return false;
            }
        }

        #endregion *******************************************************************
    }

    /// <summary>
    /// One volume in the dialog: its server and connections, plus the filter and chosen connection
    /// that shape the Networks list the rows display. Networks and UnfilteredNetworks are rebuilt
    /// on every read.
    /// </summary>
    public class VolumeX
    {
        private string name;
        private string servername;
        private bool mainVolume;
        private NetworkConnection filter;
        private NetworkConnection selectedNC;
        /// <summary>
        /// Connections in the order added; both network lists derive from it.
        /// </summary>
        private List<NetworkConnection> networks = new List<NetworkConnection> ();

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }
        public bool MainVolume
        {
            get
            {
                return mainVolume;
            }
            set
            {
                mainVolume = value;
            }
        }

        public string ServerName
        {
            get
            {
                return servername;
            }
            set
            {
                servername = value;
            }
        }

        /// <summary>
        /// A new collection on every read, holding the string form of each added connection
        /// regardless of filter or selection. The combo box handlers test membership against it.
        /// </summary>
        public System.Collections.ObjectModel.Collection<string> UnfilteredNetworks
        {
            get
            {
                System.Collections.ObjectModel.Collection<string> listNetworks = new System.Collections.ObjectModel.ObservableCollection<string> ();
                foreach (NetworkConnection nc in networks)
                {
                    listNetworks.Add (nc.ToString ());
                }
                return listNetworks;
            }
        }

        /// <summary>
        /// With a filter, subnets are compared by their string form. A main volume lists every
        /// connection and inserts matches at the front: networks A(S1), B(S2), C(S1) with an S1
        /// filter give C, A, B. Other volumes list only the matches, here A, C. Without a filter,
        /// all connections are listed in the order added.
        /// </summary>
        public ObservableCollection<string> Networks
        {
            get
            {
                ObservableCollection<string> listNetworks = new ObservableCollection<string> ();
                if (filter != null)
                {
                    IPAddress filtersubnet = Utilities.GetSubnet (filter);
                    foreach (NetworkConnection nc in networks)
                    {
                        if (mainVolume)
                        {
                            //
                            // If this is the main volume (the 1st instance of a HOST and Volume chosen 
                            // to create the userial mirror relationship we need it to be local on the same subnet
                            //
                            if (Utilities.GetSubnet (nc).ToString () == filtersubnet.ToString ())
                            {
                                listNetworks.Insert (0, nc.ToString ());
                            }
                            else
                            {
                                listNetworks.Add (nc.ToString ());
                            }
                        }

                        else if (Utilities.GetSubnet (nc).ToString () == filtersubnet.ToString ())
                        {
                            listNetworks.Add (nc.ToString ());
                        }
                    }
                }
                else
                {
                    foreach (NetworkConnection nc in networks)
                    {
                        listNetworks.Add (nc.ToString ());
                    }
                }

                // The selected connection is moved to the front. It is inserted even when the
                // filter left it out, but only if the list already has an entry.
                if (this.selectedNC != null && listNetworks.Count > 0)
                {
                    //
                    // Reorder the listNetworks to have the selectedNC first
                    //
                    listNetworks.Remove (selectedNC.ToString ());
                    listNetworks.Insert (0, selectedNC.ToString ());
                }

                // An empty result is returned as null, which the dialog tests to disable OK.
                if (listNetworks.Count == 0)
                {
                    return null;
                }
                return listNetworks;
            }
        }

        public NetworkConnection Filter
        {
            get
            {
                return filter;
            }
            set
            {
                filter = value;
            }
        }

        public void AddNetwork (NetworkConnection nc)
        {
            networks.Add (nc);
        }

        /// <summary>
        /// Falls back to the first added connection when none was set, and networks[0] throws when
        /// none were added. Networks reads the field, not this fallback.
        /// </summary>
        public NetworkConnection SelectedNC
        {
            get
            {
                if (selectedNC == null)
                {
                    return networks[0];
                }
                return selectedNC;
            }
            set
            {
                selectedNC = value;
            }
        }
    }


    /// <summary>
    /// One row of the hosts view: a source and a target volume placed side by side by index. Either
    /// one may be null when its list is shorter.
    /// </summary>
    public class sharedHost
	{
        private VolumeX sourceVolume = null;
        private VolumeX targetVolume = null;

        public VolumeX source
        {
            get
            {
                return sourceVolume;
            }
            set
            {
                sourceVolume = value;
            }
        }

        public VolumeX target
        {
            get
            {
                return targetVolume;
            }
            set
            {
                targetVolume = value;
            }
        }

    }
}
