/*
 * Wraps a Windows CE point-to-point message queue handle so managed code can pass strings through
 * it. Create opens a named queue for either reading or writing and keeps its handle in Q. Send
 * writes a string as UTF-8 bytes, WaitOn blocks on the handle, Receive drains the waiting data
 * into one string, and Close releases the handle. Q and IsOpen together record whether the
 * instance is usable, and Close changes both, which is how a blocked WaitOn learns that the queue
 * has gone.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace System.MsgQueue
{
		internal class CEMsgQueue
		{
			#region Win32 API
			private class Win32Api
			{
				public const int ERROR_ALREADY_EXISTS = 183;
				public const int MSGQUEUE_MSGALERT = 1;
				public const int ERROR_PIPE_NOT_CONNECTED = 233;
				public const int ERROR_INSUFFICIENT_BUFFER = 122;
				public const int MSGQUEUE_NOPRECOMMIT = 1;
				public const int MSGQUEUE_ALLOW_BROKEN = 2;
				public const int ERROR_OUTOFMEMORY = 14;
				public const int ERROR_TIMEOUT = 0x5B4;
				public const int WAIT_TIMEOUT = 258;
				public const int WAIT_OBJECT_0 = 0;
				public const int MAX_PATH = 260;
				public const int INVALID_HANDLE_ERROR = 6;

				#region miscellaneous
				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern int WaitForSingleObject( IntPtr hHandle, int dwMilliseconds );
				#endregion

				#region structures
				public struct MsgQueueInfo
				{
					public int dwSize;
					public int dwFlags;
					public int dwMaxMessages;
					public int cbMaxMessage;
					public int dwCurrentMessages;
					public int dwMaxQueueMessages;
					public short wNumReaders;
					public short wNumWriters;
				}

				/// <summary>
				/// Sequential layout keeps the fields in declared order, so the class can be passed
				/// by reference to the native calls. dwSize of 20 is five 4-byte ints.
				/// </summary>
				[ StructLayout( LayoutKind.Sequential ) ]
				public class MsgQueueOptions
				{
					public int dwSize;
					public int dwFlags;
					public int dwMaxMessages;
					public int cbMaxMessage;
					public int bReadAccess;

					public MsgQueueOptions( bool forReading, int maxMessageLength, int maxMessages )
					{
						bReadAccess = forReading ? 1 : 0;
						dwMaxMessages = maxMessages;
						cbMaxMessage = maxMessageLength;
						dwSize = 20;

						// The two flags combine to 1 | 2 = 3.
						dwFlags = MSGQUEUE_NOPRECOMMIT | MSGQUEUE_ALLOW_BROKEN;
					}

					/// <summary>
					/// This constructor leaves dwFlags, dwMaxMessages and cbMaxMessage at zero.
					/// </summary>
					public MsgQueueOptions( bool forReading )
					{
						bReadAccess = forReading ? 1 : 0;
						dwSize = 20;
					}
				}

				#endregion

				#region queue techniques
				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern bool CloseMsgQueue( IntPtr hMsgQ );

				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern IntPtr CreateMsgQueue( string lpszName, MsgQueueOptions lpOptions );

				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern bool GetMsgQueueInfo( IntPtr hMsgQ, ref MsgQueueInfo lpInfo );

				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern IntPtr OpenMsgQueue( IntPtr hSrcProc, IntPtr hMsgQ, MsgQueueOptions lpOptions );

				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern bool ReadMsgQueue( IntPtr hMsgQ, byte[] lpBuffer, int cbBufferSize,
				    out int lpNumberOfBytesRead, int dwTimeout, out int pdwFlags );

				[ DllImport( "coredll.dll", SetLastError = true ) ]
				public static extern bool WriteMsgQueue( IntPtr hMsgQ, byte[] lpBuffer, int cbDataSize, int dwTimeout, int dwFlags );
				#endregion


			}
			#endregion

			/// <summary>
			/// Used both as the queue's maximum message size in Create calls and as the receive
			/// buffer size in Receive.
			/// </summary>
			public const int MAX_MSG_LEN = 5000;


			#region private/protected members
			private System.IntPtr	Q;						// queue object's handle
			private bool			IsOpen;					// true while the queue can be used for a connection
			private System.IntPtr	NullQ = (System.IntPtr)0; // null, to return to the queue object
			#endregion




			//================================================================================
			// public interface
			// Everything else is managed and protected
			#region public interface

			//-----------------------------------------------------------------------
			// Constructor
			//
			//-----------------------------------------------------------------------
			public CEMsgQueue() {
				Q = NullQ;
				IsOpen = false;
			}




			//-----------------------------------------------------------------------
			// Create
			// 
			// Create a named message Q.  Callers can either read or write to the
			// messages
			//-----------------------------------------------------------------------
			public bool Create( string name, int maxMsgLen, bool readAccess ) {
				// A second Create on a live instance returns false and keeps the old handle. Close
				// must reset Q to zero before the instance can be created again.
				if ( ((int)Q) != 0 ) {
					return false;
				}

				// Create a half duplex, synchronous queue
				Win32Api.MsgQueueOptions msgQueueOptions =
					new Win32Api.MsgQueueOptions( readAccess, maxMsgLen, 0 );

				Q = Win32Api.CreateMsgQueue( name, msgQueueOptions );

				// A zero handle from CreateMsgQueue means failure, so both IsOpen and the result
				// become false.
				IsOpen = ( ((int)Q) != 0 );

				return IsOpen;
			}




			//-----------------------------------------------------------------------
			// Close
			// 
			// Called by the client designed to shutdown the queue in an orderly manner
			//-----------------------------------------------------------------------
			public void Close() {
				// Closing an unopened or already closed queue does nothing. IsOpen is cleared
				// before the handle is closed, so a WaitOn that wakes afterwards returns false.
				if ( ((int)Q) != 0 ) {
					IsOpen = false;
					Win32Api.CloseMsgQueue( Q );
					Q = NullQ;
				}
			}




			//-----------------------------------------------------------------------
			// Send
			// 
			// Called by the client to transmit a msg.
			//-----------------------------------------------------------------------
			public bool Send( string msg ) {
				if ( ((int)Q) == 0 ) {
					return false;
				}

				// The written length is the UTF-8 byte count, not the character count. For
				// example, "é" is one char but two bytes. The write waits up to 2000 ms.
				byte[] buf = System.Text.Encoding.UTF8.GetBytes( msg.ToCharArray() );
				return Win32Api.WriteMsgQueue( Q, buf, buf.Length, 2000, 0 );
			}




			//-----------------------------------------------------------------------
			// WaitOn
			// 
			//-----------------------------------------------------------------------
			public bool WaitOn( int timeout ) {
				// The result is true only when the wait ends signalled and the queue is still
				// open. A timeout, a failed wait or a closed queue gives false, and a timeout of
				// -1 waits without limit.
				int ret = Win32Api.WaitForSingleObject( Q, timeout );
				return ( ret == Win32Api.WAIT_OBJECT_0 && IsOpen );
			}




			//-----------------------------------------------------------------------
			// Receive
			// 
			// receive the data.  gobbles messages without waiting
			// until it has all the available data
			//-----------------------------------------------------------------------
			public string Receive() {
				string msg = null;
				byte[] buf = new byte[MAX_MSG_LEN];
				int len;

				// gobble messages until it has all the data
				do {
					len = 0;
					int flag = 0;

					// A zero timeout means only data already queued is read, and the call never
					// blocks.
					bool readOk = Win32Api.ReadMsgQueue( Q, buf, MAX_MSG_LEN, out len, 0, out flag );

					// If the first read fails, the method returns null.
					if ( readOk == false ) {
						break;
					}

					// Each read is decoded on its own and appended to the result.
					if (msg == null) {
						msg = System.Text.Encoding.UTF8.GetString( buf, 0, len );
					} 
					else {
						msg += System.Text.Encoding.UTF8.GetString( buf, 0, len );
					}
				} while ( len >= MAX_MSG_LEN );

				return msg;
			}
			#endregion
		}
}
