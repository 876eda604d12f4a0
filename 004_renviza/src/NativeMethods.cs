using System;
using System.Runtime.InteropServices;

namespace renviza
{
	/// <summary>
	/// The package manager in unmanaged memory. Package, numbers little-endian:
	/// u16 firmware id | u8 bytes per address | u8 address increment | u16 section count N,
	/// then N times u32 start address | u32 byte count | the bytes, then u16 checksum, the sum of
	/// all bytes before it modulo 65536. The cursor is a section and a byte offset in it.
	/// </summary>
	public unsafe struct FwUpdatePkgManager
	{
		internal byte*	buf;
		internal uint	size;
		internal bool	validated;
		internal int	section;
		internal uint	offset;
		internal uint	start_address;
	}


	/// <summary>
	/// The update protocol in unmanaged memory. userdata holds the GCHandle of its wrapper, which
	/// puts each packet on the wire; the last packet is kept for resending.
	/// </summary>
	public unsafe struct FwUpdateProtocol
	{
		internal void*					userdata;
		internal FwUpdatePkgManager*	pkg;
		internal int					state;
		internal uint					sequence;
		internal uint					last_received;
		internal uint					last_address;
		internal uint					prev_address;
		internal bool					erasing;
		internal int					block_section;
		internal uint					block_length;
		internal int					sends;
		internal byte					last_cmd;
		internal ushort					last_len;
		internal fixed byte				last_data[ 4 + 4 + MaxBlock ];

		internal const int MaxBlock = 64;
	}


	/// <summary>
	/// The native half of the library: the package manager and the update protocol over blocks
	/// of unmanaged memory that the wrappers own.
	/// </summary>
	internal static unsafe class NativeMethods
	{
		internal const byte CmdStartTransfer = 0x01, CmdTransferData = 0x02, CmdEndTransfer = 0x03,
			CmdQueryProgress = 0x04, CmdResetRequest = 0x05, CmdAck = 0x06, CmdQueryReply = 0x84;

		internal static sbyte* NewArray( uint count )
		{
			return (sbyte*) Marshal.AllocHGlobal( (int) count );
		}

		internal static void DeleteArray( void* array )
		{
			Marshal.FreeHGlobal( (IntPtr) array );
		}

		internal static void Delete( void* block )
		{
			Marshal.FreeHGlobal( (IntPtr) block );
		}

		/// <summary>
		/// Frees the protocol and its hold on the wrapper; the userdata block is freed apart.
		/// </summary>
		internal static void Delete( FwUpdateProtocol* prot )
		{
			GCHandle.FromIntPtr( *(IntPtr*) prot->userdata ).Free();
			Marshal.FreeHGlobal( (IntPtr) prot );
		}

		static ushort U16( byte* p ) { return (ushort) ( p[0] | p[1] << 8 ); }
		static uint U32( byte* p ) { return (uint) ( p[0] | p[1] << 8 | p[2] << 16 | p[3] << 24 ); }
		static void PutU32( byte* p, uint v ) { p[0] = (byte) v; p[1] = (byte) ( v >> 8 ); p[2] = (byte) ( v >> 16 ); p[3] = (byte) ( v >> 24 ); }


		//	Package manager

		internal static FwUpdatePkgManager* FwUpdatePkgManager_New( sbyte* buf, uint size )
		{
			FwUpdatePkgManager* pkt = (FwUpdatePkgManager*) Marshal.AllocHGlobal( sizeof( FwUpdatePkgManager ) );
			*pkt = default( FwUpdatePkgManager );
			pkt->buf = (byte*) buf;
			pkt->size = size;
			return pkt;
		}

		internal static void FwUpdatePkgManager_DeletingDestructor( FwUpdatePkgManager* pkt, uint flags )
		{
			if( ( flags & 1u ) != 0 )
				Marshal.FreeHGlobal( (IntPtr) pkt );
		}

		internal static int FwUpdatePkgManager_GetFirmwareId( FwUpdatePkgManager* pkt ) { return U16( pkt->buf ); }
		internal static int FwUpdatePkgManager_GetBytesPerAddress( FwUpdatePkgManager* pkt ) { return pkt->buf[2]; }
		internal static int FwUpdatePkgManager_GetAddressIncrement( FwUpdatePkgManager* pkt ) { return pkt->buf[3]; }
		internal static int FwUpdatePkgManager_SectionsCount( FwUpdatePkgManager* pkt ) { return U16( pkt->buf + 4 ); }
		internal static bool FwUpdatePkgManager_IsValidated( FwUpdatePkgManager* pkt ) { return pkt->validated; }
		internal static int FwUpdatePkgManager_GetCurrentSection( FwUpdatePkgManager* pkt ) { return pkt->section; }
		internal static uint FwUpdatePkgManager_GetStartAddress( FwUpdatePkgManager* pkt ) { return pkt->start_address; }

		/// <summary>Offset of section pos's header in the package.</summary>
		static uint SectionOffset( FwUpdatePkgManager* pkt, int pos )
		{
			uint at = 6;
			for( int i = 0; i < pos; i++ )
				at += 8 + U32( pkt->buf + at + 4 );
			return at;
		}

		static uint SectionStart( FwUpdatePkgManager* pkt, int pos ) { return U32( pkt->buf + SectionOffset( pkt, pos ) ); }

		internal static uint FwUpdatePkgManager_GetSectionBytesCount( FwUpdatePkgManager* pkt, int pos )
		{
			return U32( pkt->buf + SectionOffset( pkt, pos ) + 4 );
		}

		internal static sbyte* FwUpdatePkgManager_GetSectionData( FwUpdatePkgManager* pkt, int pos )
		{
			return (sbyte*) ( pkt->buf + SectionOffset( pkt, pos ) + 8 );
		}

		/// <summary>The address of the byte at offset in section pos.</summary>
		static uint AddressOf( FwUpdatePkgManager* pkt, int pos, uint offset )
		{
			return SectionStart( pkt, pos ) + offset / (uint) pkt->buf[2] * pkt->buf[3];
		}

		/// <summary>
		/// True when the sections end exactly at the checksum and it matches; then Reset.
		/// </summary>
		internal static bool FwUpdatePkgManager_Validate( FwUpdatePkgManager* pkt )
		{
			pkt->validated = false;
			if( pkt->size < 8 )
				return false;
			ulong at = 6, end = pkt->size - 2;
			for( int i = 0; i < FwUpdatePkgManager_SectionsCount( pkt ); i++ )
			{
				if( at + 8 > end )
					return false;
				at += 8 + (ulong) U32( pkt->buf + at + 4 );
			}
			if( at != end )
				return false;
			uint sum = 0;
			for( uint i = 0; i < end; i++ )
				sum += pkt->buf[i];
			pkt->validated = ( sum & 0xFFFF ) == U16( pkt->buf + end );
			if( pkt->validated )
				FwUpdatePkgManager_Reset( pkt );
			return pkt->validated;
		}

		/// <summary>Moves the cursor past empty sections and the end of a section.</summary>
		static void Normalize( FwUpdatePkgManager* pkt )
		{
			int count = FwUpdatePkgManager_SectionsCount( pkt );
			while( pkt->section < count && pkt->offset >= FwUpdatePkgManager_GetSectionBytesCount( pkt, pkt->section ) )
			{
				pkt->section++;
				pkt->offset = 0;
			}
		}

		internal static void FwUpdatePkgManager_Reset( FwUpdatePkgManager* pkt )
		{
			pkt->section = 0;
			pkt->offset = 0;
			pkt->start_address = FwUpdatePkgManager_SectionsCount( pkt ) > 0 ? SectionStart( pkt, 0 ) : 0;
			Normalize( pkt );
		}

		internal static bool FwUpdatePkgManager_SetStartAddress( FwUpdatePkgManager* pkt, uint new_address )
		{
			uint per_address = pkt->buf[2], increment = pkt->buf[3];
			int count = FwUpdatePkgManager_SectionsCount( pkt );
			for( int i = 0; i < count; i++ )
			{
				uint start = SectionStart( pkt, i );
				if( new_address < start || ( new_address - start ) % increment != 0 )
					continue;
				ulong offset = (ulong) ( ( new_address - start ) / increment ) * per_address;
				if( offset < FwUpdatePkgManager_GetSectionBytesCount( pkt, i ) )
				{
					pkt->section = i;
					pkt->offset = (uint) offset;
					pkt->start_address = new_address;
					return true;
				}
			}
			return false;
		}

		internal static uint FwUpdatePkgManager_GetTotalBytes( FwUpdatePkgManager* pkt )
		{
			uint total = 0;
			for( int i = 0; i < FwUpdatePkgManager_SectionsCount( pkt ); i++ )
				total += FwUpdatePkgManager_GetSectionBytesCount( pkt, i );
			return total;
		}

		internal static uint FwUpdatePkgManager_GetCurrentByte( FwUpdatePkgManager* pkt )
		{
			uint done = pkt->offset;
			for( int i = 0; i < pkt->section; i++ )
				done += FwUpdatePkgManager_GetSectionBytesCount( pkt, i );
			return done;
		}

		internal static bool FwUpdatePkgManager_Eof( FwUpdatePkgManager* pkt )
		{
			return pkt->section >= FwUpdatePkgManager_SectionsCount( pkt );
		}


		//	Update protocol; states numbered as FwUpdateProtocolNET.UploadState.

		const int Idle = 0, Started = 1, WaitingForStartAck = 2, WaitingForBlockAck = 3,
			WaitingForEndAck = 4, WaitingForQueryReply = 5, Finished = 6, Aborted = 7;

		internal static FwUpdateProtocol* FwUpdateProtocol_New( void* userdata )
		{
			FwUpdateProtocol* prot = (FwUpdateProtocol*) Marshal.AllocHGlobal( sizeof( FwUpdateProtocol ) );
			*prot = default( FwUpdateProtocol );
			prot->userdata = userdata;
			return prot;
		}

		internal static void FwUpdateProtocol_SetUpdatePkgManager( FwUpdateProtocol* prot, FwUpdatePkgManager* pkg ) { prot->pkg = pkg; }
		internal static void FwUpdateProtocol_Abort( FwUpdateProtocol* prot ) { prot->state = Aborted; }
		internal static bool FwUpdateProtocol_IsIdle( FwUpdateProtocol* prot ) { return prot->state == Idle; }
		internal static bool FwUpdateProtocol_IsStarted( FwUpdateProtocol* prot ) { return prot->state >= Started && prot->state <= WaitingForQueryReply; }
		static bool IsWaiting( FwUpdateProtocol* prot ) { return prot->state >= WaitingForStartAck && prot->state <= WaitingForQueryReply; }
		internal static bool FwUpdateProtocol_IsCompleted( FwUpdateProtocol* prot ) { return prot->state == Finished; }
		internal static bool FwUpdateProtocol_IsAborted( FwUpdateProtocol* prot ) { return prot->state == Aborted; }
		internal static bool FwUpdateProtocol_IsErasingSector( FwUpdateProtocol* prot ) { return prot->erasing; }
		internal static int FwUpdateProtocol_GetState( FwUpdateProtocol* prot ) { return prot->state; }
		internal static void FwUpdateProtocol_SetSequenceNumber( FwUpdateProtocol* prot, uint value ) { prot->sequence = value; }
		internal static uint FwUpdateProtocol_GetSequenceNumber( FwUpdateProtocol* prot ) { return prot->sequence; }
		internal static uint FwUpdateProtocol_GetLastReceivedSequenceNumber( FwUpdateProtocol* prot ) { return prot->last_received; }
		internal static uint FwUpdateProtocol_GetLastAddress( FwUpdateProtocol* prot ) { return prot->last_address; }
		internal static uint FwUpdateProtocol_GetPrevAddress( FwUpdateProtocol* prot ) { return prot->prev_address; }

		internal static double FwUpdateProtocol_GetProgressFraction( FwUpdateProtocol* prot )
		{
			if( prot->pkg == null )
				return 0;
			return (double) FwUpdatePkgManager_GetCurrentByte( prot->pkg ) / FwUpdatePkgManager_GetTotalBytes( prot->pkg );
		}

		/// <summary>
		/// Hands the last packet to the wrapper, which puts it on the wire and arms its timer.
		/// </summary>
		static void Send( FwUpdateProtocol* prot )
		{
			byte[] data = new byte[ prot->last_len ];
			Marshal.Copy( (IntPtr) prot->last_data, data, 0, data.Length );
			FwUpdateProtocolNET wrapper = (FwUpdateProtocolNET) GCHandle.FromIntPtr( *(IntPtr*) prot->userdata ).Target;
			prot->sends++;
			wrapper.Send_Packet( prot->last_cmd, data );
		}

		/// <summary>
		/// Makes a new packet, the next sequence number before the extra_len bytes the caller put
		/// in last_data after it, enters state and sends it; the state is set first, as the answer
		/// may come within the send.
		/// </summary>
		static void SendNew( FwUpdateProtocol* prot, byte cmd, int state, int extra_len )
		{
			prot->last_cmd = cmd;
			PutU32( prot->last_data, prot->sequence++ );
			prot->last_len = (ushort) ( 4 + extra_len );
			prot->sends = 0;
			prot->state = state;
			Send( prot );
		}

		/// <summary>StartTransfer: address and firmware id.</summary>
		static void SendStart( FwUpdateProtocol* prot, uint address )
		{
			PutU32( prot->last_data + 4, address );
			int id = FwUpdatePkgManager_GetFirmwareId( prot->pkg );
			prot->last_data[8] = (byte) id;
			prot->last_data[9] = (byte) ( id >> 8 );
			SendNew( prot, CmdStartTransfer, WaitingForStartAck, 6 );
		}

		/// <summary>
		/// TransferData: the block at the cursor, at most MaxBlock bytes of whole addresses and
		/// never past its section's end.
		/// </summary>
		static void SendBlock( FwUpdateProtocol* prot )
		{
			FwUpdatePkgManager* pkg = prot->pkg;
			uint per_address = (uint) FwUpdatePkgManager_GetBytesPerAddress( pkg );
			uint length = Math.Min( FwUpdateProtocol.MaxBlock - FwUpdateProtocol.MaxBlock % per_address,
				FwUpdatePkgManager_GetSectionBytesCount( pkg, pkg->section ) - pkg->offset );
			uint address = AddressOf( pkg, pkg->section, pkg->offset );
			PutU32( prot->last_data + 4, address );
			byte* data = (byte*) FwUpdatePkgManager_GetSectionData( pkg, pkg->section ) + pkg->offset;
			for( uint i = 0; i < length; i++ )
				prot->last_data[ 8 + i ] = data[i];
			prot->prev_address = prot->last_address;
			prot->last_address = address;
			prot->block_section = pkg->section;
			prot->block_length = length;
			SendNew( prot, CmdTransferData, WaitingForBlockAck, (int) ( 4 + length ) );
		}

		internal static bool FwUpdateProtocol_Start( FwUpdateProtocol* prot, bool boot_fw )
		{
			if( !boot_fw || prot->pkg == null || !prot->pkg->validated )
			{
				prot->state = Idle;
				return false;
			}
			prot->state = Started;
			SendStart( prot, FwUpdatePkgManager_GetStartAddress( prot->pkg ) );
			return true;
		}

		/// <summary>
		/// Takes the awaited answer to the last packet, an Ack or in WaitingForQueryReply a
		/// QueryReply with its sequence number, and moves on; false for any other packet.
		/// </summary>
		internal static bool FwUpdateProtocol_Receive_Packet_Handler( FwUpdateProtocol* prot, byte ecmd, byte* data, ushort data_len )
		{
			bool query = prot->state == WaitingForQueryReply;
			if( !IsWaiting( prot )
				|| ecmd != ( query ? CmdQueryReply : CmdAck ) || data_len < ( query ? 5 : 4 )
				|| U32( data ) != U32( prot->last_data ) )
				return false;

			prot->last_received = U32( data );
			prot->erasing = false;
			FwUpdatePkgManager* pkg = prot->pkg;
			switch( prot->state )
			{
				case WaitingForStartAck:
					SendBlock( prot );
					break;

				case WaitingForBlockAck:
					pkg->offset += prot->block_length;
					Normalize( pkg );
					if( FwUpdatePkgManager_Eof( pkg ) )
						SendNew( prot, CmdEndTransfer, WaitingForEndAck, 0 );
					else if( pkg->section == prot->block_section )
						SendBlock( prot );
					else
						SendStart( prot, AddressOf( pkg, pkg->section, pkg->offset ) );
					break;

				case WaitingForEndAck:
					SendNew( prot, CmdQueryProgress, WaitingForQueryReply, 0 );
					break;

				case WaitingForQueryReply:
					if( data[4] == 1 )
						prot->erasing = true;
					else if( data[4] == 0 )
						SendNew( prot, CmdResetRequest, Finished, 0 );
					break;
			}
			return true;
		}

		/// <summary>
		/// In a waiting state sends the last packet again, same sequence number; after its third
		/// send the protocol is Aborted. Other states ignore it.
		/// </summary>
		internal static void FwUpdateProtocol_ReplyTimer_Expired_Handler( FwUpdateProtocol* prot )
		{
			if( !IsWaiting( prot ) )
				return;
			if( prot->sends >= 3 )
				prot->state = Aborted;
			else
				Send( prot );
		}
	}
}
