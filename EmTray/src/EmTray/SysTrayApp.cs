/*
 * Runs a hidden Windows Forms window whose only visible part is a notification-area icon that
 * reports mirror health for the local machine. A background thread started by the constructor
 * calls _updateStateInformation in a loop. Each pass asks the StatusParser for a MirrorStateData
 * snapshot, stores it in the static _states, and picks one display method to set the icon image
 * and the tooltip text. Context menu handlers run on the UI thread; they launch tools found under
 * the extmirrbase directory, change the refresh rate kept in the registry, or switch polling on
 * and off through another registry value. The static _mutex guards _isEnabled, _states and the
 * menu changes shared by the worker and the handlers, and OnExit stops the worker before the
 * application ends.
 */
using log4net;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using DorneVik.Model.DataReplication;

using StatusParser;

namespace EmTray
{
    /// <summary>
    /// The Form only owns the message loop; OnLoad hides it and removes it from the taskbar, so all
    /// interaction goes through _trayIcon and its context menu.
    /// </summary>
    public class SysTrayApp : Form
    {
        private NotifyIcon _trayIcon;
        private ContextMenu _trayMenu;
        /// <summary>
        /// Set by _initMirrorStateWorkerThread; stays null if tray setup failed in the constructor,
        /// and OnExit then does not wait for a worker.
        /// </summary>
        private Thread _mirrorStateUpdateThread;
        /// <summary>
        /// Milliseconds the worker sleeps between polls. The 500 here is replaced by the registry
        /// value or DEFAULT_REFRESH_RATE when the worker starts, and again whenever the user saves
        /// a new rate.
        /// </summary>
        private int _refreshMirrorStateInterval = 500;
        private StatusParser.StatusParser _parser;
        /// <summary>
        /// True means the worker polls and updates the icon; kept in step with the registry value
        /// REG_ICON_UPDATE_KEY and read or changed while _mutex is held.
        /// </summary>
        private bool _isEnabled = true;
        /// <summary>
        /// Maps each DisplayState to the MirrorStates that cause it; filled by
        /// _initDisplayStateDefinitions and used to pick the most severe icon.
        /// </summary>
        private Dictionary<DisplayState, List<MirrorState>> _dispStateDefs;

        /// <summary>
        /// Rates are in milliseconds: 1500 is used when the registry has no value, and prompt input
        /// below 500 is raised to 500. REFRESH_RATE_MIN is also the polling step used while waiting
        /// for the worker to start or stop.
        /// </summary>
        private const int DEFAULT_REFRESH_RATE = 1500;
        private const int REFRESH_RATE_MIN = 500;
        private const string REG_LOCATION = @"HKEY_CURRENT_USER\Software\TORRITOR Technology Corp.\SIOS DataKeeper\Notification Icon";
        private const string REG_REFRESH_RATE_KEY = @"RefreshRate";
        /// <summary>
        /// Written as the string "True" or "False" by _writeIconUpdateStatus and parsed back by
        /// _readIconUpdateStatus.
        /// </summary>
        private const string REG_ICON_UPDATE_LOC = @"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\ExtMirr\Parameters";
        private const string REG_ICON_UPDATE_KEY = @"NotificationIconUpdateStatus";

        /// <summary>
        /// Set by OnExit on the UI thread and checked by the worker at the top of each loop pass.
        /// </summary>
        private bool _terminateWorker = false;

        /// <summary>
        /// Icons are built once from bitmap resources via GetHicon; each update only assigns one of
        /// these to _trayIcon.Icon.
        /// </summary>
        private Icon ICON_DK_NORMAL = Icon.FromHandle(global::EmTray.Properties.Resources.EmTray_normal.GetHicon());
        private Icon ICON_DK_RESYNC = Icon.FromHandle(global::EmTray.Properties.Resources.EmTray_resync.GetHicon());
        private Icon ICON_DK_EXCLAIM = Icon.FromHandle(global::EmTray.Properties.Resources.EmTray_exclaim.GetHicon());
        private Icon ICON_DK_ERROR = Icon.FromHandle(global::EmTray.Properties.Resources.EmTray_error.GetHicon());
        private Icon ICON_DK_DISABLED = Icon.FromHandle(global::EmTray.Properties.Resources.EmTray_disable.GetHicon());

        private static readonly ILog log = LogManager.GetLogger(typeof(SysTrayApp));
        /// <summary>
        /// Service handle kept from the constructor; the parser receives the same instance.
        /// </summary>
        private static DorneVik.DAO.DataReplication.SDRService svc = null;
        /// <summary>
        /// Unnamed mutex, so it only coordinates threads within this process: the worker and the UI
        /// handlers.
        /// </summary>
        private static Mutex _mutex = new Mutex();
        /// <summary>
        /// Latest parser snapshot, replaced on each successful poll and read by
        /// _launchShowLocalErrors.
        /// </summary>
        private static MirrorStateData _states = null;

        /// <summary>
        /// Values are ordered by severity, so comparing them with &gt; picks the worse one. invalid
        /// is 0 and is what FirstOrDefault yields for a MirrorState found in no list; last_entry is
        /// not mapped to any state.
        /// </summary>
        private enum DisplayState
        {
            invalid = 0,
            normal,
            resync,
            attention,
            error,
            last_entry
        }
        
        /// <summary>
        /// Order matters: logging is configured first so the following messages reach log4net, and
        /// the tray icon and menu must exist before the worker starts because the worker writes to
        /// both. A failure in tray or worker setup is logged as fatal and not rethrown, so the form
        /// is still constructed.
        /// </summary>
        public SysTrayApp(DorneVik.DAO.DataReplication.SDRService in_svc)
        {
            _initLogging();
            log.Info("Starting EmTray");
            if(in_svc == null)
            {
                log.ErrorFormat("inSvc was passed in null!");
                throw new ArgumentNullException("in_svc");
            }

            svc = in_svc;
            _initDisplayStateDefinitions();
            _parser = new StatusParser.StatusParser(in_svc, log);

            try
            {
                _initTrayIcon();
                _mirrorStateUpdateThread = _initMirrorStateWorkerThread();
            }
            catch(Exception ex)
            {
                log.Fatal(ex);
            }
        }

        /// <summary>
        /// Pairs whose two endpoints are both WSFC-protected are removed in place from the passed
        /// list, which is the list held in _states. The count shown is the original total. Example:
        /// 3 pairs with 1 fully protected leaves 2, so the tooltip reads "3 " plus
        /// SPLIT_BRAIN_REPORT with the error icon. If both of 2 pairs were protected, the list
        /// empties and the tooltip reads "2 " plus AUTO_SPLIT_BRAIN_RECOVERY_REPORT with the
        /// exclamation icon.
        /// </summary>
        private void _updateSplitBrainDisplay(List<Pair> splitbrain_pairs)
        {
            int removed = 0;
            string error = "";
            for (int i = 0; i < splitbrain_pairs.Count; i++)
            {
                Pair pair = splitbrain_pairs[i];
                if(pair.Left.isWSFCProtected && pair.Right.isWSFCProtected)
                {
                    splitbrain_pairs.Remove(pair);
                    removed++;

                    //need to back up i in the loop since we just removed 
                    //  an item from the collection.
                    i--;
                }
            }

            error = "";
            if (splitbrain_pairs.Count > 0)
            {
                error = (splitbrain_pairs.Count + removed).ToString() + " " + Properties.Resources.SPLIT_BRAIN_REPORT;
                _trayIcon.Icon = ICON_DK_ERROR;
            }
            else
            {
                error = removed.ToString() + " " + Properties.Resources.AUTO_SPLIT_BRAIN_RECOVERY_REPORT;
                _trayIcon.Icon = ICON_DK_EXCLAIM;
            }

            // NotifyIcon rejects tooltip text longer than 63 characters, so every tooltip passes
            // through truncate with that limit.
            _trayIcon.Text = EmTrayUtilities.truncate(error, 63);
        }

        /// <summary>
        /// Lists each MirrorState that has pairs and picks the icon for the most severe of them.
        /// Example: Mirror with 3 pairs and ResyncPending with 1 gives "Mirror : 3" and
        /// "ResyncPending : 1" lines under the header, plus the attention icon, since attention
        /// ranks above normal. States absent from _dispStateDefs are counted in the text but do not
        /// affect the icon.
        /// </summary>
        private void _updateStateCountDisplay(Dictionary<MirrorState, List<Pair>> mirror_states)
        {
            string state_count = Properties.Resources.STATE_COUNT_HEADER + "\n";
            int count = 0;
            DisplayState icon_status = DisplayState.normal;

            //count all defined states
            if(mirror_states == null)
            {
                log.ErrorFormat("mirror_states was passed in null!");
                throw new ArgumentNullException("mirror_states");
            }
            foreach (KeyValuePair<MirrorState, List<Pair>> state in mirror_states)
            {
                if (state.Value.Count > 0)
                {
                    // Finds the DisplayState whose list holds this MirrorState; a state in no list
                    // yields invalid, which the next check ignores.
                    DisplayState curr_icon_status = _dispStateDefs
                        .Where(p => p.Value.Contains(state.Key))
                        .Select(p=>p.Key)
                        .FirstOrDefault();

                    if (curr_icon_status != DisplayState.invalid && curr_icon_status > icon_status)
                    {
                        icon_status = curr_icon_status;
                    }

                    count += state.Value.Count;
                    state_count += state.Key.ToString() + " : " + state.Value.Count.ToString() + "\n";
                }
            }

            // When no state has any pairs, the no-mirrors message is appended and the icon stays
            // at normal.
            if (count <= 0)
            {
                state_count += Properties.Resources.STATE_COUNT_NO_MIRRORS;

            }

            //now set the tray icon image
            switch (icon_status)
            {
                case DisplayState.normal:
                    _trayIcon.Icon = ICON_DK_NORMAL;
                    break;
                case DisplayState.resync:
                    _trayIcon.Icon = ICON_DK_RESYNC;
                    break;
                case DisplayState.attention:
                    _trayIcon.Icon = ICON_DK_EXCLAIM;
                    break;
                case DisplayState.error:
                    _trayIcon.Icon = ICON_DK_ERROR;
                    break;
                default:
                    _trayIcon.Icon = ICON_DK_ERROR;
                    break;
            }

            //now set the tray message
            _trayIcon.Text = EmTrayUtilities.truncate(state_count, 63);
        }
        
        /// <summary>
        /// Used when any error type or missing volume is present. It lists each non-empty ErrorType
        /// as its name plus "s" and its count, then the missing volume count, and sets the error
        /// icon.
        /// </summary>
        private void _updateErrorCountDisplay(Dictionary<ErrorType, List<Pair>> errors, List<Endpoint> missing_volumes)
        {
            string state_count = Properties.Resources.ERROR_COUNT_HEADER + "\n";

            //count the errors
            if (errors == null)
            {
                log.ErrorFormat("errors was passed in null!");
                throw new ArgumentNullException("errors");
            }

            if (missing_volumes == null)
            {
                log.ErrorFormat("missing_volumes was passed in null!");
                throw new ArgumentNullException("missing_volumes");
            }

            foreach (KeyValuePair<ErrorType, List<Pair>> err in errors)
            {
                if (err.Value.Count > 0)
                {
                    state_count += err.Key.ToString() + "s : " + err.Value.Count.ToString() + "\n";
                }
            }
            if(missing_volumes.Count > 0)
            {
                state_count += "missing volumes : " + missing_volumes.Count.ToString() + "\n";
            }

            _trayIcon.Icon = ICON_DK_ERROR;
            _trayIcon.Text = EmTrayUtilities.truncate(state_count, 63);
        }

        /// <summary>
        /// Sets the fixed SHOW_LOCAL_CONFIG_ERRORS_TEXT tooltip and the error icon; the individual
        /// messages are listed by _launchShowLocalErrors.
        /// </summary>
        private void _updateLocalErrorDisplay(List<string> errors)
        {
            string state_count = Properties.Resources.ERROR_COUNT_HEADER + "\n";

            _trayIcon.Text = Properties.Resources.SHOW_LOCAL_CONFIG_ERRORS_TEXT;

            _trayIcon.Icon = ICON_DK_ERROR;
        }

        /// <summary>
        /// One poll, run on the worker thread. It first refreshes _isEnabled from the registry
        /// under the mutex, so a change to the stored value updates the menu, and it returns early
        /// when disabled so the disabled icon stays. The parse runs without the mutex held, so menu
        /// handlers are not blocked while it works. The display is chosen in priority order: local
        /// config errors, then split brain, then any other error or missing volume, then plain
        /// state counts.
        /// </summary>
        private void _updateStateInformation()
        {
            _mutex.WaitOne();
            bool last_run_was_updatable = _isEnabled;
            _isEnabled = _readIconUpdateStatus();
            if (_isEnabled != last_run_was_updatable)
            {
                _changeContextMenuForUpdateStatus();
            }
            _mutex.ReleaseMutex();

            if (!_isEnabled)
            {
                return;
            }

            try
            {
                // If the parser throws, the tooltip shows STATE_COUNT_ERROR and this pass ends;
                // _states keeps the previous snapshot.
                _states = _parser.parseJobsForStates("Localhost");
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _trayIcon.Icon = ICON_DK_ERROR;
                _trayIcon.Text = EmTrayUtilities.truncate(Properties.Resources.STATE_COUNT_ERROR, 63);
                return;
            }

            _mutex.WaitOne();
            try
            {
                // Checked again because a menu toggle may have disabled updates after the first
                // check.
                if (_isEnabled)
                {
                    // The local errors item is found by its text. It is enabled only when this
                    // snapshot has local config errors, which is what lets _launchShowLocalErrors
                    // rely on _states being set.
                    MenuItem menuItem = _trayMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_LOCAL_ERRORS);
                    menuItem.Enabled = (_states.local_config_errors.Count > 0);

                    if (_states.local_config_errors.Count > 0)
                    {
                        _updateLocalErrorDisplay(_states.local_config_errors);
                    }
                    else if (_states.errors[ErrorType.SplitBrain].Count > 0)
                    {
                        _updateSplitBrainDisplay(_states.errors[ErrorType.SplitBrain]);
                    }
                    else
                    {
                        // Any non-empty ErrorType list or any missing volume routes to the error
                        // summary instead of the state counts.
                        bool error_found = false;
                        foreach (KeyValuePair<ErrorType, List<Pair>> error_type in _states.errors)
                        {
                            if (error_type.Value.Count > 0)
                            {
                                error_found = true;
                            }
                        }
                        if (_states.missing_volumes.Count > 0)
                        {
                            error_found = true;
                        }

                        if (error_found)
                        {
                            _updateErrorCountDisplay(_states.errors, _states.missing_volumes);
                        }
                        else
                        {
                            _updateStateCountDisplay(_states.mirroring_states);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _trayIcon.Icon = ICON_DK_ERROR;
                _trayIcon.Text = EmTrayUtilities.truncate(Properties.Resources.STATE_COUNT_ERROR, 63);
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Worker thread body. An exception escaping an update skips that pass's Sleep, so the next
        /// pass starts at once; a ThreadAbortException is rethrown by the runtime at the end of its
        /// catch block, so it still ends the thread.
        /// </summary>
        private void _checkMirrorStateLoop()
        {
            while (!_terminateWorker)
            {
                try
                {
                    _updateStateInformation();
                    Thread.Sleep(_refreshMirrorStateInterval);
                }
                catch (ThreadAbortException ex)
                {
                    log.Debug(ex);
                }
                catch (Exception ex)
                {
                    log.Warn(ex);
                }
            }
        }

        /// <summary>
        /// Balloon text is cut to 80 characters; the 5000 passed to ShowBalloonTip is a timeout in
        /// milliseconds.
        /// </summary>
        private void _displayErrorBalloon(string msg)
        {
            _trayIcon.BalloonTipTitle = Properties.Resources.BALLOON_TITLE_ERROR;
            _trayIcon.BalloonTipText = EmTrayUtilities.truncate(msg, 80);
            _trayIcon.BalloonTipIcon = ToolTipIcon.Error;
            _trayIcon.ShowBalloonTip(5000);
        }

        /// <summary>
        /// Saves the rate as a DWORD under the current user's key and applies it to the worker at
        /// once, since the loop reads the field on each pass.
        /// </summary>
        private void _setRefreshRate(int _time_in_millis)
        {
            Registry.SetValue(REG_LOCATION, REG_REFRESH_RATE_KEY, _time_in_millis, RegistryValueKind.DWord);
            _refreshMirrorStateInterval = _time_in_millis;
        }

        /// <summary>
        /// Returns the stored rate in milliseconds, or DEFAULT_REFRESH_RATE (1500) when the key or
        /// value is missing. The cast expects a DWORD; a value of another registry type makes it
        /// throw, and the exception surfaces in the callers' catch blocks.
        /// </summary>
        private int _getRefreshRate()
        {
            int? _time = (int?)Registry.GetValue(REG_LOCATION, REG_REFRESH_RATE_KEY, null);
            if(_time == null)
            {
                _time = DEFAULT_REFRESH_RATE;
            }

            return (int)_time;
        }
        
        /// <summary>
        /// Writes _isEnabled as "True" or "False" under HKEY_LOCAL_MACHINE. If the write throws,
        /// the flag is flipped back so it matches what is stored, and a balloon is shown only once
        /// the tray icon exists.
        /// </summary>
        private void _writeIconUpdateStatus()
        {
            bool success = true;
            try
            {
                Registry.SetValue(REG_ICON_UPDATE_LOC, REG_ICON_UPDATE_KEY, _isEnabled.ToString(), RegistryValueKind.String);
            }
            catch (Exception ex)
            {
                log.Error(ex);
                if (_trayIcon != null)
                {
                    this._displayErrorBalloon(Properties.Resources.LAUNCH_REGISTRY_ACCESS_DENIED_ERROR);
                }

                success = false;
                _isEnabled = !_isEnabled;
            }

            if (success)
            {
                log.DebugFormat("Check For Updates set to " + _isEnabled.ToString());
            }
        }

        /// <summary>
        /// A missing value and a value Convert.ToBoolean cannot parse both count as enabled, so
        /// polling is on by default.
        /// </summary>
        private bool _readIconUpdateStatus()
        {
            object readVal = Registry.GetValue(REG_ICON_UPDATE_LOC, REG_ICON_UPDATE_KEY, null);
            bool? isEnabled = null;
            try
            {
                if (readVal != null)
                {
                    isEnabled = Convert.ToBoolean(readVal);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return isEnabled ?? true;
        }

        /// <summary>
        /// Opens the .msc console in the extmirrbase directory; UseShellExecute lets Windows open
        /// the file with its associated program. The file is checked first, so a missing file
        /// produces a balloon showing the full path instead of an exception.
        /// </summary>
        private void _launchDKGUI(object sender, EventArgs e)
        {
            log.DebugFormat("Launching DK GUI.");
            StringBuilder cmd = new StringBuilder();
            Process proc = new Process();
            ProcessStartInfo proc_inf = new ProcessStartInfo();

            //build command string            
            string loc = Environment.GetEnvironmentVariable("extmirrbase");
            proc_inf.CreateNoWindow = true;
            proc_inf.UseShellExecute = true;
            proc_inf.Arguments = "";
            proc_inf.FileName = loc + @"\DataKeeper.msc";
            proc.StartInfo = proc_inf;

            log.DebugFormat("Generated file location is: {0}", proc_inf.FileName);
            if (!File.Exists(proc_inf.FileName))
            {
                log.ErrorFormat("Could not access the file at '{0}'. The file may not exist or this user may not have permissions to access it.", proc_inf.FileName);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_FILE_NOT_ACCESSABLE_ERROR + "\n" + proc_inf.FileName);
                return;
            }

            //pass the command string to the process service and launch that process
            try
            {
                proc.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_DATAKEEPER_GUI_ERROR);
            }
        }
        
        /// <summary>
        /// Same pattern as _launchDKGUI, starting SLicMgr.exe from the extmirrbase directory.
        /// </summary>
        private void _launchSlicMgr(object sender, EventArgs e)
        {
            log.DebugFormat("Launching SlicMgr.");
            StringBuilder cmd = new StringBuilder();
            ProcessStartInfo proc_inf = new ProcessStartInfo();
            Process proc = new Process();


            //build command string            
            string loc = Environment.GetEnvironmentVariable("extmirrbase");
            proc_inf.CreateNoWindow = true;
            proc_inf.UseShellExecute = true;
            proc_inf.Arguments = "";
            proc_inf.FileName = loc + @"\SLicMgr.exe";
            proc.StartInfo = proc_inf;
            log.DebugFormat("Generated file location is: {0}", proc_inf.FileName);
            if (!File.Exists(proc_inf.FileName))
            {
                log.ErrorFormat("Could not access the file at '{0}'. The file may not exist or this user may not have permissions to access it.", proc_inf.FileName);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_FILE_NOT_ACCESSABLE_ERROR + "\n" + proc_inf.FileName);
                return;
            }

            //pass the command string to the process service and launch that process
            try
            {
                proc.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_LICENSE_MANAGER_ERROR);
            }
        }
        
        /// <summary>
        /// Runs dksupport.cmd from the Support folder through cmd /C and waits for it to exit, so
        /// this menu handler does not return until the script ends. The same Process and
        /// ProcessStartInfo are then reused to open the Support folder in Explorer. If the script
        /// fails to start, the folder is not opened.
        /// </summary>
        private void _launchGatherSupportLogs(object sender, EventArgs e)
        {
            log.DebugFormat("Launching DKHealthCheck.exe.");
            StringBuilder cmd = new StringBuilder();
            ProcessStartInfo proc_inf = new ProcessStartInfo();
            Process proc = new Process();


            //build command string            
            string loc = Environment.GetEnvironmentVariable("extmirrbase") + "\\Support";
            string filepath = loc + @"\dksupport.cmd";
            proc_inf.FileName = "cmd.exe";
            // The path is wrapped in quotes so a base directory containing spaces stays a single
            // argument.
            proc_inf.Arguments = @"/C """ + filepath + @"""";
            proc.StartInfo = proc_inf;
            log.DebugFormat("Generated file location is: {0}", proc_inf.FileName);
            if (!File.Exists(filepath))
            {
                log.ErrorFormat("Could not access the file at '{0}'. The file may not exist or this user may not have permissions to access it.", proc_inf.FileName);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_FILE_NOT_ACCESSABLE_ERROR + "\n" + filepath);
                return;
            }

            //pass the command string to the process service and launch that process
            try
            {
                proc.Start();
                proc.WaitForExit();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_GATHER_SUPPORT_LOGS_ERROR);
                return;
            }

            proc_inf.FileName = "explorer.exe";
            proc_inf.Arguments = @"""" + loc + @"""";
            proc.StartInfo = proc_inf;
            try
            {
                proc.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_GATHER_SUPPORT_LOGS_ERROR);
            }
        }

        /// <summary>
        /// Runs DKHealthCheck.exe through cmd /K, which leaves the console window open after the
        /// tool finishes so its output can be read.
        /// </summary>
        private void _launchHealthCheck(object sender, EventArgs e)
        {
            log.DebugFormat("Launching DKHealthCheck.exe.");
            StringBuilder cmd = new StringBuilder();
            ProcessStartInfo proc_inf = new ProcessStartInfo();
            Process proc = new Process();
            
            //build command string            
            string loc = Environment.GetEnvironmentVariable("extmirrbase") + "\\DKTools\\DKHealthCheck.exe";
            proc_inf.FileName = "cmd.exe";
            proc_inf.Arguments = "/K \"" + loc + "\"";
            proc.StartInfo = proc_inf;
            log.DebugFormat("Generated file location is: {0}", proc_inf.FileName);
            if (!File.Exists(loc))
            {
                log.ErrorFormat("Could not access the file at '{0}'. The file may not exist or this user may not have permissions to access it.", proc_inf.FileName);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_FILE_NOT_ACCESSABLE_ERROR + "\n" + loc);
                return;
            }

            //pass the command string to the process service and launch that process
            try
            {
                proc.Start();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_HEALTH_CHECK_ERROR);
            }
        }
        
        /// <summary>
        /// Prompts for a rate in seconds and stores it in milliseconds. Example: a stored 1500 is
        /// offered as "1.5"; entering "0.2" gives 200, which is raised to 500; entering "2" gives
        /// 2000, which differs from 1500 and is saved. Text that cannot be converted throws, shows
        /// a balloon and repeats the prompt; Cancel returns null and leaves the loop without
        /// saving.
        /// </summary>
        private void _launchSetRefreshRate(object sender, EventArgs e)
        {
            log.DebugFormat("Launching SetRefreshRate dialog");
            int rate;
            try
            {
                rate = _getRefreshRate();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting the refresh rate: {0}", ex);
                this._displayErrorBalloon(Properties.Resources.LAUNCH_SET_REFRESH_RATE_ERROR);
                return;
            }

            bool symptom_resolved = false;
            do
            {
                try
                {
                    //ask the user for the new refresh time
                    string user_input = Prompt.GetInput(
                                Properties.Resources.SET_REFRESH_RATE_PROMPT,
                                Properties.Resources.SET_REFRESH_RATE_TITLE,
                                (Convert.ToSingle(rate) / 1000f).ToString());
                    log.DebugFormat("User given refresh rate was '{0}'", user_input);

                    //if the user didnt cancel, then process their new rate
                    int new_rate;
                    if (user_input != null)
                    {
                        // Conversion uses the current culture, matching the ToString that built
                        // the default text; the cast drops any fraction of a millisecond, so
                        // "2.0005" becomes 2000.
                        new_rate = (int)(Convert.ToSingle(user_input) * 1000);
                    }
                    else
                    {
                        break;
                    }

                    //if the new rate was below the acceptable limit, then
                    //  set it to the acceptable limit
                    if (new_rate < REFRESH_RATE_MIN)
                    {
                        new_rate = REFRESH_RATE_MIN;
                    }

                    //if the user entered a different refresh rate, then set it.
                    if (new_rate != rate)
                    {
                        _setRefreshRate(new_rate);
                    }
                    symptom_resolved = true;
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error setting the refresh rate from user input: {0}", ex);
                    this._displayErrorBalloon(Properties.Resources.LAUNCH_SET_REFRESH_RATE_ERROR);
                }
            } while (!symptom_resolved);
        }

        /// <summary>
        /// Builds the message box text from the latest snapshot, leaving out split-brain pairs
        /// whose two endpoints are both WSFC-protected. The mutex is held while the message box is
        /// open, so the worker's next update waits until it is closed.
        /// </summary>
        private void _launchShowLocalErrors(object sender, EventArgs e)
        {
            log.DebugFormat("Showing local errors.");
            string errors = "";
            int resolved_split_brains = 0;

            _mutex.WaitOne();
            // The split-brain, dangling and missing counts are appended only when local config
            // errors exist; otherwise the no-errors message is shown.
            if (_states.local_config_errors.Count() != 0)
            {
                foreach (string error in _states.local_config_errors)
                {
                    errors += error + "\n\n";
                }

                if (_states.errors[ErrorType.SplitBrain].Count > 0)
                {
                    foreach(Pair pair in _states.errors[ErrorType.SplitBrain])
                    {
                        if(pair.Left.isWSFCProtected && pair.Right.isWSFCProtected)
                        {
                            resolved_split_brains++;
                        }
                    }

                    if(_states.errors[ErrorType.SplitBrain].Count - resolved_split_brains > 0)
                    {
                        errors += (_states.errors[ErrorType.SplitBrain].Count - resolved_split_brains).ToString() + " " + Properties.Resources.SPLIT_BRAIN_REPORT;
                        errors += "\n\n";
                    }                    
                }
                if (_states.errors[ErrorType.DanglingSource].Count > 0)
                {
                    errors += "DanglingSource: " + _states.errors[ErrorType.DanglingSource].Count.ToString();
                    errors += "\n\n";
                }
                if (_states.errors[ErrorType.DanglingTarget].Count > 0)
                {
                    errors += "DanglingTarget: " + _states.errors[ErrorType.DanglingTarget].Count.ToString();
                    errors += "\n\n";
                }
                if (_states.errors[ErrorType.MissingMirror].Count > 0)
                {
                    errors += "MissingMirrors: " + _states.errors[ErrorType.MissingMirror].Count.ToString();
                    errors += "\n\n";
                }

                MessageBox.Show(errors, Properties.Resources.LOCAL_CONFIG_ERROR_TITLE);
            }
            else
            {
                MessageBox.Show(Properties.Resources.LOCAL_CONFIG_NO_ERRORS_FOUND, Properties.Resources.LOCAL_CONFIG_ERROR_TITLE);
            }
            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Handles both the Disable and Enable items; only one is visible at a time, so a click
        /// flips the current state. The registry write may revert the flip, and the menu is then
        /// redrawn from whatever value remains.
        /// </summary>
        private void _toggleUpdateState(object sender, EventArgs e)
        {
            _mutex.WaitOne();
            _isEnabled = !_isEnabled;
            _writeIconUpdateStatus();
            _changeContextMenuForUpdateStatus();
            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Shows one of the Disable and Enable items and hides the other, matching them by text, so
        /// those two resource strings must differ. When enabled, the normal icon and the pending
        /// tooltip hold until the worker's next poll replaces them; when disabled, the worker skips
        /// updates and the disabled icon stays.
        /// </summary>
        private void _changeContextMenuForUpdateStatus()
        {
            if(_isEnabled)
            {
                _trayIcon.ContextMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_DISABLE).Visible = true;
                _trayIcon.ContextMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_ENABLE).Visible = false;
                _trayIcon.Icon = ICON_DK_NORMAL;
                _trayIcon.Text = "Update Pending...";
            }
            else
            {
                _trayIcon.ContextMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_DISABLE).Visible = false;
                _trayIcon.ContextMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_ENABLE).Visible = true;
                _trayIcon.Icon = ICON_DK_DISABLED;
                _trayIcon.Text = "DataKeeper";
            }
        }

        /// <summary>
        /// Reads the stored rate and writes it straight back, which sets the interval field and
        /// creates the registry value with 1500 if it was missing. A stored value below
        /// REFRESH_RATE_MIN is used as is, because clamping happens only in the prompt. After
        /// Start, it checks IsAlive every 500 ms until the worker runs; exceptions are logged and
        /// rethrown to the constructor.
        /// </summary>
        private Thread _initMirrorStateWorkerThread()
        {
            try
            {
                //set a default refresh rate
                int refresh_rate = _getRefreshRate();
                this._setRefreshRate(refresh_rate);
                Thread updater_thread = new Thread(_checkMirrorStateLoop);
                updater_thread.Start();

                while (!updater_thread.IsAlive)
                {
                    Thread.Sleep(REFRESH_RATE_MIN);
                }

                return updater_thread;
            }
            catch (ThreadStartException ex)
            {
                log.Error(ex);
                throw ex;
            }
            catch (ThreadStateException ex)
            {
                log.Error(ex);
                throw ex;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Static and called first in the constructor, so the log4net setup is in place before any
        /// message is written.
        /// </summary>
        private static void _initLogging()
        {
            string loc = Assembly.GetExecutingAssembly().Location;
            // Keeps the assembly's directory, whichever separator the platform's paths use, so the
            // log4net config is read from beside the executable. ConfigureAndWatch picks up edits
            // without a restart.
            loc = Path.GetDirectoryName(loc);
            log4net.Config.XmlConfigurator.ConfigureAndWatch(new FileInfo(loc + @"\EmTray.log4net.Config.xml"));
        }

        /// <summary>
        /// MirrorStates not listed here map to invalid and never change the icon.
        /// </summary>
        private void _initDisplayStateDefinitions()
        {
            _dispStateDefs = new Dictionary<DisplayState, List<MirrorState>>();
            _dispStateDefs[DisplayState.normal] = new List<MirrorState> {
                    MirrorState.Mirror
                };
            _dispStateDefs[DisplayState.resync] = new List<MirrorState> {
                MirrorState.Resync,
                MirrorState.Paused
            };
            _dispStateDefs[DisplayState.attention] = new List<MirrorState> {
                MirrorState.ResyncPending
            };
            _dispStateDefs[DisplayState.error] = new List<MirrorState>{
                MirrorState.Broken,
                MirrorState.Invalid
            };
        }

        /// <summary>
        /// Menu items are added in display order with their handlers. The local errors item starts
        /// disabled until the worker enables it, and double-clicking the icon opens the same
        /// console as the menu item. The stored enabled flag is read under the mutex so the correct
        /// Enable or Disable item shows before the first poll.
        /// </summary>
        private void _initTrayIcon()
        { 
            _trayMenu = new ContextMenu();
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_LOCAL_ERRORS, _launchShowLocalErrors);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_LAUNCH_DATAKEEPER_GUI, _launchDKGUI);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_LAUNCH_LICENSE_MANAGER, _launchSlicMgr);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_LAUNCH_HEALTH_CHECK, _launchHealthCheck);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_GATHER_SUPPORT_LOGS, _launchGatherSupportLogs);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_LAUNCH_SET_REFRESH_RATE, _launchSetRefreshRate);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_DISABLE, _toggleUpdateState);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_ENABLE, _toggleUpdateState);
            _trayMenu.MenuItems.Add(Properties.Resources.ICON_MENU_EXIT, OnExit);
            _trayMenu.MenuItems.Cast<MenuItem>().FirstOrDefault(x => x.Text == Properties.Resources.ICON_MENU_LOCAL_ERRORS).Enabled = false;

            _trayIcon = new NotifyIcon();
            _trayIcon.Text = "DataKeeper";
            _trayIcon.ContextMenu = _trayMenu;
            _trayIcon.DoubleClick += _launchDKGUI;
            _trayIcon.Visible = true;

            _mutex.WaitOne();
            _isEnabled = _readIconUpdateStatus();
            _changeContextMenuForUpdateStatus();
            _mutex.ReleaseMutex();
        }

        protected override void OnLoad(EventArgs e)
        {
            log.Info("Loading EmTray");
            Visible = false; // Hide form window.
            ShowInTaskbar = false; // Remove from taskbar.

            base.OnLoad(e);
        }

        /// <summary>
        /// Sets the stop flag and checks every 500 ms until the worker has left its loop, which can
        /// take up to one refresh interval plus one poll, and only then ends the message loop.
        /// </summary>
        private void OnExit(object sender, EventArgs e)
        {
            log.Info("Exiting EmTray");

            //end the worker thread
            if(_mirrorStateUpdateThread != null)
            {
                _terminateWorker = true;

                while(_mirrorStateUpdateThread.IsAlive)
                {
                    Thread.Sleep(REFRESH_RATE_MIN);
                }
            }
            Application.Exit();
        }

        /// <summary>
        /// Disposing the NotifyIcon removes it from the notification area.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            log.Info("Disposing EmTray");
            if (isDisposing) { _trayIcon.Dispose(); }

            base.Dispose(isDisposing);
        }
    }
}
