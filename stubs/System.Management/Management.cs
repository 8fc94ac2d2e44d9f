// Stand-in for WMI's System.Management: only the members that SCommLib.dll calls. A query of
// Win32_PnPEntity lists the ports COMn found in the folder that SCOMM_PORTS names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace System.Management
{
	public class ManagementBaseObject
	{
		private readonly Dictionary<string, object> Properties = new Dictionary<string, object>();

		internal ManagementBaseObject(string Caption)
		{
			Properties["Caption"] = Caption;
			// This is always 0 in this stub, whereas WMI reports each device's actual
			// Configuration Manager status.
			Properties["ConfigManagerErrorCode"] = 0u;
		}

		public object this[string propertyName] => Properties[propertyName];
	}

	public class ManagementObject : ManagementBaseObject
	{
		internal ManagementObject(string Caption)
			: base(Caption)
		{
		}
	}

	public class ManagementObjectCollection
	{
		private readonly List<ManagementObject> Items;

		internal ManagementObjectCollection(List<ManagementObject> Items)
		{
			this.Items = Items;
		}

		public ManagementObjectEnumerator GetEnumerator()
		{
			return new ManagementObjectEnumerator(Items.GetEnumerator());
		}

		public class ManagementObjectEnumerator : IDisposable
		{
			private List<ManagementObject>.Enumerator Items;

			internal ManagementObjectEnumerator(List<ManagementObject>.Enumerator Items)
			{
				this.Items = Items;
			}

			public ManagementBaseObject Current => Items.Current;

			public bool MoveNext()
			{
				return Items.MoveNext();
			}

			public void Dispose()
			{
			}
		}
	}

	public class ManagementObjectSearcher
	{
		private readonly string Query;

		public ManagementObjectSearcher(string queryString)
		{
			Query = queryString;
		}

		/// <summary>
		/// Each port COMn in the ports folder is one Win32_PnPEntity, captioned with the device it
		/// leads to.
		/// </summary>
		public ManagementObjectCollection Get()
		{
			List<ManagementObject> items = new List<ManagementObject>();
			string folder = Environment.GetEnvironmentVariable("SCOMM_PORTS");
			// Only the class name is matched and WHERE clauses are ignored, unlike WMI, which
			// evaluates the whole query. Any other class gives an empty collection.
			if (Regex.IsMatch(Query, @"\bfrom\s+Win32_PnPEntity\b", RegexOptions.IgnoreCase) && Directory.Exists(folder))
			{
				foreach (string path in Directory.GetFileSystemEntries(folder, "COM*"))
				{
					string port = Path.GetFileName(path);
					if (Regex.IsMatch(port, @"^COM\d+$"))
					{
						items.Add(new ManagementObject("Serial port on " + Realpath(path) + " (" + port + ")"));
					}
				}
			}
			return new ManagementObjectCollection(items);
		}

		[DllImport("libc")]
		private static extern IntPtr realpath(string path, IntPtr resolved);

		private static string Realpath(string path)
		{
			IntPtr resolved = realpath(path, IntPtr.Zero);
			string text = resolved == IntPtr.Zero ? path : Marshal.PtrToStringAnsi(resolved);
			Marshal.FreeHGlobal(resolved);
			return text;
		}
	}
}
