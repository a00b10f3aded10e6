using System;
using System.Windows;
using System.Windows.Media;

namespace Elnerex.UI.WPF.ViewModels
{
	/// <summary>
	/// Asks the dialog showing the view model to close with the given result.
	/// </summary>
	public class RequestCloseDialogEventArgs : EventArgs
	{
		public RequestCloseDialogEventArgs(bool? dialogResult)
		{
			DialogResult = dialogResult;
		}

		public bool? DialogResult { get; }
	}

	/// <summary>
	/// A view model that decides when its dialog closes.
	/// </summary>
	public interface IDialogResultViewModel
	{
		event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;
	}

	/// <summary>
	/// Holds a view model as a XAML resource, so bindings outside the DataContext can reach it.
	/// </summary>
	public class ObservableViewModelKeeper<T> : ObservableModel
	{
		private T m_model;

		public T Model
		{
			get { return m_model; }
			set
			{
				m_model = value;
				NotifyPropertyChanged();
			}
		}
	}

	/// <summary>
	/// An image as a dialog shows it: source, size and margin.
	/// </summary>
	public class ImageSourceViewModel : ObservableModel
	{
		private ImageSource m_source;
		private double m_height = double.NaN;
		private double m_width = double.NaN;
		private Thickness m_marging;

		public ImageSource Source
		{
			get { return m_source; }
			set { m_source = value; NotifyPropertyChanged(); }
		}

		public double Height
		{
			get { return m_height; }
			set { m_height = value; NotifyPropertyChanged(); }
		}

		public double Width
		{
			get { return m_width; }
			set { m_width = value; NotifyPropertyChanged(); }
		}

		public Thickness Marging
		{
			get { return m_marging; }
			set { m_marging = value; NotifyPropertyChanged(); }
		}
	}
}
