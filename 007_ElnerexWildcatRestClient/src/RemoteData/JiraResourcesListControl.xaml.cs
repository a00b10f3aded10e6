/*
 * A user control that uses its own private JiraResourcesListViewModel as its DataContext. Setting
 * AllResources rebuilds the view model's sorted list, and SelectedResource returns the resource
 * whose Id matches the view model's selected id. OnOk passes its routed event args on to the host
 * through the Ok event.
 */
using System.Windows;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using Elnerex.UI.WPF.View_Models;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	/// <summary>
	/// Interaction logic for JiraResourcesListControl.xaml
	/// </summary>
	public partial class JiraResourcesListControl : UserControl
	{
		private JiraResourcesListViewModel ViewModel { get; set; } = new JiraResourcesListViewModel();

		public event System.EventHandler Ok;

		[System.ComponentModel.Bindable(true)]
		public IEnumerable<JiraResource> AllResources
		{
			get => ViewModel.Resources.Select(r => r.Data);
			set => ViewModel.Initialize(value);
		}

		public JiraResource SelectedResource { get => AllResources.FirstOrDefault(r => r.Id == ViewModel.SelectedResourceId); }

		public JiraResourcesListControl()
		{
			InitializeComponent();
			DataContext = ViewModel;
		}

		private void OnOk(object sender, RoutedEventArgs e)
		{
			Ok?.Invoke(this, e);
		}
	}
}
