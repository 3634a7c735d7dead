/*
 * Runs a two-page wizard that changes which systems share a mirror's source and target volumes,
 * then applies the user's choices to the job's shared relationships. ShowDialog opens the wizard
 * modally and, on an OK result, works out from each page's checked list which volumes to unshare
 * and which to newly share. It then removes sources, removes targets, adds sources and adds
 * targets, stopping when a step reports failure. Each change runs on a BackgroundWorker behind a
 * progress window, and BlockingDelay then waits for the text of the job's potential mirrors to
 * change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

using log4net;

using DorneVik.DataKeeper;
using DorneVik.DAO.DataReplication.Exception;
using DorneVik.Dialogs;
using DorneVik.Properties;

namespace DorneVik.Dialogs.SharedVolumes
{
    /// <summary>
    /// Manage shared volumes wizard
    /// </summary>
    public partial class SharedVolumesWizard : NavigationWindow
    {
        /// <summary>
        /// Our instance logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(SharedVolumesWizard));

        /// <summary>
        /// Keep a local reference to the service
        /// over the wizard's lifespan.
        /// </summary>
        internal DataKeeperService service;

        /// <summary>
        /// wizard page container
        /// </summary>
        internal SharedSourceVolumesPage pageSources;

        /// <summary>
        /// wizard page container
        /// </summary>
        internal SharedTargetVolumesPage pageTargets;

        /// <summary>
        /// constructor of wizard
        /// </summary>
        SharedVolumesWizard(DataKeeperService service, IMirror mirror)
        {
            this.service = service;

            InitializeComponent();

            // Both pages are created up front and kept, so ShowDialog can read their sharedVolumes
            // lists after the window has closed.
            pageSources = new SharedSourceVolumesPage(this, mirror);
            pageTargets = new SharedTargetVolumesPage(this, mirror);

            // LoadCompleted is subscribed before the first Navigate so that the source page's
            // EnteringPage also runs for the initial load.
            NavigationService.LoadCompleted += OnNavigationLoadCompleted;
            NavigationService.Navigate(pageSources);
        }

        void OnLoaded(object sender, RoutedEventArgs e)
        {
            DataKeeperSnapIn.EnsureTopness(this);
        }

        void OnNavigationLoadCompleted(object sender, NavigationEventArgs e)
        {
            // This handler runs after every completed navigation, forward or back, so an
            // IWizardPage refreshes each time it is shown. Content that is not an IWizardPage is
            // ignored.
            IWizardPage wizardPage = e.Content as IWizardPage;
            if (wizardPage != null) {
                wizardPage.EnteringPage();
            }
        }

        /// <summary>
        /// Creates the shared relationship for the first volume of sharedVolumesToAdd and returns
        /// false if the user cancels or an error is shown. The pair built from that volume is the
        /// primary. The secondary pairs start as the relationships the service computes from the
        /// mirror's own pair and the two allShared lists. On a MissingConnectionsException the user
        /// is asked to complete the pairs, and the loop retries with the same primary and the pairs
        /// from the exception. Any other error ends the loop.
        /// </summary>
        private static bool AddSharedVolumes(DataKeeperService service, IMirror mirror,
            IEnumerable<SharedVolumeSystem> sharedVolumesToAdd,
            List<ConnectionPair> allSharedSources,
            List<ConnectionPair> allSharedTargets,
            bool isSource)
        {
            bool isComplete = false;
            ConnectionPair primary = null;
            List<ConnectionPair> secondary = new List<ConnectionPair>();
            List<ConnectionPair> newRelations = new List<ConnectionPair>();
            List<ConnectionPair> newSecondary = new List<ConnectionPair>();
            bool isStatusOK = true;
            // With nothing to add, the loop is skipped and true is returned.
            if (sharedVolumesToAdd.Count() > 0)
            {
                // The worker lambdas capture these locals, so secondary, newRelations and primary
                // carry over from one pass to the next retry. isComplete and isStatusOK are set
                // only in the completion handler.
                while (!isComplete)
                {
                    if (primary == null && sharedVolumesToAdd.Count() > 0)
                    {
                        SharedVolumeSystem currentVol = sharedVolumesToAdd.First();
                        sharedVolumesToAdd = sharedVolumesToAdd.Skip(1);
                        if (isSource)
                        {
                            // The chosen volume, with the connection picked for it in the wizard,
                            // is paired with the mirror's source end for sources and with its
                            // target end for targets.
                            primary = new ConnectionPair(mirror.Source, mirror.SourceNetworkConnection, currentVol.Volume, currentVol.SelectedConnection, false, true);
                        }
                        else
                        {
                            primary = new ConnectionPair(mirror.Target, mirror.TargetNetworkConnection, currentVol.Volume, currentVol.SelectedConnection, false, true);
                        }
                    }
                    BackgroundWorker worker = new BackgroundWorker();
                    worker.DoWork += (s, e) =>
                    {
                        System.Threading.Thread.Sleep(3000);
                        // Required relationships are fetched only while newRelations is empty,
                        // which is normally the first pass. A retry keeps them and works from the
                        // secondary list that the exception supplied.
                        if (newRelations.Count == 0)
                        {
                            ConnectionPair cp = new ConnectionPair(mirror.Source, mirror.SourceNetworkConnection, mirror.Target, mirror.TargetNetworkConnection, mirror.IsAsynchronous, false);
                            //This get all the required relationships of all the systems sharing volumes, good first pass but not enough
                            newRelations = service.GetAllRequiredRelationships(cp, allSharedSources, allSharedTargets);
                            secondary.AddRange(newRelations);
                        }
                        if (log.IsDebugEnabled)
                        {
                            log.Debug(stringOfConnectionPairs(secondary, "secondary relationships for shared relationship creation"));
                        }
                        // Pairs are removed from a copy because removing from secondary during the
                        // foreach over it would throw.
                        newSecondary = secondary.ToList();
                        foreach (ConnectionPair cp in secondary)
                        {
                            // Only pairs with both connections set are filtered, so a pair missing
                            // a connection is always passed on. A pair is dropped if it joins the
                            // same two volumes as primary in either direction, or if it is
                            // Equivalent to a pair already in the job's potential mirrors.
                            if (cp.FirstConnection != null && cp.SecondConnection != null)
                            {
                                if (pairsMatch(cp, primary))
                                {
                                    newSecondary.Remove(cp);
                                }
                                else
                                {
                                    foreach (ConnectionPair existingPair in mirror.Job.PotentialMirrors)
                                    {
                                        if (cp.Equivalent(existingPair))
                                        {
                                            newSecondary.Remove(cp);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        if (log.IsDebugEnabled)
                        {
                            log.Debug(stringOfConnectionPairs(newSecondary, "secondary relationships for shared relationship creation"));
                        }
                        // The snapshot is taken before CreateMirror so that BlockingDelay compares
                        // against the state before this change. Taken afterwards, it could already
                        // contain the change and make the wait run its full minute.
                        string compareString = stringOfConnectionPairs(mirror.Job.PotentialMirrors, "Compare");
                        service.CreateMirror(mirror.Job, primary, newSecondary);
                        if (!BlockingDelay(compareString, mirror))
                        {
                            // This exception becomes e.Error, and the general catch below reports
                            // it with the create-mirror message.
                            throw new ApplicationException("Timeout to update the mirror has been exceeded");
                        }
                    };
                    // BackgroundWorker raises RunWorkerCompleted on the thread that started it
                    // when a dispatcher context exists, which is why this handler can show windows
                    // and message boxes.
                    worker.RunWorkerCompleted += (sender, e) =>
                    {
                        if (e.Error == null)
                        {
                            isComplete = true;
                        }
                        else
                        {
                            if (log.IsDebugEnabled)
                            {
                                log.Debug("Error is " + e.Error);
                            }
                            try
                            {
                                if (e.Error is MissingConnectionsException)
                                {
                                    MissingConnectionsException ex = e.Error as MissingConnectionsException;
                                    // The exception's pairs replace secondary, and the next pass
                                    // filters them and sends them to CreateMirror.
                                    secondary = ex.ConnectionPairs;
                                    if (log.IsDebugEnabled)
                                    {
                                        foreach (ConnectionPair cp in secondary)
                                        {
                                            log.DebugFormat("secondary relationship from exception: {0}:{1} <=> {2}:{3}",
                                                cp.FirstVolume.Server.Name, cp.FirstVolume.Path,
                                                cp.SecondVolume.Server.Name, cp.SecondVolume.Path);
                                        }
                                    }
                                    // Only the reported pairs not in newRelations, as judged by
                                    // Except's equality, are offered to the user, together with
                                    // the job's shared relationships and the primary's second
                                    // connection. A false result ends the loop with failure; a
                                    // true result leaves isComplete false, so the loop retries.
                                    if (!CompleteMirrorPairsWindow.ShowDialog(service, secondary.Except(newRelations).ToList(), mirror.Job.SharedRelationships, primary.SecondConnection))
                                    {
                                        isComplete = true;
                                        isStatusOK = false;
                                    }
                                }
                                else
                                {
                                    // Rethrowing sends every other worker error to the catch
                                    // clauses below. The two specific clauses must stay ahead of
                                    // the general Exception clause.
                                    throw e.Error;
                                }
                            }
                            catch (VolumeAlreadyAssignedException ex)
                            {
                                log.Error("Failed to create the relationship.  The volume is already assigned to another job.", ex);
                                isComplete = true;
                                MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirrorVolumeAlreadyAssigned, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
                                isStatusOK = false;
                            }
                            catch (InvalidConfigurationException ex)
                            {
                                log.Error("Failed to create the relationship.  The relationship count doesn't match the number of systems.", ex);
                                isComplete = true;
                                MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
                                isStatusOK = false;
                            }
                            catch (Exception ex)
                            {
                                log.Error("Failed to create the relationship or prompt to complete mirror pairs.", ex);
                                isComplete = true;
                                MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
                                isStatusOK = false;
                            }
                        }
                        // The progress window is dismissed on every outcome: success, retry or
                        // failure.
                        ProgressWindow.Dismiss();
                    };

                    worker.RunWorkerAsync();

                    // The worker is started before the progress window is shown. The loop then
                    // re-tests isComplete, which only the completion handler sets.
                    ProgressWindow.DisplayProgress(DorneVik.Properties.Resources.NewMirrorWizard_ProgressTitle, DorneVik.Properties.Resources.NewMirrorWizard_ProgressDescription);
                }//end while loop
            }
            return isStatusOK;
        }

        /// <summary>
        /// Runs all removals in sequence on one worker and waits after each one for the job's
        /// potential mirrors to change. A timeout or service error stops the remaining removals, is
        /// logged and shown, and makes the method return false. An empty sequence returns true
        /// without starting a worker.
        /// </summary>
        private static bool RemoveSharedVolumes(DataKeeperService service, IMirror mirror,
            IEnumerable<SharedVolumeSystem> sharedVolumesToRemove)
        {
            // Determine existing (current) shared nodes to unshared
            bool isStatusOk = true;
            if (sharedVolumesToRemove.Count() > 0)
            {
                BackgroundWorker worker = new BackgroundWorker();
                worker.DoWork += (s, e) =>
                {
                    foreach (var item in sharedVolumesToRemove)
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.DebugFormat("Removing shared volume: {0}:{1}@{2}", item.Volume.Server.Name, item.Volume.Path, item.SelectedConnection);
                        }

                        // A snapshot is taken before each removal, so each wait detects that
                        // removal's own change.
                        string compareString = stringOfConnectionPairs(mirror.Job.PotentialMirrors, "Compare");
                        service.RemoveSharedVolume(mirror.Job, mirror.Source, item.Volume);
                        if (!BlockingDelay(compareString, mirror))
                        {
                            throw new ApplicationException("Timeout to update the mirror has been exceeded");
                        }
                    }
                };

                worker.RunWorkerCompleted += (sender, e) =>
                {
                    if (e.Error == null)
                    {
                        isStatusOk = true;
                    }
                    else
                    {
                        log.Error("Failed to update relationship and remove shared nodes. ", e.Error);
                        isStatusOk = false;
                        MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    ProgressWindow.Dismiss();
                };

                worker.RunWorkerAsync();

                ProgressWindow.DisplayProgress(DorneVik.Properties.Resources.NewMirrorWizard_ProgressTitle, DorneVik.Properties.Resources.NewMirrorWizard_ProgressDescription);
            }
            // isStatusOk starts true, and only the completion handler sets it false.
            return isStatusOk;
        }

        /// <summary>
        /// The constructor is private, so this is the only way to open the wizard. Any exception
        /// thrown while building or showing it, or while applying changes, is logged and reported
        /// with the generic create-mirror message instead of being rethrown.
        /// </summary>
        public static void ShowDialog(DataKeeperService service, IMirror mirror)
        {
            try
            {
                var wizard = new SharedVolumesWizard(service, mirror);
                bool? modalResult = DataKeeperSnapIn.ShowModalWindow(wizard);
                // GetValueOrDefault treats a null result like false, so closing without confirming
                // applies nothing.
                if (modalResult.GetValueOrDefault())
                {
                    // Selected volumes from each dialog
                    ListView sources = wizard.pageSources.sharedVolumes;
                    ListView targets = wizard.pageTargets.sharedVolumes;
                    // These LINQ queries are deferred. Each use re-reads IsSelected and
                    // job.SharedRelationships at that moment, so results after the removals can
                    // differ from those before.
                    IEnumerable<SharedVolumeSystem> newSources = from item in sources.Items.Cast<SharedVolumeSystem>() where item.IsSelected select item;
                    IEnumerable<SharedVolumeSystem> newTargets = from item in targets.Items.Cast<SharedVolumeSystem>() where item.IsSelected select item;
                    // Filter out volumes from each dialog that are NOT already in a shared relationship with this mirror's source or target volume
                    IEnumerable<SharedVolumeSystem> newSourcesOnly = from item in sources.Items.Cast<SharedVolumeSystem>() where item.IsSelected && !areInSharedRelationship(mirror.Job, item.Volume, mirror.Source) select item;
                    // Example: if T1 is shared and checked, T2 is newly checked and T3 is shared
                    // but unchecked, then newTargets is {T1,T2}, newTargetsOnly is {T2} and
                    // removedTargetsOnly is {T3}.
                    IEnumerable<SharedVolumeSystem> newTargetsOnly = from item in targets.Items.Cast<SharedVolumeSystem>() where item.IsSelected && !areInSharedRelationship(mirror.Job, item.Volume, mirror.Target) select item;
                    // Filter out servers from each dialog that are already in a shared relationship with this mirror's source or target volume but unselected
                    IEnumerable<SharedVolumeSystem> removedSourcesOnly = from item in sources.Items.Cast<SharedVolumeSystem>() where !item.IsSelected && areInSharedRelationship(mirror.Job, item.Volume, mirror.Source) select item;
                    IEnumerable<SharedVolumeSystem> removedTargetsOnly = from item in targets.Items.Cast<SharedVolumeSystem>() where !item.IsSelected && areInSharedRelationship(mirror.Job, item.Volume, mirror.Target) select item;

                    // These lists become the allShared arguments of AddSharedVolumes, as pairs
                    // with the mirror's own end.
                    List<ConnectionPair> newSharedSources = new List<ConnectionPair>();
                    List<ConnectionPair> newSharedTargets = new List<ConnectionPair>();
                    foreach (var item in newSources)
                    {
                        if (!removedSourcesOnly.Contains(item))
                        {
                            newSharedSources.Add(new ConnectionPair(mirror.Source, mirror.SourceNetworkConnection, item.Volume, item.SelectedConnection, true, true));
                        }
                    }
                    foreach (var item in newTargets)
                    {
                        // New targets are left out here and appended only after the sources are
                        // added. In the example, newSharedTargets starts as {T1}.
                        if (!removedTargetsOnly.Contains(item) && !newTargetsOnly.Contains(item))
                        {
                            newSharedTargets.Add(new ConnectionPair(mirror.Target, mirror.TargetNetworkConnection, item.Volume, item.SelectedConnection, true, true));
                        }
                    }

                    // Removals run before additions, and each step runs only if the previous one
                    // returned true.
                    bool operationComplete = RemoveSharedVolumes(service, mirror, removedSourcesOnly);
                    if (operationComplete)
                    {
                        operationComplete = RemoveSharedVolumes(service, mirror, removedTargetsOnly);
                    }
                    if (operationComplete)
                    {
                        operationComplete = AddSharedVolumes(service, mirror, newSourcesOnly, newSharedSources, newSharedTargets, true);
                    }
                    if (operationComplete)
                    {
                        // A new target is appended only if no Equivalent pair is already listed.
                        // In the example, T2's pair is added, so the target add sees {T1,T2}.
                        foreach (var item in newTargetsOnly)
                        {
                            if (!removedTargetsOnly.Contains(item))
                            {
                                ConnectionPair cp = new ConnectionPair(mirror.Target, mirror.TargetNetworkConnection, item.Volume, item.SelectedConnection, true, true);
                                bool found = false;
                                foreach (ConnectionPair pair in newSharedTargets)
                                {
                                    if (pair.Equivalent(cp))
                                    {
                                        found = true;
                                        break;
                                    }
                                }
                                if (!found)
                                {
                                    newSharedTargets.Add(cp);
                                }
                            }
                        }
                        // Failures here are reported to the user inside AddSharedVolumes itself.
                        AddSharedVolumes(service, mirror, newTargetsOnly, newSharedSources, newSharedTargets, false);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to show the manage shared nodes wizard or add the given relationships", ex);
                MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Returns true if any of the job's shared relationships links the two volumes in either
        /// order, matching by path and server name rather than by object.
        /// </summary>
        private static bool areInSharedRelationship(IJob job, IVolume vol1, IVolume vol2)
        {
            // iterate the shared relationships and see if there's a direct match between supplied volumes (servers included)
            return job.SharedRelationships.Count(sr => (sr.FirstVolume.Path == vol1.Path && sr.FirstVolume.Server.Name == vol1.Server.Name && sr.SecondVolume.Path == vol2.Path && sr.SecondVolume.Server.Name == vol2.Server.Name)
                || (sr.FirstVolume.Path == vol2.Path && sr.FirstVolume.Server.Name == vol2.Server.Name && sr.SecondVolume.Path == vol1.Path && sr.SecondVolume.Server.Name == vol1.Server.Name)) > 0;
        }

        /// <summary>
        /// Uses the same either-order test on the volume ends of two pairs; the connections are not
        /// compared. It keeps the primary out of the secondary list.
        /// </summary>
        private static bool pairsMatch(ConnectionPair pair1, ConnectionPair pair2)
        {
            return (pair1.FirstVolume.Path == pair2.FirstVolume.Path && pair1.FirstVolume.Server.Name == pair2.FirstVolume.Server.Name
                && pair1.SecondVolume.Path == pair2.SecondVolume.Path && pair1.SecondVolume.Server.Name == pair2.SecondVolume.Server.Name)
                || (pair1.FirstVolume.Path == pair2.SecondVolume.Path && pair1.FirstVolume.Server.Name == pair2.SecondVolume.Server.Name
                && pair1.SecondVolume.Path == pair2.FirstVolume.Path && pair1.SecondVolume.Server.Name == pair2.FirstVolume.Server.Name);
        }

        /// <summary>
        /// The text serves as a debug dump and as the snapshot that BlockingDelay compares, so any
        /// change in the count, order or ToString of the pairs changes it. For two pairs A and B,
        /// the output is a header naming the label, then the lines "    A" and "    B", then "), 2
        /// pairs.".
        /// </summary>
        private static string stringOfConnectionPairs(System.Collections.Generic.IEnumerable<ConnectionPair> pairs, string label)
        {
            int count = 0;
            System.Text.StringBuilder sb = new System.Text.StringBuilder("\nIEnumerable<ConnectionPair> dump for ", 256);
            sb.AppendFormat("\"{0}\" (\n", label);
            foreach (ConnectionPair cp in pairs)
            {
                sb.AppendFormat("    {0}\n", cp.ToString());
                count++;
            }
            sb.AppendFormat("), {0} pairs.\n\n", count);
            return sb.ToString();
        }

        /// <summary>
        /// Waits for another system's replicated change to show up in the job's potential mirrors.
        /// It compares a text snapshot taken before the call with fresh snapshots. It polls once a
        /// second for at most 60 passes, so about a minute. It returns false only when the last
        /// snapshot still shows no change. For example, a change seen on the 5th poll leaves
        /// waitCount at 5 and returns true.
        /// </summary>
        private static bool BlockingDelay(string potentialStringBefore, IMirror mirror)
        {
            /*
             * Notes:
             * Because the Mirrors might be created on multiple systems simultaneously, it's not possible to know when they will all have
             * been loaded, so this work-around simply checks for at least a change to the PotentialMirrors, which should be caused by
             * multiple entries in shared_relationships, assuming that the database and collection are not quiet, indicating that at least
             * one relationship has been replicated. We will wait for a reasonable timeout for this change.
             */

            int waitCount = 0;
            // The label must match the callers' label "Compare"; otherwise the strings would
            // differ at once and the method would return true without waiting. If the change has
            // already happened, the loop never sleeps.
            string stringNow = stringOfConnectionPairs(mirror.Job.PotentialMirrors, "Compare");
            while (potentialStringBefore.Equals(stringNow) && waitCount < 60)
            {
                System.Threading.Thread.Sleep(1000);
                stringNow = stringOfConnectionPairs(mirror.Job.PotentialMirrors, "Compare");
                waitCount++;
            }

            // A change seen on the 60th poll counts too.
            return !potentialStringBefore.Equals(stringNow);
        }
    }
}
