using System.ComponentModel;

namespace DortaTor.Hardware.Protocols
{
	/// <summary>
	/// base abstract class for ProtocolSettings
	/// </summary>
	public abstract class ProtocolSettings : INotifyPropertyChanged
	{
		#region INotifyPropertyChanged Members

		/// <summary>
		/// OnPropertyChanged
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
		{
			// With no subscribers the event field is null, so this check keeps a change with no
			// listeners from throwing.
			if (PropertyChanged != null)
			{
				PropertyChanged(this, e);
			}
		}

		/// <summary>
		/// PropertyChanged event handler
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

		#endregion INotifyPropertyChanged Members
	}
}
