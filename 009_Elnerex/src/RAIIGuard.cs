using System;

namespace Elnerex
{
	/// <summary>
	/// Simple RAII-mimic class for wrapping an action where initializer and cleanup actions occur
	/// </summary>
	/// <seealso cref="System.IDisposable" />
	internal sealed class RAIIGuard : IDisposable
	{
		internal RAIIGuard(Action init, Action cleanup)
		{
			Cleanup = cleanup;
			// Cleanup is stored before init runs, but if init throws the constructor fails and no
			// instance exists to dispose.
			init?.Invoke();
		}

		private bool m_disposedValue = false;

		private Action Cleanup { get; set; }

		private void Dispose(bool disposing)
		{
			if (!m_disposedValue)
			{
				if (disposing)
				{
					// Cleared after running so repeated Dispose calls never invoke cleanup twice.
					Cleanup?.Invoke();
					Cleanup = null;
				}

				m_disposedValue = true;
			}
		}

		public void Dispose()
		{
			Dispose(true);
		}
	}

	/// <summary>
	/// Simple RAII-mimic class that ties a resource to the start and stop of a calling code scope.
	/// </summary>
	internal sealed class RAIIGuard<T> : IDisposable
	{
		internal RAIIGuard(Func<T> init, Action<T> cleanup)
		{
			Cleanup = cleanup;
			Resource = init();
		}

		internal T Resource { get; set; }

		private Action<T> Cleanup { get; set; }

		public void Dispose()
		{
			// Unlike the non-generic guard, every Dispose call runs cleanup again.
			Cleanup?.Invoke(Resource);
		}
	}
}
