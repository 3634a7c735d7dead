// STAND-IN: the managed API of the Microsoft Management Console host (MMC 3.0), which loads the
// DataKeeper snap-in (DataKeeperSnapIn). The console itself (its window, tree, result and actions panes) does
// not exist here, so nothing is ever shown: this holds only the types and members that the
// snap-in calls, keeping what the snap-in hands them so that its code runs as written.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Configuration.Install;
using System.Drawing;
using System.Threading;

namespace Microsoft.ManagementConsole
{
    /// <summary>
    /// Registers a snap-in with the console under a fixed GUID.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SnapInSettingsAttribute : Attribute
    {
        public SnapInSettingsAttribute(string guid)
        {
            Guid = guid;
        }

        public string Guid { get; private set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Vendor { get; set; }
    }

    /// <summary>
    /// Names the native resource file and resource ids the console's About box reads.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SnapInAboutAttribute : Attribute
    {
        public SnapInAboutAttribute(string resourceModule)
        {
            ResourceModule = resourceModule;
        }

        public string ResourceModule { get; private set; }
        public bool ApplicationBaseRelative { get; set; }
        public int DisplayNameId { get; set; }
        public int VersionId { get; set; }
        public int VendorId { get; set; }
        public int DescriptionId { get; set; }
        public int IconId { get; set; }
        public int LargeFolderBitmapId { get; set; }
        public int SmallFolderBitmapId { get; set; }
        public int SmallFolderSelectedBitmapId { get; set; }
    }

    /// <summary>
    /// Names the help file the console opens for the snap-in.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SnapInHelpTopicAttribute : Attribute
    {
        public SnapInHelpTopicAttribute(string helpTopic)
        {
            HelpTopic = helpTopic;
        }

        public string HelpTopic { get; private set; }
        public bool ApplicationBaseRelative { get; set; }
    }

    /// <summary>
    /// Names a help file linked into the console's help collection.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class SnapInLinkedHelpTopicAttribute : Attribute
    {
        public SnapInLinkedHelpTopicAttribute(string helpTopic)
        {
            HelpTopic = helpTopic;
        }

        public string HelpTopic { get; private set; }
        public bool ApplicationBaseRelative { get; set; }
    }

    /// <summary>
    /// Base of the installer that InstallUtil runs to register a snap-in; registration itself
    /// belongs to the console and is not done here.
    /// </summary>
    public class SnapInInstaller : Installer
    {
    }

    /// <summary>
    /// Named by using aliases of the snap-in only.
    /// </summary>
    public class MenuItemDefinition
    {
    }

    /// <summary>
    /// Named by using aliases of the snap-in only.
    /// </summary>
    public class ToolDefinition
    {
    }

    /// <summary>
    /// The snap-in object the console creates. Its thread is the one that built it; work from
    /// other threads is passed to that thread through its synchronization context.
    /// </summary>
    public class SnapIn
    {
        private readonly Thread thread = Thread.CurrentThread;
        private readonly SynchronizationContext context = SynchronizationContext.Current;
        private readonly Advanced.SnapInImageList smallImages = new Advanced.SnapInImageList();
        private int uiRegistrations;

        protected virtual void OnInitialize()
        {
        }

        public ScopeNode RootNode { get; set; }

        public Advanced.SnapInImageList SmallImages
        {
            get { return smallImages; }
        }

        /// <summary>
        /// The console lets the registered thread show its own windows; calls nest.
        /// </summary>
        public void RegisterCurrentThreadForUI()
        {
            uiRegistrations++;
        }

        public void UnregisterCurrentThreadForUI()
        {
            uiRegistrations--;
        }

        public bool InvokeRequired
        {
            get { return Thread.CurrentThread != thread; }
        }

        /// <summary>
        /// Runs method on the snap-in's thread and waits for it; on that thread, or when it has no
        /// synchronization context, the method runs at once.
        /// </summary>
        public object Invoke(Delegate method, params object[] args)
        {
            if (!InvokeRequired || context == null)
            {
                return method.DynamicInvoke(args);
            }
            object result = null;
            context.Send(delegate { result = method.DynamicInvoke(args); }, null);
            return result;
        }
    }

    /// <summary>
    /// A node of the console's scope tree.
    /// </summary>
    public class ScopeNode
    {
        private readonly ScopeNodeCollection children = new ScopeNodeCollection();
        private readonly ViewDescriptionCollection viewDescriptions = new ViewDescriptionCollection();
        private readonly ActionsPaneItemCollection actionsPaneItems = new ActionsPaneItemCollection();

        public string DisplayName { get; set; }
        public object Tag { get; set; }
        public int ImageIndex { get; set; }
        public int SelectedImageIndex { get; set; }

        public ScopeNodeCollection Children
        {
            get { return children; }
        }

        public ViewDescriptionCollection ViewDescriptions
        {
            get { return viewDescriptions; }
        }

        public ActionsPaneItemCollection ActionsPaneItems
        {
            get { return actionsPaneItems; }
        }
    }

    public class ScopeNodeCollection : Collection<ScopeNode>
    {
    }

    /// <summary>
    /// The views a node offers; DefaultIndex is the one shown when the node is selected.
    /// </summary>
    public class ViewDescriptionCollection : Collection<ViewDescription>
    {
        public int DefaultIndex { get; set; }
    }

    public abstract class ViewDescription
    {
        public string DisplayName { get; set; }

        /// <summary>
        /// The View subclass the console creates for this description.
        /// </summary>
        public Type ViewType { get; set; }
    }

    public class FormViewDescription : ViewDescription
    {
        /// <summary>
        /// The WinForms control the console creates and hands to the form view.
        /// </summary>
        public Type ControlType { get; set; }
    }

    [Flags]
    public enum MmcListViewOptions
    {
        None = 0,
        SingleSelect = 1
    }

    public class MmcListViewDescription : ViewDescription
    {
        public MmcListViewDescription(MmcListViewOptions options)
        {
            Options = options;
        }

        public MmcListViewOptions Options { get; private set; }
    }

    /// <summary>
    /// Handed to a view while the console initializes it.
    /// </summary>
    public sealed class AsyncStatus
    {
    }

    /// <summary>
    /// Handed to a view while the console shuts it down.
    /// </summary>
    public sealed class SyncStatus
    {
    }

    /// <summary>
    /// A result-pane view of a scope node; the console sets its node, snap-in and selection.
    /// </summary>
    public abstract class View
    {
        private readonly SelectionData selectionData = new SelectionData();

        public ScopeNode ScopeNode { get; internal set; }
        public SnapIn SnapIn { get; internal set; }

        public SelectionData SelectionData
        {
            get { return selectionData; }
        }

        protected virtual void OnInitialize(AsyncStatus status)
        {
        }

        protected virtual void OnShutdown(SyncStatus status)
        {
        }
    }

    public class MmcListView : View
    {
    }

    /// <summary>
    /// A view that hosts the WinForms control named by its FormViewDescription.
    /// </summary>
    public class FormView : View
    {
        public System.Windows.Forms.Control Control { get; internal set; }

        /// <summary>
        /// Asks the console for the context menu of the view (or of its selection) at a screen
        /// point; there is no console menu here.
        /// </summary>
        public void ShowContextMenu(Point screenPoint, bool forSelection)
        {
        }

        /// <summary>
        /// Asks the console to select node in its tree; there is no console tree here.
        /// </summary>
        public void SelectScopeNode(ScopeNode node)
        {
        }
    }

    /// <summary>
    /// What a view has selected, with the actions the console shows for it.
    /// </summary>
    public class SelectionData
    {
        private readonly ActionsPaneItemCollection actionsPaneItems = new ActionsPaneItemCollection();

        public string DisplayName { get; set; }
        public object SelectionObject { get; private set; }

        public ActionsPaneItemCollection ActionsPaneItems
        {
            get { return actionsPaneItems; }
        }

        public void Update(object selectionObject, bool multiSelection, object helpContext, object sharedData)
        {
            SelectionObject = selectionObject;
        }

        public void Clear()
        {
            SelectionObject = null;
            DisplayName = null;
            actionsPaneItems.Clear();
        }
    }

    public abstract class ActionsPaneItem
    {
    }

    public class ActionsPaneItemCollection : Collection<ActionsPaneItem>
    {
    }

    /// <summary>
    /// An entry of the actions pane; the console raises Triggered when it is chosen.
    /// </summary>
    public class Action : ActionsPaneItem
    {
        public delegate void ActionEventHandler(object sender, ActionEventArgs e);

        public event ActionEventHandler Triggered;

        public Action(string displayName, string description, int imageIndex, object tag)
        {
            DisplayName = displayName;
            Description = description;
            ImageIndex = imageIndex;
            Tag = tag;
            Enabled = true;
        }

        public string DisplayName { get; set; }
        public string Description { get; set; }
        public int ImageIndex { get; set; }
        public object Tag { get; set; }
        public bool Enabled { get; set; }
    }

    public class ActionEventArgs : EventArgs
    {
        public ActionEventArgs(Action action)
        {
            Action = action;
        }

        public Action Action { get; private set; }
    }
}

namespace Microsoft.ManagementConsole.Advanced
{
    /// <summary>
    /// The snap-in's image list: an image's index is the order in which it was added.
    /// </summary>
    public class SnapInImageList
    {
        private readonly List<Image> images = new List<Image>();

        public void Add(Image image)
        {
            images.Add(image);
        }
    }
}
