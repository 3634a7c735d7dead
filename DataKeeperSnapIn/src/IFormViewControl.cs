using Microsoft.ManagementConsole;

namespace DorneVik
{
	/// <summary>
	/// A WPF control shown in a console view. WpfToFormViewAdapter creates the control and then
	/// hands it the view, through which it reaches its scope node, the snap-in and the selection.
	/// </summary>
	public interface IFormViewControl
	{
		void Initialize(FormView view);
	}
}
