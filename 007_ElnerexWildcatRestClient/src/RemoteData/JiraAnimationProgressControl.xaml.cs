/*
 * Backs a user control with one bindable Title string stored as a dependency property, so markup,
 * styles or bindings can set its caption.
 */
using System.Windows;
using System.Windows.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public partial class JiraAnimationProgressControl : UserControl
	{
		[System.ComponentModel.Bindable(true)]
		public string Title
        {
            get { return (string)GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }
		public const string LoadingDefault = "Loading";
		/// <summary>
		/// Registered with LoadingDefault as the metadata default, so Title reads "Loading" until
		/// something sets or binds it.
		/// </summary>
		public static readonly DependencyProperty TitleProperty = DependencyProperty.Register(
			nameof(Title),
            typeof(string),
            typeof(JiraAnimationProgressControl),
            new UIPropertyMetadata(LoadingDefault));

		public JiraAnimationProgressControl()
        {
            InitializeComponent();
        }
	}
}
