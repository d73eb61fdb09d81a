namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXEnter event.
	/// </summary>
	public class ADXEnterEventArgs : System.IDisposable
	{
		/// <summary>
		/// This does not derive from EventArgs; only this assembly constructs it.
		/// </summary>
		internal ADXEnterEventArgs()
		{
		}
		void System.IDisposable.Dispose()
		{
		}
	}
}
