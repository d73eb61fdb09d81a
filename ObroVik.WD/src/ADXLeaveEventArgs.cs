namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXLeave event.
	/// </summary>
	public class ADXLeaveEventArgs : System.IDisposable
	{
		/// <summary>
		/// This does not derive from EventArgs; only this assembly constructs it.
		/// </summary>
		internal ADXLeaveEventArgs()
		{
		}
		void System.IDisposable.Dispose()
		{
		}
	}
}
