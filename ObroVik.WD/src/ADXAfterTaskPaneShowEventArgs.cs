namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXAfterTaskPaneShow event.
	/// </summary>
	public class ADXAfterTaskPaneShowEventArgs : System.EventArgs, System.IDisposable
	{
		/// <summary>
		/// The internal constructor means only this assembly creates these, never subscribers.
		/// </summary>
		internal ADXAfterTaskPaneShowEventArgs()
		{
		}
		void System.IDisposable.Dispose()
		{
		}
	}
}
