using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Elnerex.UI.WPF.ViewModels
{
	/// <summary>
	/// Base of the view models: raises PropertyChanged for the names it is given.
	/// </summary>
	public class ObservableModel : INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Raises PropertyChanged; called from a setter it names that property. Overrides see
		/// every name, also those given together to the other overload.
		/// </summary>
		public virtual void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>Raises PropertyChanged as it is, for another sender (a change passed on from a child model).</summary>
		protected void FirePropertyChangedEvent(object sender, PropertyChangedEventArgs e)
		{
			PropertyChanged?.Invoke(sender, e);
		}

		public void NotifyPropertyChanged(params string[] propertyNames)
		{
			foreach (var propertyName in propertyNames)
			{
				NotifyPropertyChanged(propertyName);
			}
		}
	}
}
