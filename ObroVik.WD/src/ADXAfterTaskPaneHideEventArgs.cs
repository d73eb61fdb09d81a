namespace ObroVik.WD
{
	/// <summary>
	/// This structure contains event data for the ADXAfterTaskPaneHide event.
	/// </summary>
	public class ADXAfterTaskPaneHideEventArgs : System.EventArgs, System.IDisposable
	{
		/// <summary>
		/// The internal constructor means only this assembly creates these, never subscribers.
		/// </summary>
		internal ADXAfterTaskPaneHideEventArgs()
		{
		}
		void System.IDisposable.Dispose()
		{
		}
	}
}
