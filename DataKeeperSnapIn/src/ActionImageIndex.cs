/*
 * Numbers a set of image slots from zero in declaration order, with None set to -1 as a value
 * outside that range.
 */
using System.ComponentModel;
using System.Management;
using System.Threading;
using System.Windows;
using System.Windows.Forms;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;
using Microsoft.ManagementConsole;
using System.Windows.Forms.Integration;
using System.Windows.Controls;
using Microsoft.ManagementConsole.Advanced;
using MenuItemDefinition = Microsoft.ManagementConsole.MenuItemDefinition;
using ToolDefinition = Microsoft.ManagementConsole.ToolDefinition;
using System.Security.Principal;
using System.Net.Sockets;
using DescriptionAttribute = System.ComponentModel.DescriptionAttribute;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Timers;
using DorneVik.DataKeeper;
using Timer = System.Windows.Forms.Timer;

namespace DorneVik
{
    public enum ActionImageIndex
    {
        /// <summary>
        /// App follows None, so it takes 0 and each later name counts up by one from there.
        /// </summary>
        None = -1,
        App, Jobs, Job, Reports, Report, Good, Warning, Bad,
        /// <summary>
        /// Add is 8 and Reverse is 15; inserting or reordering names shifts every later value.
        /// </summary>
        Add, Delete, Rename, Mirror, Pause, Break, Resync, Reverse,
        Lock, Unlock, Reassign, Properties, DataAddRemove
    }
}
