/*
 * Sets the action pane items for the mirror selected in the job view. Each action takes one
 * DataKeeperScopeNode.EnableAction call, whose enabled flag comes from a single reading of the
 * mirror's state. The state-driven actions all go to OnMirrorAction, and each of the others has
 * its own handler.
 */
using Microsoft.ManagementConsole;

using DorneVik.DataKeeper;
using DorneVik.ScopeNodes;

namespace DorneVik.Views
{
    public partial class JobView
    {
        /// <summary>
        /// Fills actions with the selected mirror's actions, or, when its state changed
        /// (isNewSelection false), updates which of them are enabled. Pause, Continue, Break,
        /// Resync and Switchover follow the mirror's state and carry the mirror's own method in
        /// Tag; Delete, Properties, Reassign Job and Manage Shared Volumes carry the mirror.
        /// </summary>
        private void UpdateActions(ActionsPaneItemCollection actions, IMirror mirror, bool isNewSelection)
        {
            // The state is read once, so every flag below is computed from the same value.
            MirrorState state = mirror.State;
            bool running = state == MirrorState.Active || state == MirrorState.Resyncing || state == MirrorState.ResyncPending;
            bool stopped = state == MirrorState.Paused || state == MirrorState.Broken;

            // Pause is enabled only while running: a mirror that is Paused or Broken gets it
            // disabled.
            DataKeeperScopeNode.EnableAction(actions, running, Properties.Resources.ActionMirrorPauseName, Properties.Resources.ActionMirrorPauseDescription, ActionImageIndex.Pause, new System.Action(mirror.Pause), OnMirrorAction);
            DataKeeperScopeNode.EnableAction(actions, stopped, Properties.Resources.ActionMirrorContinueName, Properties.Resources.ActionMirrorContinueDescription, ActionImageIndex.Mirror, new System.Action(mirror.Continue), OnMirrorAction);
            // Break is enabled while running or Paused. A Broken mirror has running false and a
            // state other than Paused, so Break is disabled for it.
            DataKeeperScopeNode.EnableAction(actions, running || state == MirrorState.Paused, Properties.Resources.ActionMirrorBreakName, Properties.Resources.ActionMirrorBreakDescription, ActionImageIndex.Break, new System.Action(mirror.Break), OnMirrorAction);
            // Resync is enabled for the same states as Continue, Paused or Broken.
            DataKeeperScopeNode.EnableAction(actions, stopped, Properties.Resources.ActionMirrorResyncName, Properties.Resources.ActionMirrorResyncDescription, ActionImageIndex.Resync, new System.Action(mirror.Resynchronize), OnMirrorAction);
            // Switchover needs exactly Active. A Resyncing or ResyncPending mirror counts as
            // running but cannot switch over.
            DataKeeperScopeNode.EnableAction(actions, state == MirrorState.Active, Properties.Resources.ActionMirrorSwitchoverName, Properties.Resources.ActionMirrorSwitchoverDescription, ActionImageIndex.Reverse, new System.Action(mirror.Reverse), OnMirrorAction);
            // Delete, Properties, Reassign Job and Manage Shared Volumes are enabled in every
            // state.
            DataKeeperScopeNode.EnableAction(actions, true, Properties.Resources.ActionMirrorDeleteName, Properties.Resources.ActionMirrorDeleteDescription, ActionImageIndex.Delete, mirror, OnMirrorDelete);
            DataKeeperScopeNode.EnableAction(actions, true, Properties.Resources.ActionMirrorPropertiesName, Properties.Resources.ActionMirrorPropertiesDescription, ActionImageIndex.Properties, mirror, OnMirrorProperties);
            DataKeeperScopeNode.EnableAction(actions, true, Properties.Resources.ActionMirrorReassignName, Properties.Resources.ActionMirrorReassignDescription, ActionImageIndex.Reassign, mirror, OnMirrorReassignJob);
            DataKeeperScopeNode.EnableAction(actions, true, Properties.Resources.ActionMirrorManagedSharedName, Properties.Resources.ActionMirrorManageSharedDescription, ActionImageIndex.DataAddRemove, mirror, OnMirrorSharedVolumes);
        }
    }
}
