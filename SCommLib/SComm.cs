/*
 * Wraps a Windows serial port as a designer component that talks to the driver through Win32 calls
 * and reports activity through the OnComm event. Opening through PortOpen runs PortOpenSetup to
 * configure the handle, then starts two background threads. PortCheck polls the driver for queue
 * size, line errors and modem-line changes. XmtThProc drains the UserBuf ring buffer that Output
 * fills. Both threads and the property setters share PortHandle, guarded by PortLock, and the
 * threads stop once it drops below 1 or a newer thread replaces them; FireOnComm hands each event
 * to the SynchronizationContext captured in the constructor.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace SCommLib
{
	[DefaultEvent("OnComm")]
	public partial class SComm : Component
	{
		/// <summary>
		/// Handler type for OnComm. FireOnComm invokes it with a null sender and null arguments, so
		/// a handler reads CommEvent to learn what happened.
		/// </summary>
		public delegate void _OnComm(object sender, EventArgs e);

		/// <summary>
		/// Mirrors the Win32 DCB used by GetCommState and SetCommState; the control switches are
		/// packed into Flags, which the Set methods edit with masks.
		/// </summary>
		private struct DeviceControlBlock
		{
			public uint Length;

			public uint BaudRate;

			/// <summary>
			/// Packed bitfield, changed only through masks in SetDTR, SetRTS, SetHandshaking and
			/// SetNullDiscard.
			/// </summary>
			public uint Flags;

			public ushort Reserved;

			public ushort XonLimit;

			public ushort XoffLimit;

			public byte ByteSize;

			public byte Parity;

			public byte StopBits;

			public byte XonChar;

			public byte XoffChar;

			public byte ErrorChar;

			public byte EofChar;

			public byte EvtChar;

			public ushort Reserved1;
		}

		/// <summary>
		/// Layout of the Win32 COMMTIMEOUTS structure, all values in milliseconds; SetTimeOut fills
		/// it.
		/// </summary>
		private struct CommTimeouts
		{
			public uint ReadInterval;

			public uint ReadTotalMultiplier;

			public uint ReadTotalConstant;

			public uint WriteTotalMultiplier;

			public uint WriteTotalConstant;
		}

		private struct CommTimeoutsBackup
		{
			public uint ReadInterval;

			public uint ReadTotalMultiplier;

			public uint ReadTotalConstant;

			public uint WriteTotalMultiplier;

			public uint WriteTotalConstant;
		}

		/// <summary>
		/// Layout of the Win32 COMMCONFIG structure, filled by GetDefaultCommConfig in
		/// GetPortSettings.
		/// </summary>
		private struct CommConfig
		{
			private uint Size;

			private ushort Version;

			private ushort Reserved;

			private DeviceControlBlock Dcb;

			private uint ProviderSubType;

			private uint ProviderOffset;

			private uint ProviderSize;

			private byte ProviderData;
		}

		/// <summary>
		/// Layout of the Win32 COMSTAT structure written by ClearCommError: status bits first, then
		/// the byte counts waiting in the driver's receive and transmit queues.
		/// </summary>
		protected internal struct COMMSTAT
		{
			internal uint StatusFlags;

			internal uint InQueueBytes;

			internal uint OutQueueBytes;
		}

		private IContainer components;

		private System.Windows.Forms.Timer Timer1;

		/// <summary>
		/// Handlers are sent here, so they run on the context of the thread that created the
		/// component.
		/// </summary>
		private readonly SynchronizationContext Context;

		private Thread XmtThread;

		private Thread RcvThread;

		/// <summary>
		/// Code of the event being reported; FireOnComm sets it before each handler call and
		/// closing the port sets it to 0.
		/// </summary>
		private short COMMEvent;

		private bool EOFEnableFlag;

		private short PortHandshaking;

		/// <summary>
		/// Bytes last seen in the driver's receive queue, refreshed by PortCheck, InputData and the
		/// InBufferCount getter.
		/// </summary>
		private int InQueCount;

		/// <summary>
		/// Bytes the Input getter reads per call; 0 means as many as are waiting.
		/// </summary>
		private short InputLength;

		private bool NullDisc;

		/// <summary>
		/// Bytes held in UserBuf and not yet written; guarded by XmtBufLock.
		/// </summary>
		private int XmtCount;

		private bool IsPortOpen;

		private short RcvThreshold;

		private short SndThreshold;

		private short InputModes;

		private int WriteTimeout;

		/// <summary>
		/// Transmit ring buffer of OutBufSize bytes, allocated on each open; LastIn is where
		/// XmtChrs writes next and LastOut where XmtThProc reads next.
		/// </summary>
		private byte[] UserBuf;

		private int LastIn;

		private int LastOut;

		/// <summary>
		/// Set when OutBufferCount is set to 0; XmtThProc checks it between steps and drops the
		/// chunk in progress.
		/// </summary>
		private bool bFlush;

		/// <summary>
		/// Set by InputData when it reads EOFChar with EOFEnable on, and consumed by PortCheck to
		/// raise comEvEof.
		/// </summary>
		private bool EOFRcvd;

		private bool ShowAbout;

		private COMMSTAT CheckStat;

		private COMMSTAT InQueStat;

		/// <summary>
		/// Modem status from the previous pass; PortCheck compares against it and raises one event
		/// per changed line.
		/// </summary>
		private uint OldModemStatus;

		[Category("Comm")]
		private static Version DllFileVersion;

		private _OnComm OnCommEvent;

		private Form _ParentForm;

		[DllImport("User32.dll")]
		private extern static int FindWindow(string lpClassName, string lpWindowName);

		[DllImport("kernel32.dll")]
		private extern static int CreateFile(string lpFileName, uint dwDesiredAccess, int dwShareMode, int lpSecurityAttributes, int dwCreationDisposition, int dwFlagsAndAttributes, int hTemplatFile);

		[DllImport("kernel32.dll")]
		private extern static bool GetCommState(int hCommDev, ref DeviceControlBlock PortDcb);

		[DllImport("kernel32.dll")]
		private extern static int BuildCommDCB(string lpDef, ref DeviceControlBlock PortDcb);

		[DllImport("kernel32.dll")]
		private extern static bool SetCommState(int hCommDev, ref DeviceControlBlock PortDcb);

		[DllImport("kernel32.dll")]
		private extern static int GetCommTimeouts(int hCommDev, ref CommTimeouts PortTimeOut);

		[DllImport("kernel32.dll")]
		private extern static bool SetCommTimeouts(int hCommDev, ref CommTimeouts PortTimeOut);

		[DllImport("kernel32", SetLastError = true)]
		private extern unsafe static bool ReadFile(int hCommDev, void* Buffer, int NumberOfBytesToRead, int* NumberOfBytesRead, int Overlapped);

		[DllImport("kernel32", SetLastError = true)]
		private extern unsafe static bool WriteFile(int hCommDev, void* Buffer, int NumberOfBytesToWrite, int* NumberOfBytesWritten, int Overlapped);

		[DllImport("kernel32.dll")]
		private extern static bool CloseHandle(int hObject);

		[DllImport("kernel32.dll")]
		private extern static uint GetLastError();

		[DllImport("kernel32.dll")]
		private extern static bool EscapeCommFunction(int hCommDev, int EscapeFunction);

		[DllImport("kernel32.dll")]
		private extern static bool SetupComm(int hFile, int dwInQueue, int dwOutQueue);

		[DllImport("kernel32.dll")]
		private extern static bool PurgeComm(int hFile, int dwFlags);

		[DllImport("kernel32.dll")]
		private extern static bool GetCommModemStatus(int hCommDev, ref uint ModemStatus);

		[DllImport("kernel32.dll")]
		private extern static bool ClearCommError(int hCommDev, out uint lpErrors, out COMMSTAT lpStat);

		[DllImport("kernel32.dll")]
		private extern static bool SetCommMask(int hCommDev, int dwEvtMask);

		[DllImport("kernel32.dll")]
		private extern static bool Sleep(int dwMilliseconds);

		[DllImport("kernel32.dll")]
		private extern static bool GetDefaultCommConfig(string cszPort, ref CommConfig p, ref int dwLen);

		private uint PortBaud = 9600u;

		private byte PortParity = 0;

		private byte PortByteSize = 8;

		private byte PortStopBits = 0;

		/// <summary>
		/// -1 while closed; the worker loops end once it drops below 1.
		/// </summary>
		private int PortHandle = -1;

		private short CommPortIndex = 1;

		private bool SetDTREnable = true;

		private int InBufSize = 4096;

		private int OutBufSize = 4096;

		/// <summary>
		/// 63 is the ASCII question mark, the byte the driver substitutes for a character with a
		/// parity error; ParityReplace changes it and PortOpenSetup copies it into ErrorChar.
		/// </summary>
		private byte ParityReplaceDefault = 63;

		private bool SetRTSEnable = true;

		private string commSetting = string.Empty;

		/// <summary>
		/// 26 is ASCII Ctrl-Z, compared against each received byte while EOFEnable is on.
		/// </summary>
		private byte EOFCh = 26;

		/// <summary>
		/// Serializes driver calls that use PortHandle. Monitor locks can be re-entered, so
		/// XmtThProc can hold it while XmtCoreChrs takes it again.
		/// </summary>
		private object PortLock = new object();

		/// <summary>
		/// Guards UserBuf, LastIn, LastOut and XmtCount between XmtChrs, the OutBufferCount setter
		/// and XmtThProc.
		/// </summary>
		private object XmtBufLock = new object();

		/// <summary>
		/// Held by FireOnComm so events from the two worker threads are delivered one at a time.
		/// </summary>
		private object ReadBufLock = new object();

		/// <summary>
		/// Scratch DCB shared by the Set methods; each reads the current driver state into it,
		/// edits fields or bits, then writes it back.
		/// </summary>
		private DeviceControlBlock CfgDcb = default(DeviceControlBlock);

		private CommTimeouts Timeoutval = default(CommTimeouts);

		private CommConfig Cfg = default(CommConfig);

		public SComm()
		{
			InitializeComponent();
			// Without a current context, AsyncOperationManager supplies a fallback one.
			Context = SynchronizationContext.Current;
			if (Context == null)
			{
				Context = AsyncOperationManager.SynchronizationContext;
			}
			Assembly executingAssembly = Assembly.GetExecutingAssembly();
			// DllFileVersion is static and rewritten by every constructor with the same value.
			// ShowAbout stays true only when the minor version is 0, and then Timer1_Tick shows
			// frmAbout once.
			DllFileVersion = new Version(FileVersionInfo.GetVersionInfo(executingAssembly.Location).FileVersion);
			ShowAbout = true;
			if (DllFileVersion.Minor > 0)
			{
				ShowAbout = false;
			}
		}

		/// <summary>
		/// One per instance, so another port's transmit thread cannot reset it while this queue
		/// holds data.
		/// </summary>
		private ManualResetEvent XmtOK = new ManualResetEvent(initialState: false);

		private static ManualResetEvent RcvOK = new ManualResetEvent(initialState: false);

		/// <summary>
		/// Setting PortOpen to false closes the handle, which lets both worker threads leave their
		/// loops before the base class disposes.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			if (disposing)
			{
				PortOpen = false;
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Timer1 fires once, one second after construction, because Timer1_Tick disables it at
		/// once.
		/// </summary>
		private void InitializeComponent()
		{
			components = new Container();
			Timer1 = new System.Windows.Forms.Timer(components);
			Timer1.Enabled = true;
			Timer1.Interval = 1000;
			Timer1.Tick += Timer1_Tick;
		}

		/// <summary>
		/// Removes the CommEvent and CommPort entries from the property dictionary it is given.
		/// </summary>
		protected virtual void PostFilterProperties(IDictionary properties)
		{
			properties.Remove("CommEvent");
			properties.Remove("CommPort");
		}

		[Browsable(false)]
		public Form ParentForm
		{
			get
			{
				return _ParentForm;
			}
			set
			{
				_ParentForm = value;
			}
		}

		/// <summary>
		/// When the component is sited on a design surface, the designer's root component becomes
		/// ParentForm; it is null when that root is not a Form.
		/// </summary>
		public override ISite Site
		{
			set
			{
				base.Site = value;
				if (value != null && value.GetService(typeof(IDesignerHost)) is IDesignerHost designerHost)
				{
					ParentForm = (designerHost.RootComponent as Form);
				}
			}
		}

		/// <summary>
		/// Clears PortHandle under PortLock before closing, so the worker loops stop using the
		/// handle; returns what CloseHandle reports.
		/// </summary>
		private bool ClosePort(int PortIndex)
		{
			bool result;
			lock (PortLock)
			{
				PortHandle = -1;
				result = CloseHandle(PortIndex);
			}
			return result;
		}

		/// <summary>
		/// Each modem-line getter queries the driver afresh and tests one bit: CDHolding,
		/// CTSHolding and DSRHolding test 0x80, 0x10 and 0x20. If the query fails the status stays
		/// 0 and the result is false.
		/// </summary>
		private bool GetModemStat()
		{
			uint ModemStatus = 0u;
			GetCommModemStatus(PortHandle, ref ModemStatus);
			return (ModemStatus & 0x80) == 128;
		}

		private bool GetModemStatCTS()
		{
			uint ModemStatus = 0u;
			GetCommModemStatus(PortHandle, ref ModemStatus);
			return (ModemStatus & 0x10) == 16;
		}

		private bool GetModemStatDSR()
		{
			uint ModemStatus = 0u;
			GetCommModemStatus(PortHandle, ref ModemStatus);
			return (ModemStatus & 0x20) == 32;
		}

		/// <summary>
		/// Fills Cfg with the driver's default configuration for COM plus LPNo, passing the
		/// structure size in and out.
		/// </summary>
		private bool GetPortSettings(int LPNo)
		{
			int Size = Marshal.SizeOf(typeof(CommConfig));
			return GetDefaultCommConfig("COM" + LPNo, ref Cfg, ref Size);
		}

		/// <summary>
		/// Receive-side poll loop running on RcvThread until PortHandle falls below 1 or a reopen
		/// has started another RcvThread. It sleeps 20 ms only when a pass raised nothing, so bursts
		/// are handled back to back.
		/// </summary>
		private void PortCheck()
		{
			uint Errors = 0u;
			bool raised;
			do
			{
				raised = false;
				lock (PortLock)
				{
					if (PortHandle > 0)
					{
						ClearCommError(PortHandle, out Errors, out CheckStat);
					}
				}
				if (PortHandle < 1)
				{
					return;
				}
				// This test means at least RThreshold bytes. With RThreshold 10 and 10 bytes
				// waiting, 10 > 9 raises comEvReceive. Because raised skips the sleep, the event
				// repeats on every pass until a read brings the queue below 10.
				InQueCount = (int)CheckStat.InQueueBytes;
				if (RcvThreshold > 0 && InQueCount > RcvThreshold - 1)
				{
					FireOnComm((short)OnCommConstants.comEvReceive);
					raised = true;
				}
				if (EOFRcvd)
				{
					EOFRcvd = false;
					FireOnComm((short)OnCommConstants.comEvEof);
					raised = true;
				}
				// Any driver error counts as activity. Each error bit then raises its own event in
				// this order: 0x10 comBreak, 8 comFrame, 2 comOverrun, 1 comRxOver, 4 comRxParity.
				if (Errors != 0)
				{
					raised = true;
				}
				if ((Errors & 0x10) == 16)
				{
					FireOnComm((short)ErrorConstants.comBreak);
				}
				if ((Errors & 8) == 8)
				{
					FireOnComm((short)ErrorConstants.comFrame);
				}
				if ((Errors & 2) == 2)
				{
					FireOnComm((short)ErrorConstants.comOverrun);
				}
				if ((Errors & 1) == 1)
				{
					FireOnComm((short)ErrorConstants.comRxOver);
				}
				if ((Errors & 4) == 4)
				{
					FireOnComm((short)ErrorConstants.comRxParity);
				}
				// Errors is reused from here on to hold the modem status word.
				lock (PortLock)
				{
					if (PortHandle > 0)
					{
						GetCommModemStatus(PortHandle, ref Errors);
					}
				}
				if (PortHandle < 1)
				{
					return;
				}
				// OldModemStatus is seeded when the port opens, so the first pass only reports
				// real line changes. Each changed line bit gets its own event.
				if (OldModemStatus != Errors)
				{
					raised = true;
					if ((OldModemStatus & 0x10) != (Errors & 0x10))
					{
						FireOnComm((short)OnCommConstants.comEvCTS);
					}
					if ((OldModemStatus & 0x80) != (Errors & 0x80))
					{
						FireOnComm((short)OnCommConstants.comEvCD);
					}
					if ((OldModemStatus & 0x20) != (Errors & 0x20))
					{
						FireOnComm((short)OnCommConstants.comEvDSR);
					}
					if ((OldModemStatus & 0x40) != (Errors & 0x40))
					{
						FireOnComm((short)OnCommConstants.comEvRing);
					}
				}
				// Saved even when nothing changed, so each change is reported once.
				OldModemStatus = Errors;
				if (!raised)
				{
					Sleep(20);
				}
			}
			while (PortHandle > 0 && RcvThread == Thread.CurrentThread);
		}

		/// <summary>
		/// Returns the driver's receive queue count, capped at 32767 so the cast to short stays
		/// positive; with 40000 bytes waiting it returns 32767.
		/// </summary>
		private short GetInQue()
		{
			uint Errors = 0u;
			lock (PortLock)
			{
				if (PortHandle > 0)
				{
					ClearCommError(PortHandle, out Errors, out InQueStat);
				}
			}
			uint cbInQue = InQueStat.InQueueBytes;
			if (cbInQue > 32767)
			{
				return 32767;
			}
			return (short)cbInQue;
		}

		/// <summary>
		/// Opens and configures COM plus PortNumber and returns its handle. If a configuration step
		/// fails it closes the handle and returns -1; a CreateFile failure throws instead. The
		/// steps reset handshaking, raise the lines, apply Settings through InitDCB, size and purge
		/// the driver queues, then set the flow-control limits, timeouts and event mask.
		/// </summary>
		private int PortOpenSetup(int PortNumber)
		{
			// Read and write access with no sharing on an existing device, so opening fails while
			// another process holds the port.
			int handle = CreateFile("COM" + PortNumber, 3221225472u, 0, 0, 3, 0, 0);
			if (handle == -1)
			{
				throw new comPortOperationFailed("SPort:PortOpenSetup CreateFile");
			}
			// Setting every handshake bit and then comNone leaves the handshake bits clear, apart
			// from the RTS-enable bit when RTSEnable is on.
			SetHandshaking(handle, (int)HandshakeConstants.comRTSXonXoff);
			SetHandshaking(handle, (int)HandshakeConstants.comNone);
			// DTR and RTS are raised while comNone is in effect; the configured mode is applied
			// only afterwards.
			SetDTR(handle, Enable: true);
			SetRTS(handle, Enable: true);
			SetHandshaking(handle, PortHandshaking);
			if (InitDCB(handle))
			{
				// The ring buffer is reallocated on every open at the current OutBufSize, and the
				// indices and counters start empty.
				UserBuf = new byte[OutBufSize];
				LastIn = 0;
				LastOut = 0;
				InQueCount = 0;
				XmtCount = 0;
				// The driver transmit queue is requested at 1024 bytes; PortQueue clamps the
				// receive size.
				if (PortQueue(handle, InBufSize, 1024))
				{
					InQueCount = 0;
					XmtCount = 0;
					if (PurgeComm(handle, 15) && GetCommState(handle, ref CfgDcb))
					{
						// 17 and 19 are the ASCII DC1 and DC3 codes used for Xon and Xoff. The
						// limits follow InBufSize: with 4096, XoffLimit is 3276 and XonLimit 819
						// after truncation.
						CfgDcb.XonChar = 17;
						CfgDcb.XoffChar = 19;
						CfgDcb.XoffLimit = (ushort)(InBufSize * 0.8);
						CfgDcb.XonLimit = (ushort)(InBufSize * 0.2);
						CfgDcb.ErrorChar = ParityReplaceDefault;
						// SetTimeOut applies WriteTimeout. A mask of 0 turns off comm event
						// notification; PortCheck polls the driver instead.
						if (SetCommState(handle, ref CfgDcb) && SetTimeOut(handle, WriteTimeout) && GetCommModemStatus(handle, ref OldModemStatus) && SetCommMask(handle, 0))
						{
							return handle;
						}
					}
				}
			}
			ClosePort(handle);
			return -1;
		}

		/// <summary>
		/// Copies as much of Buf as fits into the ring and returns the count taken. With OutBufSize
		/// 4096, XmtCount 4000 and 200 bytes offered, 96 are copied and the other 104 are not
		/// queued. XmtOK is set under XmtBufLock so XmtThProc cannot reset it after this add.
		/// </summary>
		private int XmtChrs(byte[] Buf)
		{
			int count = Buf.Length;
			lock (XmtBufLock)
			{
				int free = OutBufSize - XmtCount;
				if (count > free)
				{
					count = free;
				}
				for (int i = 0; i < count; i++)
				{
					UserBuf[LastIn] = Buf[i];
					LastIn++;
					if (LastIn > OutBufSize - 1)
					{
						LastIn = 0;
					}
				}
				XmtCount += count;
				if (XmtCount != 0)
				{
					XmtOK.Set();
				}
			}
			return count;
		}

		private int XmtCoreChrs(byte[] Buffer)
		{
			return XmtCoreChrs(Buffer, Buffer.Length);
		}

		/// <summary>
		/// Writes Size bytes of Buffer to the port and returns how many the driver took.
		/// </summary>
		private unsafe int XmtCoreChrs(byte[] Buffer, int Size)
		{
			int written = 0;
			lock (PortLock)
			{
				if (PortHandle > 0)
				{
					fixed (byte* p = Buffer)
					{
						// The write is synchronous, so this blocks until the driver takes the
						// bytes or the write timeout set by SetTimeOut expires; it returns 0 when
						// the port is closed.
						WriteFile(PortHandle, p, Size, &written, 0);
					}
				}
			}
			return written;
		}

		/// <summary>
		/// Reads at most Size bytes from the port into Buffer and returns how many arrived.
		/// </summary>
		private unsafe int RcvCoreChrs(byte[] Buffer, int Size)
		{
			int read = 0;
			lock (PortLock)
			{
				if (PortHandle > 0 && Size > 0)
				{
					fixed (byte* p = Buffer)
					{
						ReadFile(PortHandle, p, Size, &read, 0);
					}
				}
			}
			return read;
		}

		/// <summary>
		/// Clamps both sizes to 1024..32767 before calling SetupComm; a request of 500 becomes 1024
		/// and 40000 becomes 32767.
		/// </summary>
		private bool PortQueue(int PortIndex, int RSize, int XSize)
		{
			int rxQueue = RSize;
			int txQueue = XSize;
			if (rxQueue < 1024)
			{
				rxQueue = 1024;
			}
			if (rxQueue > 32767)
			{
				rxQueue = 32767;
			}
			if (txQueue < 1024)
			{
				txQueue = 1024;
			}
			if (txQueue > 32767)
			{
				txQueue = 32767;
			}
			return SetupComm(PortIndex, rxQueue, txQueue);
		}

		/// <summary>
		/// The escape call changes the line at once. The DCB edit then clears bits 3 to 5 and sets
		/// bit 4 when enabled, so later SetCommState calls from other methods keep the same state.
		/// Returns false only when reading or writing the DCB fails.
		/// </summary>
		private bool SetDTR(int PortIndex, bool Enable)
		{
			if (Enable)
			{
				EscapeCommFunction(PortIndex, 5);
			}
			else
			{
				EscapeCommFunction(PortIndex, 6);
			}
			if (!GetCommState(PortIndex, ref CfgDcb))
			{
				return false;
			}
			CfgDcb.Flags &= 0xFFFFFFC7;
			if (Enable)
			{
				CfgDcb.Flags |= 16u;
			}
			if (!SetCommState(PortIndex, ref CfgDcb))
			{
				return false;
			}
			return true;
		}

		private bool SetHandshaking(int PortIndex, int Mode)
		{
			GetCommState(PortIndex, ref CfgDcb);
			// Clears bits 2, 3, 8, 9, 12 and 13 before applying the mode. comXonXoff sets bits 8
			// and 9, comRTS sets bits 2, 12 and 13, and comRTSXonXoff sets both groups; the last
			// two overwrite the RTS-enable bit.
			CfgDcb.Flags &= 0xFFFFCCF3;
			// With RTSEnable on, the RTS field starts at 1 before the mode bits are applied.
			if (SetRTSEnable)
			{
				CfgDcb.Flags |= 4096u;
			}
			switch (Mode)
			{
			case (int)HandshakeConstants.comXonXoff:
				CfgDcb.Flags |= 768u;
				break;
			case (int)HandshakeConstants.comRTS:
				CfgDcb.Flags |= 12292u;
				break;
			case (int)HandshakeConstants.comRTSXonXoff:
				CfgDcb.Flags |= 12292u;
				CfgDcb.Flags |= 768u;
				break;
			case (int)HandshakeConstants.comNone:
				break;
			}
			return SetCommState(PortIndex, ref CfgDcb);
		}

		/// <summary>
		/// Stores the flag even when the port is closed and returns true without touching the
		/// driver; when open, it sets or clears bit 11 of the DCB flags.
		/// </summary>
		private bool SetNullDiscard(bool Discard)
		{
			NullDisc = Discard;
			if (PortHandle < 1)
			{
				return true;
			}
			if (GetCommState(PortHandle, ref CfgDcb))
			{
				if (Discard)
				{
					CfgDcb.Flags |= 2048u;
				}
				else
				{
					CfgDcb.Flags &= 0xFFFFF7FF;
				}
				return SetCommState(PortHandle, ref CfgDcb);
			}
			return false;
		}

		private bool SetRTS(int PortIndex, bool Enable)
		{
			// With Handshaking comRTS, RTS stays asserted and a request to drop it is refused.
			if (!Enable && PortHandshaking == (short)HandshakeConstants.comRTS)
			{
				return false;
			}
			if (Enable)
			{
				EscapeCommFunction(PortIndex, 3);
			}
			else
			{
				EscapeCommFunction(PortIndex, 4);
			}
			if (!GetCommState(PortIndex, ref CfgDcb))
			{
				return false;
			}
			// Clears bit 2 and the RTS control bits, then 4096 puts 1 in the RTS field.
			// comRTS and comRTSXonXoff put their CTS and RTS handshake bits back.
			CfgDcb.Flags &= 0xFFFFCFFB;
			if (Enable)
			{
				CfgDcb.Flags |= 4096u;
			}
			if (PortHandshaking > 1)
			{
				CfgDcb.Flags |= 12292u;
			}
			if (!SetCommState(PortIndex, ref CfgDcb))
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Copies the values parsed by Settings into the DCB; the other fields keep the driver's
		/// current values.
		/// </summary>
		private bool InitDCB(int PortIndex)
		{
			if (GetCommState(PortIndex, ref CfgDcb))
			{
				CfgDcb.BaudRate = PortBaud;
				CfgDcb.Parity = PortParity;
				CfgDcb.ByteSize = PortByteSize;
				CfgDcb.StopBits = PortStopBits;
				if (SetCommState(PortIndex, ref CfgDcb))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Reads use the maximum interval value, no per-byte multiplier and a 100 ms total
		/// constant. Writes get TimeOutValue milliseconds, or 200 when it is 0 or negative.
		/// </summary>
		private bool SetTimeOut(int PortIndex, int TimeOutValue)
		{
			Timeoutval.ReadInterval = uint.MaxValue;
			Timeoutval.ReadTotalMultiplier = 0u;
			Timeoutval.ReadTotalConstant = 100u;
			Timeoutval.WriteTotalConstant = 200u;
			if (TimeOutValue > 0)
			{
				Timeoutval.WriteTotalConstant = (uint)TimeOutValue;
			}
			Timeoutval.WriteTotalMultiplier = 0u;
			return SetCommTimeouts(PortIndex, ref Timeoutval);
		}

		/// <summary>
		/// Transmit loop on XmtThread. Each pass waits on XmtOK while the ring is empty, then sends
		/// up to 64 bytes at a time from LastOut. LastOut and XmtCount advance only by what
		/// WriteFile reports as written, so unsent bytes are sent again on the next round. It ends
		/// when PortHandle drops below 1 or a reopen has replaced XmtThread.
		/// </summary>
		private void XmtThProc()
		{
			int written = 0;
			byte[] chunk = new byte[64];
			do
			{
				bFlush = false;
				lock (XmtBufLock)
				{
					// Reset happens only under XmtBufLock and only when the ring is empty, so a
					// Set from XmtChrs cannot be lost in between.
					if (XmtCount < 1)
					{
						XmtOK.Reset();
					}
				}
				if (PortHandle > 0)
				{
					// Closing the port sets XmtOK, which releases this wait so the loop sees
					// PortHandle below 1 and ends.
					XmtOK.WaitOne();
				}
				bool sent = false;
				bool flushed = false;
				while (XmtCount > 0 && PortHandle > 0 && XmtThread == Thread.CurrentThread)
				{
					int count;
					lock (XmtBufLock)
					{
						count = XmtCount;
						if (count > 64)
						{
							count = 64;
						}
						// Copies from a local index, so LastOut stays put until the write result
						// is known.
						int index = LastOut;
						for (int i = 0; i < count; i++)
						{
							chunk[i] = UserBuf[index];
							index++;
							if (index > OutBufSize - 1)
							{
								index = 0;
							}
						}
					}
					if (bFlush)
					{
						flushed = true;
						break;
					}
					lock (PortLock)
					{
						if (PortHandle > 1)
						{
							written = XmtCoreChrs(chunk, count);
						}
					}
					if (bFlush)
					{
						flushed = true;
						break;
					}
					lock (XmtBufLock)
					{
						XmtCount -= written;
						// Wraps by subtraction: LastOut 4090 plus 10 written, with OutBufSize
						// 4096, gives 4100 and then 4.
						LastOut += written;
						if (LastOut > OutBufSize - 1)
						{
							LastOut -= OutBufSize;
						}
					}
					if (bFlush)
					{
						flushed = true;
						break;
					}
					sent = true;
				}
				// comEvSend is raised once per batch, after the ring is drained or the port
				// closed; only whether SThreshold is above 0 matters here.
				if (!flushed && SndThreshold > 0 && sent)
				{
					FireOnComm((short)OnCommConstants.comEvSend);
				}
				// A flush seen anywhere in the pass empties the ring again here, and comEvSend is
				// skipped.
				if (bFlush)
				{
					lock (XmtBufLock)
					{
						LastIn = 0;
						LastOut = 0;
						XmtCount = 0;
					}
				}
			}
			while (PortHandle > 0 && XmtThread == Thread.CurrentThread);
		}

		[Browsable(false)]
		[Description("WriteOnly at Runtime - Sets a break condition")]
		[Category("Comm")]
		public bool Break
		{
			// Sets or clears a break on the line at once through EscapeCommFunction; nothing is
			// stored, so there is no getter.
			set
			{
				if (value)
				{
					EscapeCommFunction(PortHandle, 8);
				}
				else
				{
					EscapeCommFunction(PortHandle, 9);
				}
			}
		}

		[Category("Comm")]
		[Browsable(false)]
		[Description("ReadOnly - Returns the last event generated by the comm control")]
		public short CommEvent => COMMEvent;

		[Category("Comm")]
		[Description("The Com Port Number")]
		public short CommPort
		{
			get
			{
				return CommPortIndex;
			}
			// Values of 0 or below are ignored. The number is used at the next open and is not
			// applied to a port that is already open.
			set
			{
				if (value > 0)
				{
					CommPortIndex = value;
				}
			}
		}

		[Browsable(false)]
		[Description("ReadOnly - Status of the DCD control line")]
		public bool CDHolding => GetModemStat();

		[Description("ReadOnly - Status of the CTS control line")]
		[Browsable(false)]
		public bool CTSHolding => GetModemStatCTS();

		[Description("ReadOnly - Status of the DSR control line")]
		[Browsable(false)]
		public bool DSRHolding => GetModemStatDSR();

		[Description("Switch on/off the DTR control line")]
		[Category("Comm")]
		public bool DTREnable
		{
			get
			{
				return SetDTREnable;
			}
			set
			{
				// Always stored, but sent to the driver at once only while the port is open.
				SetDTREnable = value;
				if (PortHandle > 0)
				{
					SetDTR(PortHandle, SetDTREnable);
				}
			}
		}

		[Description("EOF OnComm event will be triggered when EOF is true and EOFChar is received")]
		[Category("Comm")]
		public bool EOFEnable
		{
			get
			{
				return EOFEnableFlag;
			}
			set
			{
				EOFEnableFlag = value;
			}
		}

		[Description("EOF OnComm event will be triggered when EOFEnable is true and EOFChar is received")]
		[Category("Comm")]
		public byte EOFChar
		{
			get
			{
				return EOFCh;
			}
			set
			{
				EOFCh = value;
			}
		}

		[Description("Flow Control")]
		[Category("Comm")]
		public HandshakeConstants Handshaking
		{
			get
			{
				return (HandshakeConstants)PortHandshaking;
			}
			set
			{
				// Stored for the next open, and applied at once while the port is open.
				PortHandshaking = (short)value;
				if (PortHandle > 0)
				{
					SetHandshaking(PortHandle, (int)value);
				}
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public short InBufferCount
		{
			// Queries the driver on each read instead of returning the cached count.
			get
			{
				InQueCount = GetInQue();
				return (short)InQueCount;
			}
			set
			{
				// Any value empties the receive queue. EOF detection is suspended so the discarded
				// bytes cannot raise comEvEof.
				bool eofEnable = EOFEnableFlag;
				EOFEnableFlag = false;
				// InputData caps the request at the bytes waiting, so this large size reads
				// everything queued.
				InputData(999999999);
				EOFEnableFlag = eofEnable;
				InQueCount = 0;
			}
		}

		[Description("Size of the com port receive buffer")]
		[Category("Comm")]
		public short InBufferSize
		{
			get
			{
				if (InBufSize > 32767)
				{
					InBufSize = 32767;
				}
				return (short)InBufSize;
			}
			set
			{
				// Refused while open, because PortOpenSetup uses this size for the driver queue
				// and the Xon/Xoff limits. Values are clamped to 4096..32767, so 1000 becomes
				// 4096.
				if (PortHandle > 0)
				{
					throw new comPortIsOpen("IBufferSize");
				}
				InBufSize = value;
				if (InBufSize < 4096)
				{
					InBufSize = 4096;
				}
				if (InBufSize > 32767)
				{
					InBufSize = 32767;
				}
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public object Input
		{
			// Reads the smaller of InputLen and the bytes waiting, with InputLen 0 meaning up to
			// 32767. In text mode each byte becomes the char with the same code, so 0xE9 yields
			// 'é'; otherwise the byte array is returned, possibly empty.
			get
			{
				if (PortHandle < 1)
				{
					throw new comPortIsNotOpen();
				}
				int count = InputLength;
				if (count < 1)
				{
					count = 32767;
				}
				int inQue = GetInQue();
				if (inQue < count)
				{
					count = inQue;
				}
				byte[] data = InputData(count);
				if (InputModes == (short)InputModeConstants.comInputModeText)
				{
					string text = string.Empty;
					foreach (byte b in data)
					{
						text += (char)b;
					}
					return text;
				}
				return data;
			}
		}

		[Category("Comm")]
		[Description("Number of characters to be read by the .Input property")]
		public short InputLen
		{
			get
			{
				return InputLength;
			}
			set
			{
				// Values below 1 become 0, meaning read everything waiting.
				InputLength = value;
				if (InputLength < 1 || InputLength > 32767)
				{
					InputLength = 0;
				}
			}
		}

		[Category("Comm")]
		[Description("Receive data as string or Binary/Byte array")]
		public InputModeConstants InputMode
		{
			get
			{
				return (InputModeConstants)InputModes;
			}
			set
			{
				// Only text and binary are accepted; other values are ignored.
				if (value == InputModeConstants.comInputModeText || value == InputModeConstants.comInputModeBinary)
				{
					InputModes = (short)value;
				}
			}
		}

		[Category("Comm")]
		[Description("Nulls will be ignored/discarded by the com port driver")]
		public bool NullDiscard
		{
			get
			{
				return NullDisc;
			}
			set
			{
				SetNullDiscard(value);
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public short OutBufferCount
		{
			// Reports the bytes still in the ring, 0 while closed, capped at 32767.
			get
			{
				if (PortHandle < 1)
				{
					return 0;
				}
				if (XmtCount > 32767)
				{
					return 32767;
				}
				return (short)XmtCount;
			}
			set
			{
				if (PortHandle < 1)
				{
					throw new comPortIsNotOpen();
				}
				// Only 0 has an effect: it makes XmtThProc drop its current chunk and empties the
				// ring. Other values are ignored.
				if (value == 0)
				{
					bFlush = true;
					lock (XmtBufLock)
					{
						LastIn = 0;
						LastOut = 0;
						XmtCount = 0;
					}
				}
			}
		}

		[Category("Comm")]
		[Description("Size of the Com Port TransmitBuffer")]
		public short OutBufferSize
		{
			get
			{
				if (OutBufSize > 32767)
				{
					return 32767;
				}
				return (short)OutBufSize;
			}
			set
			{
				// UserBuf is allocated at this size on open and the ring arithmetic assumes the
				// two match, so changes are refused while open. Values are clamped to 4096..32767.
				if (PortHandle > 0)
				{
					throw new comPortIsOpen("OBufferSize");
				}
				OutBufSize = value;
				if (OutBufSize < 4096)
				{
					OutBufSize = 4096;
				}
				if (OutBufSize > 32767)
				{
					OutBufSize = 32767;
				}
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object Output
		{
			// A byte array is sent as it is. Anything else is cast to string, and each char keeps
			// only its low byte, so '€' (8364) is sent as 172. With WriteTimeout above 0 the write
			// is synchronous; otherwise bytes beyond the ring's free space are not queued.
			set
			{
				if (PortHandle < 0)
				{
					throw new comPortIsNotOpen();
				}
				if (value.GetType() == typeof(byte[]))
				{
					XmtData((byte[])value);
					return;
				}
				string text = (string)value;
				byte[] data = new byte[text.Length];
				for (int i = 0; i < text.Length; i++)
				{
					data[i] = (byte)text[i];
				}
				XmtData(data);
			}
		}

		[Category("Comm")]
		[Description("Character to receive when a parity error is detected")]
		public string ParityReplace
		{
			get
			{
				return ((char)ParityReplaceDefault).ToString();
			}
			// Keeps the low byte of the first character, and an empty string stores 0. The driver
			// receives the value at the next open, through ErrorChar.
			set
			{
				if (value == string.Empty)
				{
					ParityReplaceDefault = 0;
				}
				else
				{
					ParityReplaceDefault = (byte)value.ToCharArray(0, 1)[0];
				}
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool PortOpen
		{
			get
			{
				return IsPortOpen;
			}
			set
			{
				// Ignored in design mode, so the designer never opens hardware.
				if (DesignMode)
				{
					return;
				}
				if (value)
				{
					// Opening twice throws, and a failed setup leaves the component closed and
					// throws.
					if (PortHandle > 0)
					{
						throw new comPortIsOpen("IBufferSize");
					}
					int handle = PortOpenSetup(CommPortIndex);
					if (handle < 1)
					{
						PortHandle = -1;
						IsPortOpen = false;
						throw new comPortOperationFailed("SPort:PortOpenSetup CreateFile");
					}
					PortHandle = handle;
					IsPortOpen = true;
					// Each open starts fresh threads. Any older thread still running exits,
					// because RcvThread and XmtThread no longer point to it.
					RcvThread = new Thread(PortCheck);
					RcvThread.IsBackground = true;
					RcvThread.Start();
					XmtThread = new Thread(XmtThProc);
					XmtThread.IsBackground = true;
					XmtThread.Start();
				}
				else
				{
					if (PortHandle < 1)
					{
						return;
					}
					// The ring is emptied before the handle goes away. PortHandle becomes -1 under
					// PortLock, so no call made under that lock is in progress when the handle
					// closes, and setting XmtOK releases XmtThProc's wait.
					XmtCount = 0;
					LastOut = 0;
					LastIn = 0;
					int lastHandle = PortHandle;
					bool closed;
					lock (PortLock)
					{
						PortHandle = -1;
						XmtOK.Set();
						COMMEvent = 0;
						IsPortOpen = false;
						closed = CloseHandle(lastHandle);
					}
					if (!closed)
					{
						throw new comPortOperationFailed("SPort:PortOpenSetup CreateFile");
					}
				}
			}
		}

		[Category("Comm")]
		[Description("Receive threshold for the OnComm Event")]
		public short RThreshold
		{
			get
			{
				return RcvThreshold;
			}
			set
			{
				// 0 or below turns off comEvReceive; a positive value is the byte count that
				// raises it.
				if (value > 0)
				{
					RcvThreshold = value;
				}
				else
				{
					RcvThreshold = 0;
				}
				if (RcvThreshold > 32767)
				{
					RcvThreshold = 32767;
				}
			}
		}

		[Category("Comm")]
		[Description("Switch on/off the RTS control line")]
		public bool RTSEnable
		{
			get
			{
				return SetRTSEnable;
			}
			set
			{
				SetRTSEnable = value;
				if (PortHandle > 0)
				{
					SetRTS(PortHandle, SetRTSEnable);
				}
			}
		}

		[Description("Baud,Parity,DataBits,StopBits")]
		[Category("Comm")]
		public string Settings
		{
			get
			{
				return commSetting.ToLower();
			}
			set
			{
				// Parses Baud,Parity,DataBits,StopBits by fixed positions after the first comma,
				// so parity and data bits must be one character each. For "19200,E,7,1.5" the text
				// becomes "19200,e,7,1.5,", the comma is at 6, baud is 19200, parity e gives 2,
				// data bits are 7, and the tail "1.5," trimmed gives stop-bits code 1. Unknown
				// parity or stop bits fall back to 0, and data bits outside 5..8 to 8.
				string text = (value + ",").ToLower();
				int comma = ParseCommChr(text, ",");
				int baud = ParsePrefix(text);
				if (baud < 0 || baud > 9999999)
				{
					baud = 9600;
				}
				uint pPortBaud = (uint)baud;
				byte pPortParity;
				switch (MidString(text, comma + 1, 1))
				{
				case "n":
					pPortParity = 0;
					break;
				case "e":
					pPortParity = 2;
					break;
				case "o":
					pPortParity = 1;
					break;
				case "m":
					pPortParity = 3;
					break;
				case "s":
					pPortParity = 4;
					break;
				default:
					pPortParity = 0;
					break;
				}
				byte dataBits = (byte)ParsePrefix(MidString(text, comma + 3, 1));
				if (dataBits < 5 || dataBits > 8)
				{
					dataBits = 8;
				}
				byte pPortStopBits;
				switch (MidString(text, comma + 5).TrimEnd(','))
				{
				case "1":
					pPortStopBits = 0;
					break;
				case "1.5":
				case "1d":
					pPortStopBits = 1;
					break;
				case "2":
					pPortStopBits = 2;
					break;
				default:
					pPortStopBits = 0;
					break;
				}
				// The fields are stored together only after parsing, and an open port gets the new
				// line settings at once through InitDCB.
				commSetting = value;
				PortBaud = pPortBaud;
				PortParity = pPortParity;
				PortByteSize = dataBits;
				PortStopBits = pPortStopBits;
				if (PortHandle > 0)
				{
					InitDCB(PortHandle);
				}
			}
		}

		[Category("Comm")]
		[Description("Send threshold for the OnComm Event")]
		public short SThreshold
		{
			get
			{
				return SndThreshold;
			}
			set
			{
				// XmtThProc uses only whether this is above 0, to decide whether to raise
				// comEvSend.
				if (value > 0)
				{
					SndThreshold = value;
				}
				else
				{
					SndThreshold = 0;
				}
				if (SndThreshold > 32767)
				{
					SndThreshold = 32767;
				}
			}
		}

		/// <summary>
		/// Both return the static version set by the most recent constructor; DLLVer is null before
		/// any instance exists.
		/// </summary>
		public Version DLLVersion => DllFileVersion;

		public static Version DLLVer => DllFileVersion;

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string PortName => getPortName(CommPortIndex);

		/// <summary>
		/// With WriteTimeout above 0 the bytes go straight to the driver and the count written is
		/// returned. Otherwise they are queued for XmtThProc and the count queued is returned.
		/// </summary>
		private int XmtData(byte[] Buffer)
		{
			if (PortHandle < 1)
			{
				throw new comPortIsNotOpen();
			}
			if (WriteTimeout > 0)
			{
				return XmtCoreChrs(Buffer, Buffer.Length);
			}
			return XmtChrs(Buffer);
		}

		/// <summary>
		/// Reads up to Size bytes, capped by the current queue count, and returns an array sized to
		/// what ReadFile delivered. With EOFEnable on, a matching byte anywhere in the block sets
		/// EOFRcvd for PortCheck to report.
		/// </summary>
		private byte[] InputData(int Size)
		{
			if (PortHandle < 1)
			{
				throw new comPortIsNotOpen();
			}
			InQueCount = GetInQue();
			int count = Size;
			if (InQueCount < count)
			{
				count = InQueCount;
			}
			byte[] buffer = new byte[count];
			int read = RcvCoreChrs(buffer, count);
			InQueCount -= read;
			byte[] data = new byte[read];
			if (EOFEnableFlag)
			{
				for (int i = 0; i < read; i++)
				{
					data[i] = buffer[i];
					if (data[i] == EOFCh)
					{
						EOFRcvd = true;
					}
				}
			}
			else
			{
				Array.Copy(buffer, data, read);
			}
			return data;
		}

		/// <summary>
		/// Looks through WMI Win32_PnPEntity for a device with ConfigManagerErrorCode 0 whose
		/// caption contains COM plus pNo. It then checks that the digits after COM equal pNo: with
		/// pNo 1, "USB Serial Port (COM12)" contains COM1, but its digits parse as 12, so it is
		/// skipped. Returns the caption or an empty string.
		/// </summary>
		public string getPortName(int pNo)
		{
			ManagementObjectCollection instances = new ManagementObjectSearcher("Select * from Win32_PnPEntity").Get();
			string caption = string.Empty;
			int index = 0;
			foreach (ManagementObject item in instances)
			{
				if (string.Concat(item["ConfigManagerErrorCode"]).ToUpper() == "0")
				{
					caption = string.Concat(item["Caption"]);
					index = caption.ToUpper().IndexOf("COM" + pNo);
					if (index > -1 && ParsePrefix(caption.Substring(index + 3)) == pNo)
					{
						return caption;
					}
				}
			}
			return string.Empty;
		}

		private string MidString(string sSub, int iStart)
		{
			return MidString(sSub, iStart, 0);
		}

		/// <summary>
		/// Substring with a 1-based start, where a length of 0 means to the end; MidString("abc",
		/// 2) gives "bc". Out-of-range positions return an empty string instead of throwing, so
		/// Settings can read past short input.
		/// </summary>
		private string MidString(string sSub, int iStart, int iLen)
		{
			if (iLen == 0)
			{
				iLen = sSub.Length - iStart + 1;
			}
			try
			{
				return sSub.Substring(iStart - 1, iLen);
			}
			catch
			{
				return string.Empty;
			}
		}

		/// <summary>
		/// Returns the last iLen characters; an iLen larger than the string throws.
		/// </summary>
		private string RightString(string sSub, int iLen)
		{
			return sSub.Substring(sSub.Length - iLen, iLen);
		}

		/// <summary>
		/// Collects leading digits one at a time and parses them: "9600,n" gives 9600, "n,8" gives
		/// 0, and a digit run too large for int also gives 0.
		/// </summary>
		private int ParsePrefix(string sSource)
		{
			int result = 0;
			string digits = string.Empty;
			for (int i = 1; i < sSource.Length + 1; i++)
			{
				if (!isNumeric(MidString(sSource, i, 1)))
				{
					break;
				}
				digits += MidString(sSource, i, 1);
			}
			if (int.TryParse(digits, out result))
			{
				return result;
			}
			return 0;
		}

		/// <summary>
		/// True for any text int.TryParse accepts; ParsePrefix passes single characters, where only
		/// digits pass.
		/// </summary>
		private bool isNumeric(string sStr)
		{
			int result = 0;
			if (int.TryParse(sStr, out result))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Returns the 1-based position of the first match, or 0 when there is none.
		/// </summary>
		private int ParseCommChr(string sSource, string sChr)
		{
			return sSource.IndexOf(sChr) + 1;
		}

		public event _OnComm OnComm
		{
			// Lock-free add: it retries Delegate.Combine until no other thread has changed the
			// field between the read and the swap; remove works the same way.
			add
			{
				_OnComm onComm = OnCommEvent;
				_OnComm onComm2;
				do
				{
					onComm2 = onComm;
					_OnComm value2 = (_OnComm)Delegate.Combine(onComm2, value);
					onComm = Interlocked.CompareExchange(ref OnCommEvent, value2, onComm2);
				}
				while (onComm != onComm2);
			}
			remove
			{
				_OnComm onComm = OnCommEvent;
				_OnComm onComm2;
				do
				{
					onComm2 = onComm;
					_OnComm value2 = (_OnComm)Delegate.Remove(onComm2, value);
					onComm = Interlocked.CompareExchange(ref OnCommEvent, value2, onComm2);
				}
				while (onComm != onComm2);
			}
		}

		/// <summary>
		/// Does nothing without subscribers. Under ReadBufLock it stores the code and runs the
		/// handler synchronously through Context.Send, so the worker thread waits for the handler
		/// and handlers from the two threads never overlap.
		/// </summary>
		private void FireOnComm(short EventNo)
		{
			if (OnCommEvent != null)
			{
				lock (ReadBufLock)
				{
					COMMEvent = EventNo;
					Context.Send(SendCommEvent, null);
				}
			}
		}

		/// <summary>
		/// Drops events that arrive after the port has been closed.
		/// </summary>
		private void SendCommEvent(object Dummy)
		{
			if (PortHandle > 0)
			{
				OnCommEvent(null, null);
			}
		}

		/// <summary>
		/// Runs once, and shows frmAbout without blocking only when the constructor left ShowAbout
		/// set.
		/// </summary>
		private void Timer1_Tick(object sender, EventArgs e)
		{
			Timer1.Enabled = false;
			if (ShowAbout)
			{
				frmAbout about = new frmAbout();
				about.Show();
			}
		}

		/// <summary>
		/// Returns the characters of InputData in reverse order.
		/// </summary>
		private string sReverse(string InputData)
		{
			char[] array = InputData.ToCharArray();
			Array.Reverse(array);
			return new string(array);
		}
	}
}
