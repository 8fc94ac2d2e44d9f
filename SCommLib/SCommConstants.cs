/*
 * Short-backed enumerations giving fixed numeric codes for communication events, text or binary
 * input, handshake modes and error numbers.
 */
namespace SCommLib
{
	public enum OnCommConstants : short
	{
		comEvNone = 0,
		comEvSend = 1,
		comEvReceive = 2,
		comEvCTS = 3,
		/// <summary>
		/// Values are explicit, so CD is 5 and DSR is 4 regardless of their listed order.
		/// </summary>
		comEvCD = 5,
		comEvDSR = 4,
		comEvRing = 6,
		comEvEof = 7
	}

	public enum InputModeConstants : short
	{
		comInputModeText = 0,
		comInputModeBinary = 1
	}

	public enum HandshakeConstants : short
	{
		/// <summary>
		/// Members have no explicit values and take 0 to 3 in declaration order, so reordering them
		/// changes their numbers.
		/// </summary>
		comNone,
		comXonXoff,
		comRTS,
		comRTSXonXoff
	}

	public enum ErrorConstants : short
	{
		comInvalidPropertyValue = 380,
		comGetNotSupported = 394,
		comSetNotSupported = 383,
		comPortInvalid = 8002,
		comPortAlreadyOpen = 8005,
		comPortOpen = 8000,
		comNoOpen = 8012,
		comSetCommStateFailed = 8015,
		comPortNotOpen = 8018,
		comReadError = 8020,
		comDCBError = 8021,
		comBreak = 1001,
		comCTSTO = 1002,
		comDSRTO = 1003,
		comFrame = 1004,
		comOverrun = 1006,
		comCDTO = 1007,
		comRxOver = 1008,
		comRxParity = 1009,
		comTxFull = 1010,
		comDCB = 1011
	}
}
