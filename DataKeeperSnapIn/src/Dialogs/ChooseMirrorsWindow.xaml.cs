/*
 * Lets the user pick mirrors of a job in a modal dialog. The constructor fills the "cvs" view
 * source with the job's active mirrors. It also adds a PseudoMirror for each shared relationship
 * that touches a mirror's source volume, skipping any whose two ends match an entry already
 * listed. ShowDialog builds the window and shows it modally. On OK it walks the visual tree under
 * the element named mirrors and returns the IMirror held in the Tag of each checked RadioButton.
 */
using DorneVik.DataKeeper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using log4net;
using DataKeeperAPI = global::DorneVik.DataKeeper.DataKeeperService;

namespace DorneVik.Dialogs {
	/// <summary>
	/// Interaction logic for ChooseMirrorsWindow.xaml
	/// </summary>
	public partial class ChooseMirrorsWindow : Window {
		#region Fields ***************************************************************

		static readonly ILog log = LogManager.GetLogger(typeof(ChooseMirrorsWindow));

		#endregion *******************************************************************

		#region Construction *********************************************************

		/// <summary>
		/// Matches on source and target server names and paths, not on object identity, so a
		/// PseudoMirror equal to a real mirror counts as already present; an empty list gives
		/// false.
		/// </summary>
		bool MirrorContains(List<IMirror> list, IMirror mirror) {
			foreach (IMirror existing in list) {
				if (existing.Source.Server.Name == mirror.Source.Server.Name &&
					existing.Source.Path == mirror.Source.Path &&
					existing.Target.Server.Name == mirror.Target.Server.Name &&
					existing.Target.Path == mirror.Target.Path)
					return true;
			}
			return false;
		}

		private ChooseMirrorsWindow(DataKeeperService svc, IJob job) {
			InitializeComponent();
			var cvs = Resources["cvs"] as CollectionViewSource;
			// The copy is enumerated apart from job.Mirrors, so inactive mirrors can be removed
			// from it inside the loop without changing the collection being enumerated.
			var list = job.Mirrors.ToList();
			var zeroNet = new NetworkConnection("0.0.0.0");
			foreach (var mirror in job.Mirrors) {
				if (mirror.State != MirrorState.Active) {
					list.Remove(mirror);
				}

				var sourceList = job.SharedRelationships.Where(sr => mirror.Source.Path == sr.FirstVolume.Path && mirror.Source.Server.Name == sr.FirstVolume.Server.Name).Select(sr => new PseudoMirror(job, mirror.Source, zeroNet, sr.SecondVolume, zeroNet) as IMirror);
				var targetList = job.SharedRelationships.Where(sr => mirror.Source.Path == sr.SecondVolume.Path && mirror.Source.Server.Name == sr.SecondVolume.Server.Name).Select(sr => new PseudoMirror(job, mirror.Source, zeroNet, sr.FirstVolume, zeroNet) as IMirror);

				List<IMirror> listShared = sourceList.ToList();
				foreach (var mir in listShared) {
					if (!MirrorContains(list, mir)) {
						list.Add(mir);
					}
				}

				listShared = targetList.ToList();
				foreach (var mir in listShared) {
					if (!MirrorContains(list, mir)) {
						list.Add(mir);
					}
				}

			}
			cvs.Source = list;
		}

		#endregion *******************************************************************

		#region Event Handlers *******************************************************

		private void OnCancel(object sender, RoutedEventArgs e) {
			Close();
		}

		private void OnOK(object sender, RoutedEventArgs e) {
			DialogResult = true;
			Close();
		}

		private void OnFilterMirror(object sender, FilterEventArgs e) {
		}

		#endregion *******************************************************************

		#region Private Methods ******************************************************

		/// <summary>
		/// Depth-first search: a checked RadioButton ends its branch, and its Tag is added only
		/// when it is an IMirror. Every other child, unchecked radio buttons included, is searched
		/// further, so the results follow visual tree order.
		/// </summary>
		static void GetSelectedMirrors(List<IMirror> mirrors, DependencyObject parent) {
			for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++) {
				var child = VisualTreeHelper.GetChild(parent, i);
				if (child is RadioButton && ((child as RadioButton).IsChecked ?? false)) {
					var mirror = (child as RadioButton).Tag as IMirror;
					if (mirror == null)
						continue;
					mirrors.Add(mirror);
					continue;
				}
				GetSelectedMirrors(mirrors, child);
			}
		}

		#endregion *******************************************************************

		#region Public Methods *******************************************************

		/// <summary>
		/// The mirrors list is always set, and stays empty when the dialog is not confirmed or
		/// fails. An exception from building or showing the window is logged and returned as false.
		/// </summary>
		public static bool ShowDialog(DataKeeperService svc, IJob job, out List<IMirror> mirrors) {
			mirrors = new List<IMirror>();
			try {
				var dlg = new ChooseMirrorsWindow(svc, job);
				if (!DataKeeperSnapIn.ShowModalWindow(dlg).GetValueOrDefault())
					return false;
				GetSelectedMirrors(mirrors, dlg.mirrors);
				return true;
			}
			catch (Exception ex) {
				log.Error("Failed to show Choose Mirrors dialog", ex);
				return false;
			}
		}

		#endregion *******************************************************************
	}

	public class PseudoMirror : MirrorAdapter {
		internal PseudoMirror(IJob job, IVolume source, NetworkConnection srcNetworkConnection,
			IVolume target, NetworkConnection targetNetworkConnection) : base(job, source, srcNetworkConnection, target,
			targetNetworkConnection) {
		}

		/// <summary>
		/// Reversal switches over the target volume on the target's server, passing false.
		/// </summary>
		public override void Reverse() {
			DataKeeperService.Instance.SwitchoverVolume(Target.Server.Name, Target.Path, false);
		}
	}
}
