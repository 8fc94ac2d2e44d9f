using System;

namespace SCommLib
{
	/// <summary>
	/// Thrown when a setting that needs a closed port is changed, or the port is opened twice.
	/// </summary>
	public class comPortIsOpen : Exception
	{
		public comPortIsOpen(string Setting)
			: base("The port is already open (" + Setting + ")")
		{
		}
	}

	/// <summary>
	/// Thrown when data is sent, read or counted while the port is closed.
	/// </summary>
	public class comPortIsNotOpen : Exception
	{
		public comPortIsNotOpen()
			: base("The port is not open")
		{
		}
	}

	/// <summary>
	/// Thrown when the serial driver refuses to open or close the port.
	/// </summary>
	public class comPortOperationFailed : Exception
	{
		public comPortOperationFailed(string Operation)
			: base("The port operation failed: " + Operation)
		{
		}
	}
}
