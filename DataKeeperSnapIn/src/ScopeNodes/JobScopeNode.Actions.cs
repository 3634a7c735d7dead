using Microsoft.ManagementConsole;

using DorneVik.DataKeeper;
using DorneVik.Properties;

namespace DorneVik.ScopeNodes
{
    partial class JobScopeNode
    {
        /// <summary>
        /// Fills actions with the job's actions (isNewJob), or only updates which of them are
        /// enabled. Pause, Continue, Break, Resync and Switchover follow the job's status; Delete,
        /// Rename and Create Mirror are always offered. The mirror-wide ones carry the job's own
        /// method in Tag, the others the job. A new list is emptied first, as the job list's
        /// selection hands in the one it filled for the job selected before, and ends with the
        /// common actions.
        /// </summary>
        public void UpdateActions(ActionsPaneItemCollection actions, bool isNewJob)
        {
            MirrorContainerStatus status = job.Status;
            bool running = status == MirrorContainerStatus.Mirroring || status == MirrorContainerStatus.Resyncing || status == MirrorContainerStatus.ResyncPending;
            bool stopped = status == MirrorContainerStatus.Paused || status == MirrorContainerStatus.Broken;
            if (isNewJob)
            {
                actions.Clear();
            }

            EnableAction(actions, running, Resources.ActionJobPauseName, Resources.ActionJobPauseDescription, ActionImageIndex.Pause, new System.Action(job.Pause), OnJobAction);
            EnableAction(actions, stopped, Resources.ActionJobContinueName, Resources.ActionJobContinueDescription, ActionImageIndex.Mirror, new System.Action(job.Continue), OnJobAction);
            EnableAction(actions, running || status == MirrorContainerStatus.Paused, Resources.ActionJobBreakName, Resources.ActionJobBreakDescription, ActionImageIndex.Break, new System.Action(job.Break), OnJobAction);
            EnableAction(actions, stopped, Resources.ActionJobResyncName, Resources.ActionJobResyncDescription, ActionImageIndex.Resync, new System.Action(job.Resynchronize), OnJobAction);
            EnableAction(actions, true, Resources.ActionJobDeleteName, Resources.ActionJobDeleteDescription, ActionImageIndex.Delete, job, OnJobDelete);
            EnableAction(actions, true, Resources.ActionJobRenameName, Resources.ActionJobRenameDescription, ActionImageIndex.Rename, job, OnJobRename);
            EnableAction(actions, status == MirrorContainerStatus.Mirroring, Resources.ActionJobSwitchoverName, Resources.ActionJobSwitchoverDescription, ActionImageIndex.Reverse, job, OnJobReverse);
            EnableAction(actions, true, Resources.ActionMirrorCreateName, Resources.ActionMirrorCreateDescription, ActionImageIndex.Add, job, OnMirrorCreate);

            if (isNewJob)
            {
                AddCommonActions(actions);
            }
        }
    }
}
