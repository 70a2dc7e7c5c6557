using Aufgaben.Classes;
using System.Windows;

namespace Aufgaben.View
{
	/// <summary>
	/// Dialog window for application updates
	/// </summary>
	public partial class UpdateView : Window
	{
		public UpdateView(UpdateService updateService)
		{
			InitializeComponent();
			// Each window gets its own view model, which receives this window along with the
			// service.
			DataContext = new UpdateViewModel(updateService, this);
		}
	}
}
