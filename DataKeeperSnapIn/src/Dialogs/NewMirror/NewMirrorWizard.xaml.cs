using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Navigation;
using System.ComponentModel;
using System.Threading;
using System.IO;
using DorneVik.DataKeeper;
using DorneVik.DataKeeper.SDR;
using DorneVik.Dialogs;
using log4net;

namespace DorneVik.Dialogs.NewMirror
{
	/// <summary>
	/// Wizard for creating new mirrors
	/// </summary>
	public partial class NewMirrorWizard : NavigationWindow
	{
		/// <summary>
		/// Logger shared by the wizard and its ShowDialog flow.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(typeof(NewMirrorWizard));

		// used by child classes to access the common service of all pages
		internal DataKeeperService service;

		// All wizard's pages

		// Source Page
		internal NewMirrorSource pageSource;

		// Shared Source (IP Address Moving) Page
		internal NewMirrorSharedSource pageSharedSource;

		// Target Page
		internal NewMirrorTarget pageTarget;

		// Shared Target (IP Address Moving) Page
		internal NewMirrorSharedTarget pageSharedTarget;

		// Mirror (Sync / Async) Page
		internal NewMirrorDetails pageDetails;

		// Private constructor
		private NewMirrorWizard(DataKeeperService service)
		{
			this.service = service;

			// Initialize controls

			InitializeComponent();

			// Initialize pages
			
			pageSource = new NewMirrorSource(this);
			// All pages are built up front because the pages read each other's selections, e.g.
			// the target page reads the source and shared source pages.
			pageSharedSource = new NewMirrorSharedSource(this);
			pageTarget = new NewMirrorTarget(this);
			pageSharedTarget = new NewMirrorSharedTarget(this);
			pageDetails = new NewMirrorDetails(this);

			// Init event handlers

			NavigationService.LoadCompleted += OnNavigationLoadCompleted;

			// Navigate to first page
			
			NavigationService.Navigate(pageSource);
		}

		/// <summary>
		/// DataKeeper window is very small by default and only gets larger when you open a dialog.
		/// Solve this by pre-emptively making ourselves as large as a dialog.
		/// </summary>
		/// <param name="sender">Window</param>
		/// <param name="e">Loaded event</param>
		private void OnLoaded(object sender, RoutedEventArgs e)
		{
			DataKeeperSnapIn.EnsureTopness(this);
		}

		/// <summary>
		/// Handle loading page navigation events
		/// </summary>
		/// <param name="sender">Nivigation source</param>
		/// <param name="e">Navigation event arguments</param>
		private void OnNavigationLoadCompleted(object sender, NavigationEventArgs e)
		{
			// Raised on every navigation, including going back, so EnteringPage runs each time a
			// page is shown.
			var page = e.Content as IWizardPage;
			if (page != null)
			{
				page.EnteringPage();
			}
		}
		/// <summary>
		/// Show a new mirror wizard window
		/// </summary>
		/// <param name="service">DataKeeper object for service</param>
		/// <param name="job">Parent job</param>
		/// <returns>New mirror object</returns>
		public static void ShowDialog(DataKeeperService service, IJob job)
		{
			ConnectionPair primary;
			var secondary = new List<ConnectionPair>();
			List<ConnectionPair> sharedSources;
			List<ConnectionPair> sharedTargets;
			List<ConnectionPair> newRelations = new List<ConnectionPair>();
			IMirror mirror;
			bool isComplete;
			
			try
			{
				NewMirrorWizard wizard = new NewMirrorWizard(service);

				// verify user actually created a new mirror

				if (DataKeeperSnapIn.ShowModalWindow(wizard) == true)
				{
					// Page selections are read after the modal window has closed, which needs the
					// page objects to stay alive.
					primary = new ConnectionPair(wizard.pageSource.volumes.SelectedValue as IVolume, wizard.pageSource.networkConnections.SelectedValue as NetworkConnection, 
						wizard.pageTarget.volumes.SelectedValue as IVolume, wizard.pageTarget.networkConnections.SelectedValue as NetworkConnection, wizard.pageDetails.isAsync.IsChecked.GetValueOrDefault() /*mirrorTypeAsync*/);

					secondary = new List<ConnectionPair>();

					sharedSources = new List<ConnectionPair>();
					foreach (SharedVolumeSystem sharedVolSys in wizard.pageSharedSource.sharedVolumes.Items)
					{
						if (sharedVolSys.IsSelected)
						{
							sharedSources.Add(new ConnectionPair(wizard.pageSource.volumes.SelectedValue as IVolume, wizard.pageSource.networkConnections.SelectedValue as NetworkConnection, sharedVolSys.Volume, sharedVolSys.SelectedConnection, true, true));
						}
					}

					sharedTargets = new List<ConnectionPair>();
					foreach (SharedVolumeSystem sharedVolSys in wizard.pageSharedTarget.sharedVolumes.Items)
					{
						if (sharedVolSys.IsSelected)
						{
							sharedTargets.Add(new ConnectionPair(wizard.pageTarget.volumes.SelectedValue as IVolume, wizard.pageTarget.networkConnections.SelectedValue as NetworkConnection, sharedVolSys.Volume, sharedVolSys.SelectedConnection, true, true));
						}
					}

					// User selected a pair otherwise the mirror creation will not have happened.  Create the mirror.

					isComplete = false;
					mirror = null;

					// Each pass starts one worker. isComplete is set only in its completion
					// handler: on success, on a cancelled connection prompt, or after an error
					// message.
					while (false == isComplete)
					{
						// Read on the UI thread before the worker starts, because WPF controls
						// cannot be touched from the worker thread. Non-numeric bandwidth text
						// throws FormatException, which the outer catch reports.
						int compression = (int)(wizard.pageDetails.compression.Value);
						int maxBandwidth = int.Parse(wizard.pageDetails.maxBandwidth.Text);

						// Use a background task to create the relationship if the criteria are met.
						// Specifically - if the job does not have a relationship defined for the primary source and target

						BackgroundWorker worker = new BackgroundWorker();

						worker.DoWork += (s, e) =>
						{
							Thread.Sleep(3000);
							// we don't know if a relationship already exists so get the relationship from the backend
							// which will give us the existing relationship or required relationship

							if (newRelations.Count == 0)
                            {
								// Fetched only on the first pass. Later passes reuse secondary,
								// which may have been replaced by a MissingConnectionsException's
								// pairs.
								newRelations = service.GetAllRequiredRelationships(primary, sharedSources, sharedTargets);
								secondary.AddRange(newRelations);
							}

							if (log.IsDebugEnabled == true)
							{
								foreach (ConnectionPair pair in secondary)
								{
									log.DebugFormat("required secondary relationship: {0}:{1} <=> {2}:{3}", pair.FirstConnection, pair.FirstVolume.Path,
										pair.SecondConnection, pair.SecondVolume.Path);
								}
							}

							// Determine if there is already a relationship among the systems with which we're mirroring
							// We can find pre-existing relationships by comparing the relationships to be created
							// (in the secondary list) to the ones already on the job.

							// Iterate over the secondary list and remove any relationship that is also
							// a potential mirror on the job since we don't need to create the mirrors again.

							List<ConnectionPair> relationshipsToCreate = secondary.ToList();
							foreach (ConnectionPair pair in secondary)
							{
								// if an IP address is not used for either the source or target
								// then we can compare; if either is empty then we'll want to bypass this and
								// just attempt to create the relationship (which the backend will fail)

								if (pair.FirstConnection != null && pair.SecondConnection != null)
								{
									foreach (ConnectionPair existingMirror in job.PotentialMirrors)
									{
										if (pair.Equivalent(existingMirror))
										{
											// already exists so no need to create it
											relationshipsToCreate.Remove(pair);
											// One match is enough. Remove drops only the first
											// equal pair.
											break;
										}
									}
								}
							}

							// create the mirrors

							mirror = service.CreateMirror(job, primary, relationshipsToCreate);

							// configure the mirror's settings

							mirror.Compression = compression;
							mirror.MaxBandwidthKbps = maxBandwidth;
						};

						// BackgroundWorker raises this on the thread that called RunWorkerAsync,
						// so showing message boxes and dialogs here is allowed.
						worker.RunWorkerCompleted += (sender, e) =>
						{
							if (e.Error == null)
							{
								isComplete = true;
							}
							else
							{
								if (log.IsDebugEnabled == true)
								{
									log.Debug("Error is " + (e.Error == null ? "null" : e.Error.ToString()));
								}

								try
								{
									MissingConnectionsException ex = e.Error as MissingConnectionsException;

									// Our background worker only knows about unexpected exception
									// Missing connection exceptions are handled on the UI
									// To achieve this we simply shuffle it back and then forth

									if (ex != null)
									{
										// The next pass builds relationshipsToCreate from these
										// pairs.
										secondary = ex.ConnectionPairs;
										if (log.IsDebugEnabled == true)
										{
											foreach (ConnectionPair pair in secondary)
											{
												log.DebugFormat("secondary relationship from exception: {0}:{1} <=> {2}:{3}", pair.FirstVolume.Server.Name, pair.FirstVolume.Path,
													pair.SecondVolume.Server.Name, pair.SecondVolume.Path);
											}
										}

										// Loop around again unless the user cancels the operation

										bool continueMonitoring = CompleteMirrorPairsWindow.ShowDialog(service, secondary.Except(newRelations).ToList(), job.SharedRelationships,
											primary.SecondConnection/*need this in case the user starts typing IP addresses*/);

										if (continueMonitoring == false)
											isComplete = true;
									}
									else
									{
										// unexpected exception
										// just throw it again to pick it up in the next statement
										throw e.Error;
									}
								}
								catch (DAO.DataReplication.Exception.VolumeAlreadyAssignedException ex)
								{
									log.Error("Failed to create the mirror.  The volume is already assigned to another job.", ex);
									isComplete = true;
									MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirrorVolumeAlreadyAssigned, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
								}
								catch (DAO.DataReplication.Exception.InvalidConfigurationException ex)
								{
									log.Error("Failed to create the relationship.  The relationship count doesnt match the number of systems.", ex);
									isComplete = true;
									MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
								}
								catch (Exception ex)
								{
									log.Error("Failed to create the mirror or prompt to complete mirror pairs.", ex);
									isComplete = true;
									MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
								}
							}

							// Dismissed on every outcome, before any cluster registration prompt.
							ProgressWindow.Dismiss();

							// Auto register the mirror as a cluster volume if needed on windows aux
							if (mirror != null && service.AutoRegisterClusterVolumeCheck(mirror) && MessageBox.Show(DorneVik.Properties.Resources.MsgBoxAutoRegister, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) == MessageBoxResult.Yes)
							{
								// Only reached after the user answers Yes; the question defaults
								// to No.
								if (!service.AutoRegisterClusterVolume(mirror))
								{
									MessageBox.Show(DorneVik.Properties.Resources.MsgBoxAutoRegisterFail, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK);
								}
							}
						};

						worker.RunWorkerAsync();

						ProgressWindow.DisplayProgress(DorneVik.Properties.Resources.NewMirrorWizard_ProgressTitle,
							DorneVik.Properties.Resources.NewMirrorWizard_ProgressDescription);
					}
				}
			}
			catch (Exception ex)
			{
				// Also covers wizard construction and bandwidth parsing failures.
				log.Error("Failed to show new mirror wizard", ex);
				MessageBox.Show(DorneVik.Properties.Resources.MsgBoxErrCreateMirror, DorneVik.Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
			}

		}
	}
}
