using System.Threading;

namespace Elnerex.UI.WPF.ViewModels
{
	/// <summary>
	/// A view model that runs background work: IsBusy is true from the first BeginAsyncTask until
	/// the matching last EndAsyncTask, and a change of it is notified.
	/// </summary>
	public class ObservableAsyncModel : ObservableModel
	{
		private int m_asyncTaskCount;

		public bool IsBusy => m_asyncTaskCount > 0;

		protected void BeginAsyncTask()
		{
			if (Interlocked.Increment(ref m_asyncTaskCount) == 1)
			{
				NotifyPropertyChanged(nameof(IsBusy));
			}
		}

		protected void EndAsyncTask()
		{
			if (Interlocked.Decrement(ref m_asyncTaskCount) == 0)
			{
				NotifyPropertyChanged(nameof(IsBusy));
			}
		}
	}
}
