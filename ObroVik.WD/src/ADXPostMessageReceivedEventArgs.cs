namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXPostMessageReceived event.
	/// </summary>
	public class ADXPostMessageReceivedEventArgs : System.IDisposable
	{
		private System.IntPtr _wParam = System.IntPtr.Zero;
		private System.IntPtr _lParam = System.IntPtr.Zero;

		/// <summary>
		/// Both parameters are stored as passed and exposed read-only, so handlers see exactly what
		/// was posted.
		/// </summary>
		internal ADXPostMessageReceivedEventArgs(System.IntPtr wParam, System.IntPtr lParam)
		{
			_wParam = wParam;
			_lParam = lParam;
		}

		#region IDisposable Members

		/// <summary>
		/// Dispose is explicit and empty; nothing here owns a handle.
		/// </summary>
		void System.IDisposable.Dispose()
		{
		}

		#endregion

		///<summary>
		///Contains additional message-specific information. Its value depends on the Message property of the ADXPostMessage service.
		///</summary>
		public System.IntPtr WParam
		{
			get
			{
				// The IntPtr width follows the process bitness, so values can be truncated when
				// narrowed to int.
				return _wParam;
			}
		}

		/// <summary>
		/// Contains additional message-specific information. Its value depends on the Message property of the ADXPostMessage service.
		/// </summary>
		public System.IntPtr LParam
		{
			get
			{
				return _lParam;
			}
		}
	}
}
