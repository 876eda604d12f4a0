using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace renviza
{
	/// <summary>
	/// Puts one packet on the wire; true when it was sent.
	/// </summary>
	public delegate bool SendFunctionDelegate( Byte ecmd, Byte[] data );

	public delegate void VoidDelegate();

	public class FwUpdateProtocolNET : IDisposable
	{
		/// <summary>
		/// GetState casts the native integer straight to this enum, so these values must match the
		/// native numbering: Idle=0, Started=1, then 2 through 7 up to Aborted.
		/// </summary>
		public enum UploadState {Idle = 0, Started = 1, WaitingForStartAck, 
			WaitingForBlockAck, WaitingForEndAck, WaitingForQueryReply, 
			Finished, Aborted};
		//States:
		//	Idle:
		//		How to go to this state:
		//		-	Start( false )
		//		-	When Firmware Update Protocol is completed succesfully.
		//		-	When Firmware Update Protocol is aborted
		//	Started:
		//		How to go to this state:
		//		-	Start( true )
		//	WaitingForStartAck:
		//		How to go to this state:
		//		-	When started and CmdStartTransfer has been sent.
		//	WaitingForBlockAck:
		//		How to go to this state:
		//		-	When CmdStartTransfer has been ACKed and CmdTransferData has been sent.
		//		-	When CmdTransferData has been ACKed and CmdTransferData has been sent again.
		//	WaitingForEndAck:
		//		How to go to this state:
		//		-	When the last CmdTransferData has been ACKed and then CmdEndTransfer has been sent.
		//	WaitingForQueryReply:
		//		How to go to this state:
		//		-	When CmdEndTransfer has been sent and CmdQueryProgress has been sent.
		//	Finished:
		//		How to go to this state:
		//		-	Once the CmdResetRequest has been sent, the state is changed to Finished.
		//	Aborted:
		//		How to go to this state:
		//		-	Once firmware update process in completed and the device is no longer available.
		//
		//			Idle       Started     WaitingForStartAck    WaitingForBlockAck    WaitingForEndAck    WaitingForQueryReply     Finished     Aborted
		//			 |        start(true)   |               ACK |   Block != last     |                 |   Last Block  |   CmdEndTransfer  | COMP ACK  |
		//			 |<------------|        |-----------------> |------------->       |-------------->  |-------------> |------------------>|---------> |
		//															 Block == last   |     CmdTransferData           |   CmdQueryProgress
		//															 data not in PKG |<--------------------------------
		//															 CmdStartTransfer|
	internal unsafe FwUpdateProtocol	*prot;
	internal unsafe void		*userdata;
	internal SendFunctionDelegate		send_func;
	internal System.Threading.Timer		tmr;
	internal Control					disp;
	public int							PacketTimeout;
		
		
		/// <summary>
		/// send puts each packet on the wire; a packet unanswered for packet_timeout ms is met on
		/// disp's thread by ReplyTimer_Expired_Handler.
		/// </summary>
		public unsafe FwUpdateProtocolNET( SendFunctionDelegate send, Control disp, int packet_timeout )
		{
			send_func = send;
			this.disp = disp;
			PacketTimeout = packet_timeout;
			tmr = new System.Threading.Timer( Timer_Expired, null, Timeout.Infinite, Timeout.Infinite );
			userdata = NativeMethods.NewArray( (uint) sizeof( IntPtr ) );
			*(IntPtr*) userdata = GCHandle.ToIntPtr( GCHandle.Alloc( this ) );
			prot = NativeMethods.FwUpdateProtocol_New( userdata );
		}
		
		
		/// <summary>
		/// Called by the protocol for each packet it sends: arms tmr, then hands it to send_func.
		/// </summary>
		internal bool Send_Packet( Byte ecmd, Byte[] data )
		{
			tmr.Change( PacketTimeout, Timeout.Infinite );
			return send_func( ecmd, data );
		}
		
		
		/// <summary>
		/// Timer callbacks arrive on a thread-pool thread; Invoke marshals the native handler onto
		/// the thread owning disp and blocks until it finishes.
		/// </summary>
		internal void Timer_Expired( object state ) {
			disp.Invoke(new VoidDelegate( Run_Timer_Expired ));
		}
		
		
		/// <summary>
		/// Same native call as ReplyTimer_Expired_Handler, run on the control's thread; an expiry
		/// that was already on its way when the protocol was disposed does nothing.
		/// </summary>
		internal unsafe void Run_Timer_Expired() {
			if( prot != null )
				NativeMethods.FwUpdateProtocol_ReplyTimer_Expired_Handler( prot );
		}
		
		
		unsafe void ReleaseUnmanagedResources()
		{
			tmr.Dispose();
			NativeMethods.Delete( prot );
			prot = null;
			NativeMethods.Delete( userdata );
		}
		
		
		/// <summary>
		/// Only the native pointer is passed, so fw_pkg must stay undisposed while the protocol
		/// uses it; a null fw_pkg throws before reaching native code.
		/// </summary>
		public unsafe void SetUpdatePkgManager ( FwUpdatePkgManagerNET fw_pkg ) 
		{
			NativeMethods.FwUpdateProtocol_SetUpdatePkgManager( prot, fw_pkg.UnmanagedObject );
		}
		
		
		public unsafe bool Start(bool boot_fw) 
		{
			return NativeMethods.FwUpdateProtocol_Start( prot, boot_fw );
		}
		
		
		/// <summary>
		/// Equivalent to Start(true).
		/// </summary>
		public unsafe bool Start() 
		{
			return NativeMethods.FwUpdateProtocol_Start( prot, true );
		}
		
		
		public unsafe void Abort() 
		{
			NativeMethods.FwUpdateProtocol_Abort( prot );
		}
		
		
		public unsafe bool IsIdle() 
		{
			return NativeMethods.FwUpdateProtocol_IsIdle( prot );
		}
		
		
		public unsafe bool IsStarted() 
		{
			return NativeMethods.FwUpdateProtocol_IsStarted( prot );
		}
		
		
		public unsafe bool IsCompleted() 
		{
			return NativeMethods.FwUpdateProtocol_IsCompleted( prot );
		}
		
		
		public unsafe bool IsAborted() 
		{
			return NativeMethods.FwUpdateProtocol_IsAborted( prot );
		}
		
		
		public unsafe bool IsErasingSector() 
		{
			return NativeMethods.FwUpdateProtocol_IsErasingSector( prot );
		}
		
		
		public unsafe UploadState GetState() 
		{
			// A native value outside the declared range still casts without error and yields an
			// unnamed UploadState.
			return (UploadState) NativeMethods.FwUpdateProtocol_GetState( prot );
		}
		
		
		public unsafe double GetProgressFraction() 
		{
			return NativeMethods.FwUpdateProtocol_GetProgressFraction( prot );
		}
		
		
		public unsafe uint SequenceNumber {
			set{
				NativeMethods.FwUpdateProtocol_SetSequenceNumber( prot, value );
			}
			get{
				return NativeMethods.FwUpdateProtocol_GetSequenceNumber( prot );
			}
		}
		
		
		public unsafe uint LastReceivedSequenceNumber {
			get{
				return NativeMethods.FwUpdateProtocol_GetLastReceivedSequenceNumber( prot );
			}
		}
		
		
		public unsafe uint LastAddress {
			get{
				return NativeMethods.FwUpdateProtocol_GetLastAddress( prot );
			}
		}
		
		
		public unsafe uint PrevAddress {
			get{
				return NativeMethods.FwUpdateProtocol_GetPrevAddress( prot );
			}
		}

			
		public unsafe bool Receive_Packet_Handler ( Byte ecmd, Byte[] data )
		{
			Byte *data_ptr = null;
			ushort data_len = 0;
			

			// With null data the handler receives a null pointer and length 0.
			if( data != null ) {
				// The native length is a ushort, so payloads above 65535 bytes are rejected with
				// false and never reach the handler.
				if( data.Length > ushort.MaxValue )
					return false;
				data_len = (ushort) data.Length;
				// The native copy is freed right after the handler returns, so the native side
				// must not keep data_ptr beyond the call.
				data_ptr = (Byte*) NativeMethods.NewArray( data_len );
				Marshal.Copy(data, 0, (IntPtr) data_ptr, data_len);
			}
			
			
			bool res = NativeMethods.FwUpdateProtocol_Receive_Packet_Handler( prot, ecmd, data_ptr, data_len );
			if( data_ptr != null )
				NativeMethods.DeleteArray( data_ptr );
			
			return res;
			
		}

		//-	Call when the Timer to evaluate Reply Packets run off.
		public unsafe void ReplyTimer_Expired_Handler() {
			NativeMethods.FwUpdateProtocol_ReplyTimer_Expired_Handler( prot );
		}
		
		
		public void ResetTimer()
		{
			// Infinite due time and period stop the timer without disposing it, and a later Change
			// can restart it.
			tmr.Change( Timeout.Infinite, Timeout.Infinite );
		}
		

		protected virtual void Dispose(bool disposing)
		{
            if (disposing)
                ReleaseUnmanagedResources();
		}
		
		
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	
	}
}
