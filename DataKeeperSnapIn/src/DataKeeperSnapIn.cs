/*
 * MMC snap-in that sets up log4net from a config file in a cfg folder beside the assembly, and on
 * initialization stores itself in a static field, takes the service singleton, registers the node
 * images and builds the root scope node. The static helpers then use that instance. InitMmcHandle
 * records the console's top-level window. ShowModalWindow shows WPF dialogs with that window
 * disabled until the outermost dialog closes. So OnInitialize must run before either helper, and
 * InitMmcHandle before ShowModalWindow.
 */
using log4net;
using log4net.Config;
using Microsoft.ManagementConsole;
using DorneVik.DataKeeper;
using DorneVik.Properties;
using DorneVik.ScopeNodes;
using System;
using System.IO;			// FileInfo
using System.Reflection;
using System.Runtime.InteropServices; // DllImport
using System.Windows;
using System.Windows.Interop;

namespace DorneVik
{
	[SnapInSettingsAttribute(
		"{9acc366f-20a5-4ab5-b8b5-784762350697}", // MUST be a STATIC guid - should always be the same, and uniquely identifies this snapin
		DisplayName = "DorneVik DataKeeper", // A friendly name for the snapin
		Description = "DorneVik DataKeeper MMC SnapIn", 
		Vendor = "DorneVik Technology, Inc.")]
	
	[SnapInAboutAttribute(
		"DataKeeperSnapInAbout.dll", 
		ApplicationBaseRelative = true, 
		DisplayNameId = 101,
		VersionId = 100100,
		VendorId = 102,
		DescriptionId = 103,
		IconId = 107,
		LargeFolderBitmapId = 106,
		SmallFolderBitmapId = 105,
		SmallFolderSelectedBitmapId = 105
		)]

	[SnapInHelpTopicAttribute("res\\DataKeeper.chm", ApplicationBaseRelative = true)]
	[SnapInLinkedHelpTopicAttribute("res\\DataKeeper.chm", ApplicationBaseRelative = true)]
    class DataKeeperSnapIn : SnapIn
	{
		/// <summary>
		/// Set in OnInitialize; InitMmcHandle and ShowModalWindow dereference it.
		/// </summary>
		static DataKeeperSnapIn instance;
		DataKeeperService svc;

		[DllImport("user32.dll", ExactSpelling = true)]
		static extern IntPtr GetAncestor(IntPtr hwnd, uint gaFlags);

		[DllImport("user32.dll", ExactSpelling = true)]
		static extern bool EnableWindow(IntPtr hWnd, bool bEnable);

		/// <summary>
		/// Zero until InitMmcHandle runs, then the root console window that dialogs are owned by
		/// and that is disabled while they show.
		/// </summary>
		IntPtr mmcHandle = IntPtr.Zero;

		private static readonly ILog log = LogManager.GetLogger(typeof(DataKeeperSnapIn));
		public DataKeeperSnapIn()
		{
			string path = Assembly.GetExecutingAssembly().Location;
			// Cuts the file name at the last backslash, leaving the assembly's directory.
			path = path.Substring(0, path.LastIndexOf('\\'));
			// ConfigureAndWatch reloads the logging setup whenever the file changes.
			log4net.Config.XmlConfigurator.ConfigureAndWatch(new FileInfo(path + "\\cfg\\log4net.Config.xml"));
			log.Info("DorneVik DataKeeper MMC Snap-in started");
        }

		/// <summary>
		/// Adds the images used to decorate nodes to the snap-in image list. The order in which
		/// the images are added determines their indices.
		/// </summary> 
		void AddImages()
		{
			// Index follows call order: App is 0, Jobs 1, Job 2, and so on up to DataAddRemove at
			// 20.
			SmallImages.Add(Resources.App);
			SmallImages.Add(Resources.Jobs);
			SmallImages.Add(Resources.Job);
			SmallImages.Add(Resources.Reports);
			SmallImages.Add(Resources.Report);
			SmallImages.Add(Resources.Good);
			SmallImages.Add(Resources.Warning);
			SmallImages.Add(Resources.Bad);
			SmallImages.Add(Resources.Add);
			SmallImages.Add(Resources.Delete);
			SmallImages.Add(Resources.Rename);
			SmallImages.Add(Resources.Play);
			SmallImages.Add(Resources.Pause);
			SmallImages.Add(Resources.Break);
			SmallImages.Add(Resources.Resync);
			SmallImages.Add(Resources.Reverse);
			SmallImages.Add(Resources.Lock);
			SmallImages.Add(Resources.Unlock);
			SmallImages.Add(Resources.Reassign);
			SmallImages.Add(Resources.Properties);
			SmallImages.Add(Resources.DataAddRemove);
		}

		public DataKeeperService DataKeeperService
		{
			get { return svc; }
		}

		internal static void InitMmcHandle(IntPtr handle)
		{
			// Only the first call takes effect.
			if (instance.mmcHandle == IntPtr.Zero)
			{
				// GA_ROOT walks up to the root window, so any window handle inside the console
				// yields the same top-level handle.
				instance.mmcHandle = GetAncestor(handle, GA_ROOT);
				if (log.IsDebugEnabled)
					log.Debug("InitMmcHandle: " + instance.mmcHandle.ToString());
			}
		}

		protected override void OnInitialize()
		{
			// critical 
		    base.OnInitialize();
			try
			{
				instance = this;
				svc = DataKeeperService.Instance;
				AddImages();
				// Inner try keeps a scope-tree failure apart, so the instance, service and images
				// stay set even if RootScopeNode throws.
				try
				{
					base.RootNode = new RootScopeNode(this);
				}
				catch (Exception ex)
				{
					log.Error("Failed to create scope tree", ex);
				}
			}
			catch (Exception ex)
			{
				log.Error("Failed to initialize snap-in", ex);
			}
		}

		public RootScopeNode RootNode
		{
			get { return base.RootNode as RootScopeNode; }
		}

	    /// <summary>
	    /// Flag value passed to GetAncestor to request the root window.
	    /// </summary>
	    const int GA_ROOT = 2;
        
		/// <summary>
		/// Number of ShowModalWindow calls still open, counting nested ones.
		/// </summary>
		static int modalWindowCount = 0;
		public static bool? ShowModalWindow(Window window)
		{
			try
			{
				// The matching decrement is in finally, so the count stays balanced even when
				// showing fails.
				modalWindowCount++;
				if (log.IsDebugEnabled)
					log.Debug("ShowModalWindow: " + window.GetType().Name);
				// Only the outermost dialog disables the console and takes it as owner. Example: A
				// opens (count 1, disabled), A opens B (2), B closes (1, still disabled), A closes
				// (0, re-enabled).
				if (modalWindowCount == 1)
				{
					instance.RegisterCurrentThreadForUI();

					// Disable MMC
					EnableWindow(instance.mmcHandle, false);

					// Create new parent window
					var helper = new WindowInteropHelper(window);
					helper.Owner = instance.mmcHandle;
				}
				return window.ShowDialog();
			}
			catch (Exception ex)
			{
				log.Error("Failed to show modal dialog", ex);
				// A failure reports false, the same as a cancelled dialog.
				return false;
			}
			finally
			{
				modalWindowCount--;
				// Runs only when the last open dialog has returned.
				if (modalWindowCount <= 0)
				{
					if (log.IsDebugEnabled)
						log.Debug("Re-enabling MMC window");
					// Enable MMC
					EnableWindow(instance.mmcHandle, true);
					instance.UnregisterCurrentThreadForUI();
				}
			}
		}

		public static void EnsureTopness(Window win)
		{
			// Setting Topmost on and then off raises the window above others without leaving it
			// pinned there.
			win.Activate();
			win.Topmost = true;  // important
			win.Topmost = false; // important
			win.Focus();         // important
		}
	}
}
