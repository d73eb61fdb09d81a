namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXDPIChanged event.
	/// </summary>
	public class ADXDPIChangedEventArgs : System.EventArgs, System.IDisposable
	{
		/// <summary>
		/// The defaults of 96 and 1.0 are always overwritten by the only constructor.
		/// </summary>
		private int dpi = 96;
		private float dpiFactor = 1.0f;

		internal ADXDPIChangedEventArgs(int dpi, float dpiFactor)
		{
			this.dpi = dpi;
			this.dpiFactor = dpiFactor;
		}

		public int DPI
		{
			get
			{
				return dpi;
			}
		}

		/// <summary>
		/// The factor is passed in separately, not derived from DPI here.
		/// </summary>
		public float DPIFactor
		{
			get
			{
				return dpiFactor;
			}
		}

		void System.IDisposable.Dispose()
		{
		}
	}
}
