namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXBeforeTaskPaneShow event.
	/// </summary>
	public class ADXBeforeTaskPaneShowEventArgs : System.EventArgs, System.IDisposable
	{
		/// <summary>
		/// The internal constructor means only this assembly can create instances, never
		/// subscribers.
		/// </summary>
		internal ADXBeforeTaskPaneShowEventArgs()
		{
		}
		void System.IDisposable.Dispose()
		{
		}
	}
}
