using System;

namespace MMSharePointConnector.Utilities
{
	/// <summary>
	/// Simple elapsed-time measurement helper.
	/// </summary>
	public class Metrics
	{
        const bool Enabled = false;
		private System.DateTime _metricsNow;
		private System.DateTime _metricsThen;

		public Metrics()
		{
			this.Reset();
		}

		public void Reset()
		{
			_metricsThen = System.DateTime.Now;
			_metricsNow = System.DateTime.Now;
		}

		public void reportElapsed(string tagName)
		{
		}

		/// <summary>
		/// Get the Elapsed time
		/// </summary>
		/// <returns></returns>
		public System.TimeSpan GetElapsed()
		{
			// GetElapsed reports the gap between the two stored times, both set only in Reset, so
			// it is about zero until something else changes them.
			return new System.TimeSpan(_metricsNow.Subtract(this._metricsThen).Ticks);
		}
	}
}
