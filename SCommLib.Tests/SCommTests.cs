/*
 * Tests the SComm component against two linked ports, COM1 and COM2, that live as files in the
 * folder SCOMM_PORTS names, and reads what the component did back from files beside them and from
 * the port's DCB. New and Open register every component so that Dispose can close the ports still
 * open, delete the per-port files that have an extension, and close any forms. Record counts
 * OnComm events by CommEvent code. Wait and Pump keep the WinForms message loop running, so work
 * posted to it, such as the about box, can run while a test waits.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using SCommLib;
using Xunit;

namespace SCommLib.Tests
{
	/// <summary>
	/// Runs on the stand-ins: COM1 and COM2 in the folder SCOMM_PORTS names are the two ends of one
	/// null-modem cable.
	/// </summary>
	public class SCommTests : IDisposable
	{
		/// <summary>
		/// Null when the variable is unset, and then Write, Lines and Dispose throw in Path.Combine
		/// or Directory.GetFiles.
		/// </summary>
		private static readonly string Ports = Environment.GetEnvironmentVariable("SCOMM_PORTS");

		/// <summary>
		/// Never cleared, so a second Dispose, as in L8 and again afterwards from xUnit, closes
		/// only the ports still open.
		/// </summary>
		private readonly List<SComm> Made = new List<SComm>();

		private SComm New(short port)
		{
			SComm comm = new SComm();
			comm.CommPort = port;
			Made.Add(comm);
			return comm;
		}

		private SComm Open(short port, Action<SComm> setup = null)
		{
			SComm comm = New(port);
			setup?.Invoke(comm);
			comm.PortOpen = true;
			return comm;
		}

		public void Dispose()
		{
			foreach (SComm comm in Made.Where(c => c.PortOpen))
			{
				comm.PortOpen = false;
			}
			// Only files with an extension (COM1.in, COM1.out, COM1.err) are removed. The ports
			// COM1 and COM2 have none and stay, and an extra port such as COM12 must be deleted by
			// its own test.
			foreach (string file in Directory.GetFiles(Ports, "COM*").Where(Path.HasExtension))
			{
				File.Delete(file);
			}
			// ToList copies the forms first, because closing a form removes it from OpenForms
			// during the loop.
			foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
			{
				form.Close();
			}
		}

		private static ConcurrentDictionary<short, int> Record(SComm comm)
		{
			ConcurrentDictionary<short, int> events = new ConcurrentDictionary<short, int>();
			// CommEvent is read when the handler runs. A concurrent dictionary is used because
			// Wait reads it on the test thread while handlers may be adding to it.
			comm.OnComm += (sender, e) => events.AddOrUpdate(comm.CommEvent, 1, (k, n) => n + 1);
			return events;
		}

		private static void Wait(Func<bool> done)
		{
			// The deadline is 3 seconds. The final Assert checks again, so a condition that turns
			// true just at the deadline still passes.
			DateTime until = DateTime.Now.AddSeconds(3);
			while (!done() && DateTime.Now < until)
			{
				Application.DoEvents();
				Thread.Sleep(10);
			}
			Assert.True(done());
		}

		private static void Pump(int milliseconds)
		{
			// Unlike Wait, Pump has no condition and always runs the loop for the full time.
			DateTime until = DateTime.Now.AddMilliseconds(milliseconds);
			while (DateTime.Now < until)
			{
				Application.DoEvents();
				Thread.Sleep(10);
			}
		}

		private static void Write(string file, string text)
		{
			File.WriteAllText(Path.Combine(Ports, file), text);
		}

		/// <summary>The port's own output lines, as the kernel32 stand-in records them.</summary>
		private static string Lines(int port)
		{
			// Trim drops the trailing newline. When no line is raised, as after a close, the
			// result is "".
			return File.ReadAllText(Path.Combine(Ports, "COM" + port + ".out")).Trim();
		}

		[DllImport("libkernel32.so")]
		private static extern bool GetCommState(int handle, byte[] dcb);

		/// <summary>
		/// The DCB that the kernel32 stand-in keeps for the port: a pseudo-terminal itself keeps
		/// neither parity nor data bits.
		/// </summary>
		private static byte[] Dcb(SComm comm)
		{
			// 28 bytes is the size of the Win32 DCB: BaudRate at offset 4, the flag bits at 8, and
			// ByteSize, Parity and StopBits at 18, 19 and 20.
			byte[] dcb = new byte[28];
			// PortHandle is private, so it is read by reflection.
			int handle = (int)typeof(SComm).GetField("PortHandle", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(comm);
			Assert.True(GetCommState(handle, dcb));
			return dcb;
		}

		/// <summary>Baud rate, data bits, parity (0 none, 1 odd, 2 even) and stop bits (0 one, 1 one and a half, 2 two).</summary>
		private static uint[] Line(SComm comm)
		{
			byte[] dcb = Dcb(comm);
			return new uint[] { BitConverter.ToUInt32(dcb, 4), dcb[18], dcb[19], dcb[20] };
		}

		/// <summary>The handshaking bits of the DCB's flags: CTS flow 0x4, XON/XOFF out 0x100 and in 0x200.</summary>
		private static uint Handshake(SComm comm)
		{
			return BitConverter.ToUInt32(Dcb(comm), 8) & 0x304;
		}

		[Fact]
		public void L1_SetUpOpenAndClose()
		{
			SComm comm = New(1);
			// "19200,e,7,2" gives a baud rate of 19200, 7 data bits, even parity (2) and 2 stop
			// bits (2), so Line returns {19200, 7, 2, 2}.
			comm.Settings = "19200,e,7,2";
			comm.Handshaking = HandshakeConstants.comRTSXonXoff;
			comm.InBufferSize = 8192;
			comm.OutBufferSize = 8192;
			comm.NullDiscard = false;
			comm.ParityReplace = "?";
			comm.DTREnable = true;
			comm.RTSEnable = true;
			comm.PortOpen = true;
			Assert.True(comm.PortOpen);
			Assert.Equal(new uint[] { 19200, 7, 2, 2 }, Line(comm));
			Assert.Equal(0x304u, Handshake(comm));
			// Setting RTSEnable to true again leaves the handshaking bits at 0x304.
			comm.RTSEnable = true;
			Assert.Equal(0x304u, Handshake(comm));
			Assert.Equal("DTR RTS", Lines(1));
			Assert.Throws<comPortIsOpen>(() => comm.PortOpen = true);
			// Buffer sizes can only be changed while the port is closed.
			Assert.Throws<comPortIsOpen>(() => comm.InBufferSize = 4096);
			Assert.Throws<comPortIsOpen>(() => comm.OutBufferSize = 4096);
			comm.DTREnable = false;
			Assert.Equal("RTS", Lines(1));
			comm.Handshaking = HandshakeConstants.comNone;
			Assert.Equal(0u, Handshake(comm));
			comm.PortOpen = false;
			Assert.False(comm.PortOpen);
			// Closing drops both DTR and RTS, so the output file holds no lines.
			Assert.Equal("", Lines(1));
			comm.PortOpen = true;
			// Dispose on an open port closes it and drops its lines as well.
			comm.Dispose();
			Assert.Equal("", Lines(1));
		}

		[Fact]
		public void L1_ErrorsOnAClosedOrMissingPort()
		{
			// No file COM9 exists, so opening this port fails.
			SComm comm = New(9);
			Assert.Throws<comPortIsNotOpen>(() => comm.Input);
			Assert.Throws<comPortIsNotOpen>(() => comm.Output = "x");
			Assert.Throws<comPortIsNotOpen>(() => comm.OutBufferCount = 0);
			// Reading the count on a closed port gives 0, while setting it throws.
			Assert.Equal(0, comm.OutBufferCount);
			Assert.Throws<comPortOperationFailed>(() => comm.PortOpen = true);
			Assert.False(comm.PortOpen);
			// SetCommState refuses 12345 baud after CreateFile took the port: it is closed again.
			comm = New(1);
			comm.Settings = "12345,n,8,1";
			Assert.Throws<comPortOperationFailed>(() => comm.PortOpen = true);
			// The failed open left no line raised.
			Assert.Equal("", Lines(1));
		}

		[Fact]
		public void L1_ReopenedPortStopsTheOldPollThread()
		{
			SComm far = Open(2);
			SComm comm = Open(1, c => c.RThreshold = 1);
			FieldInfo field = typeof(SComm).GetField("RcvThread", BindingFlags.NonPublic | BindingFlags.Instance);
			Thread old = (Thread)field.GetValue(comm);
			// Closed and opened again before the old poll thread has seen the close.
			comm.OnComm += (sender, e) =>
			{
				// Only the first event that still sees the old thread reopens the port. After the
				// reopen, the field holds the new thread and later events skip this.
				if (field.GetValue(comm) == old)
				{
					comm.PortOpen = false;
					comm.PortOpen = true;
				}
			};
			far.Output = "x";
			Wait(() => field.GetValue(comm) != old);
			// The old thread ending within one second shows that the reopen stopped it.
			Assert.True(old.Join(1000));
		}

		[Fact]
		public void L2_SendTextAndBytes()
		{
			SComm far = Open(2, c => c.InputMode = InputModeConstants.comInputModeBinary);
			SComm comm = Open(1, c => c.SThreshold = 1);
			ConcurrentDictionary<short, int> events = Record(comm);
			// The "é" arrives as the single byte 0xE9, not as two UTF-8 bytes, so 2 text bytes
			// plus the 2 array bytes give the count of 4 checked below.
			comm.Output = "A\u00e9";
			comm.Output = new byte[] { 0, 255 };
			Wait(() => far.InBufferCount == 4);
			Assert.Equal(new byte[] { 0x41, 0xE9, 0, 255 }, (byte[])far.Input);
			Wait(() => events.ContainsKey((short)OnCommConstants.comEvSend));
		}

		[Fact]
		public void L2_OutBufferCountZeroEmptiesTheQueue()
		{
			SComm far = Open(2);
			SComm comm = Open(1, c => c.Handshaking = HandshakeConstants.comXonXoff);
			// XOFF from the far end holds COM1's output, so what is sent stays queued.
			far.Output = "\u0013";
			Thread.Sleep(200);
			comm.Output = new string('x', 100);
			Thread.Sleep(500);
			Assert.Equal(100, comm.OutBufferCount);
			comm.OutBufferCount = 0;
			Assert.Equal(0, comm.OutBufferCount);
			// A chunk already handed to WriteFile goes if XON comes within its 200 ms timeout.
			Thread.Sleep(500);
			// XON only comes 500 ms after the queue was emptied, past that timeout, so just "end"
			// arrives and the count of 3 holds.
			far.Output = "\u0011";
			Thread.Sleep(300);
			comm.Output = "end";
			Wait(() => far.InBufferCount == 3);
			Assert.Equal("end", far.Input);
		}

		[Fact]
		public void L3_Receive()
		{
			SComm far = Open(2);
			SComm comm = Open(1, c =>
			{
				c.RThreshold = 1;
				c.EOFEnable = true;
				c.InputLen = 4;
			});
			ConcurrentDictionary<short, int> events = Record(comm);
			// 0x1A is the EOF character, which makes 7 bytes in all.
			far.Output = "abcdef\u001a";
			Wait(() => comm.InBufferCount == 7);
			Wait(() => events.ContainsKey((short)OnCommConstants.comEvReceive));
			// With InputLen 4 only "abcd" is taken, leaving "ef" and the EOF byte.
			Assert.Equal("abcd", comm.Input);
			Assert.False(events.ContainsKey((short)OnCommConstants.comEvEof));
			comm.InputMode = InputModeConstants.comInputModeBinary;
			comm.InputLen = 0;
			// With InputLen 0 all that remains is read, and the EOF byte is kept in the data.
			Assert.Equal(new byte[] { (byte)'e', (byte)'f', 26 }, (byte[])comm.Input);
			Wait(() => events.ContainsKey((short)OnCommConstants.comEvEof));
			comm.NullDiscard = true;
			far.Output = "z\0z";
			// The count reaches 3 with the NUL still in the buffer, but with NullDiscard set the
			// read gives only the two z's.
			Wait(() => comm.InBufferCount == 3);
			Assert.Equal(new byte[] { (byte)'z', (byte)'z' }, (byte[])comm.Input);
			far.Output = "more";
			Wait(() => comm.InBufferCount == 4);
			// Setting the count to 0 discards what was received.
			comm.InBufferCount = 0;
			Assert.Equal(0, comm.InBufferCount);
		}

		[Fact]
		public void L4_ModemLinesRaiseTheirOwnEvents()
		{
			SComm comm = Open(1);
			ConcurrentDictionary<short, int> events = Record(comm);
			string lines = "";
			// Each pass adds one more line name to COM1.in, so only the newly named line changes
			// and exactly one event kind is expected.
			foreach (var change in new[] { ("CTS", OnCommConstants.comEvCTS), ("DSR", OnCommConstants.comEvDSR), ("DCD", OnCommConstants.comEvCD), ("RING", OnCommConstants.comEvRing) })
			{
				events.Clear();
				lines += change.Item1 + " ";
				Write("COM1.in", lines);
				Wait(() => events.Count > 0);
				Assert.Equal(new[] { (short)change.Item2 }, events.Keys);
			}
			Assert.True(comm.CTSHolding && comm.DSRHolding && comm.CDHolding);
			// Naming only DCD drops CTS, DSR and RING, which leaves CD held.
			Write("COM1.in", "DCD");
			Wait(() => !comm.CTSHolding);
			Assert.False(comm.DSRHolding);
			Assert.True(comm.CDHolding);
		}

		[Fact]
		public void L5_LineErrorsRaiseTheirOwnEvents()
		{
			SComm comm = Open(1);
			ConcurrentDictionary<short, int> events = Record(comm);
			// Each error word written to COM1.err comes back as its ErrorConstants code in
			// CommEvent.
			foreach (var error in new[] { ("BREAK", ErrorConstants.comBreak), ("FRAME", ErrorConstants.comFrame), ("OVERRUN", ErrorConstants.comOverrun), ("RXOVER", ErrorConstants.comRxOver), ("PARITY", ErrorConstants.comRxParity) })
			{
				events.Clear();
				Write("COM1.err", error.Item1);
				Wait(() => events.Count > 0);
				Assert.Equal(new[] { (short)error.Item2 }, events.Keys);
			}
		}

		[Fact]
		public void L6_Break()
		{
			SComm comm = Open(1);
			comm.Break = true;
			Assert.Equal("DTR RTS BREAK", Lines(1));
			comm.Break = false;
			Assert.Equal("DTR RTS", Lines(1));
		}

		[Fact]
		public void L7_PortNames()
		{
			SComm comm = New(2);
			// A port's name is the caption that the System.Management query gives, "Serial port on
			// <path> (COMn)".
			Assert.EndsWith("(COM2)", comm.PortName);
			// No entry COM3 exists, so the name is empty.
			Assert.Equal("", comm.getPortName(3));
			// An empty file named COM12 is enough for it to be listed as a port.
			Write("COM12", "");
			try
			{
				Assert.EndsWith("(COM1)", comm.getPortName(1));
				Assert.EndsWith("(COM12)", comm.getPortName(12));
			}
			finally
			{
				File.Delete(Path.Combine(Ports, "COM12"));
			}
		}

		[Fact]
		public void L8_VersionAndAboutBox()
		{
			string fileVersion = FileVersionInfo.GetVersionInfo(typeof(SComm).Assembly.Location).FileVersion;
			// About boxes of components that earlier tests made open first.
			Pump(1500);
			// Run here, Dispose closes those early about boxes and the ports before the checks
			// below.
			Dispose();
			SComm comm = New(1);
			Assert.Equal(new Version(fileVersion), comm.DLLVersion);
			Assert.Equal(comm.DLLVersion, SComm.DLLVer);
			// The about box is only shown while the minor number is 0.
			Assert.Equal(0, SComm.DLLVer.Minor);
			Pump(500);
			Assert.Empty(Application.OpenForms.OfType<frmAbout>());
			Wait(() => Application.OpenForms.OfType<frmAbout>().Any());
			// Pumping longer lets any second box appear, so Single checks that the box is shown
			// only once.
			Pump(1500);
			frmAbout about = Assert.Single(Application.OpenForms.OfType<frmAbout>());
			Assert.Contains(SComm.DLLVer.ToString(), string.Concat(about.Controls.Cast<Control>().Select(c => c.Text)));
			about.Controls.OfType<Button>().Single().PerformClick();
			Wait(() => !Application.OpenForms.OfType<frmAbout>().Any());
		}

		[Fact]
		public void L9_InADesigner()
		{
			using (DesignSurface surface = new DesignSurface(typeof(Form)))
			{
				IDesignerHost host = (IDesignerHost)surface.GetService(typeof(IDesignerHost));
				SComm comm = (SComm)host.CreateComponent(typeof(SComm));
				Assert.Same(host.RootComponent, comm.ParentForm);
				comm.PortOpen = true;
				// On a design surface, opening the port has no effect and throws nothing.
				Assert.False(comm.PortOpen);
			}
		}

		[Fact]
		public void Settings_GiveTheDeviceParityDataAndStopBits()
		{
			SComm comm = Open(1);
			// With no Settings given, the port opens at 9600 baud, 8 data bits, no parity and one
			// stop bit.
			Assert.Equal(new uint[] { 9600, 8, 0, 0 }, Line(comm));
			comm.Settings = "19200,e,7,2";
			Assert.Equal(new uint[] { 19200, 7, 2, 2 }, Line(comm));
			comm.Settings = "9600,o,8,1";
			Assert.Equal(new uint[] { 9600, 8, 1, 0 }, Line(comm));
			// 1.5 stop bits is DCB value 1, together with 5 data bits.
			comm.Settings = "9600,n,5,1.5";
			Assert.Equal(new uint[] { 9600, 5, 0, 1 }, Line(comm));
		}
	}
}
