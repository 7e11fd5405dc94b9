using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.InteropServices;
using System.MsgQueue;

namespace IPCControl
{
	/// <summary>
	/// User control that links two programs through a pair of named message queues: one for
	/// sending, one for receiving. Received messages reach the host form on its interface thread,
	/// and key events go to KeyWnd.
	/// </summary>
	public class IPC : System.Windows.Forms.UserControl
	{
		#region Win32 API stuff

		private class Win32Api
		{
			// Key transmit
			public const int WM_KEYDOWN = 0x100;
			public const int WM_KEYUP = 0x101;
			public const int WM_CHAR = 0x102;

		
			/// <summary>
			/// Sends a message to a hwnd
			/// </summary>
			/// <param name="hwnd">the window in question</param>
			/// <param name="msg">the msg being sent to it</param>
			/// <param name="wparam">wparam integer parameter</param>
			/// <param name="lparam">lparam interger parameter</param>
			/// <returns>system integer</returns>
			[DllImport("coredll.dll", SetLastError = true)]
			public static extern System.IntPtr SendMessage(System.IntPtr hwnd, int msg, int wparam, int lparam);
				
		}
		#endregion

		private System.ComponentModel.IContainer components = null;
		private System.MsgQueue.CEMsgQueue QTx;			// queue for Tx'ing
		private System.MsgQueue.CEMsgQueue QRx;			// queue for Rx'ing
		private System.IntPtr KeyWnd;					// optional window for keys to be transmitted to
		private System.Threading.Thread RxerThread;		// thread used to Rx
		private IPC.RxedMsg RxedMsgFunc;				// client side callback made when Rx'ing complete msgs
		/// <summary>
		/// Only stored and returned by HasControls and SetHasControls; the control never acts on
		/// it.
		/// </summary>
		private bool HasInnerControls;					// did the client see fit to add controls to this
	
		/// <summary>
		/// dispose
		/// </summary>
		/// <param name="disposing"></param>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if ( RxerThread != null )
					Disconnect();
				if( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent() {
			this.SuspendLayout();
			// 
			// IPC
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.Name = "IPC";
			this.Size = new System.Drawing.Size(150, 20);
			this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.IPC_KeyDown);
			this.KeyUp += new System.Windows.Forms.KeyEventHandler(this.IPC_KeyUp);
			this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.IPC_KeyPress);
			this.ResumeLayout(false);
		}


		//--------------------------------------------------------------------------
		// Constructor
		// 
		//--------------------------------------------------------------------------
		public IPC()
		{
			InitializeComponent();

			QTx = new CEMsgQueue();
			QRx = new CEMsgQueue();
		}


		
		//--------------------------------------------------------------------------
		// Connect
		// 
		// Returns true if connected
		//--------------------------------------------------------------------------
		public bool Connect ( string qTx, string qRx, System.IntPtr keyWnd, RxedMsg rxedMsgFunc ) {
			// A zero window handle is refused before any queue or thread is created.
			if ( keyWnd == (System.IntPtr)0 ) {
				return false;
			}

			KeyWnd = keyWnd;
			// The send queue is created without read access and the receive queue with it; both
			// limit messages to MAX_MSG_LEN bytes.
			QTx.Create( qTx, CEMsgQueue.MAX_MSG_LEN, false );
			QRx.Create( qRx, CEMsgQueue.MAX_MSG_LEN, true );

			RxedMsgFunc = new RxedMsg( rxedMsgFunc );
			RxerThread = new Thread( new ThreadStart( RxerFunc ) );
			RxerThread.IsBackground = true;
			// The receiver thread starts only once QRx has been created, so its wait has a handle
			// to block on.
			RxerThread.Start();

			return true;
		}


		
		//--------------------------------------------------------------------------
		// Disconnect
		// 
		// 
		//--------------------------------------------------------------------------
		public void Disconnect () {
			// Closing QRx clears its IsOpen flag, so the next return from WaitOn ends the receiver
			// loop. Dropping RxerThread only drops the reference and does not stop the thread.
			QRx.Close();
			QTx.Close();
			RxerThread = null;
			RxedMsgFunc = null;
		}


		
		//--------------------------------------------------------------------------
		// Send
		// 
		// Send a msg to the other party
		//--------------------------------------------------------------------------
		public bool Send ( string msg ) {
			return QTx.Send( msg );
		}



		//--------------------------------------------------------------------------
		// HasControls
		// 
		// Get the value of hasControl
		//--------------------------------------------------------------------------
		public bool HasControls() {
			return HasInnerControls;
		}


		
		//--------------------------------------------------------------------------
		// SetHasControls
		// 
		// Set the value of hasControl
		//--------------------------------------------------------------------------
		public void SetHasControls(bool hasControls) {
			HasInnerControls = hasControls;
		}


		
		//--------------------------------------------------------------------------
		// SendChar
		// 
		// Sends a key char press.  Only applies for WinCE-to-WinCE connections
		//--------------------------------------------------------------------------
		public void SendChar( char c ) {
			// The character code goes in wParam and lParam is zero. SendMessage blocks until
			// KeyWnd has handled the message.
			Win32Api.SendMessage( KeyWnd, Win32Api.WM_CHAR, System.Convert.ToInt32( c ), 0 );
		}




		//--------------------------------------------------------------------------
		// RxerFunc
		// 
		// thread to hang on one queue and fire the callback when something arrives
		//--------------------------------------------------------------------------
		private void RxerFunc() {
			CEMsgQueue qRx = QRx;
			// A timeout of -1 waits forever. The loop ends only when the wait fails or the queue
			// has been closed.
			while ( qRx.WaitOn( -1 ) ) {
				RxedMsg func = RxedMsgFunc;
				if ( func != null ) {
					string msg = qRx.Receive();
					// BeginInvoke runs the callback on the control's interface thread. EndInvoke
					// holds this thread until the callback returns, so messages are delivered one
					// at a time and in order.
					this.EndInvoke( this.BeginInvoke( func, new object[]{msg} ) );
				}
			}
		}



		//
		// Callback declaration.  The form implementing IPC must declare
		// a method to invoke when a msg is received via this object.
		//
		public delegate void RxedMsg( string msg);

		private void IPC_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// The key code goes in wParam and lParam is zero, so no repeat count or scan code is
			// passed on.
			Win32Api.SendMessage( KeyWnd, Win32Api.WM_KEYDOWN, System.Convert.ToInt32( e.KeyCode ), 0 );
		}

		private void IPC_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			Win32Api.SendMessage( KeyWnd, Win32Api.WM_KEYUP, System.Convert.ToInt32( e.KeyCode ), 0 );
		}

		private void IPC_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			SendChar( e.KeyChar );
		}
	}
}
