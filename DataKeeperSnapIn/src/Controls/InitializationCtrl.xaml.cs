/*
 * Code-behind for a WPF user control whose only member here is a log4net logger.
 */
using log4net;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media.Animation;

namespace DorneVik.Controls
{
	/// <summary>
	/// Interaction logic for InitializationCtrl.xaml
	/// </summary>
	public partial class InitializationCtrl : UserControl
	{
		/// <summary>
		/// Static, so every instance shares one logger named after this control type.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(typeof(InitializationCtrl));
	}
}
