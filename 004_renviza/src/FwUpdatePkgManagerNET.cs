/*
 * Wraps a native firmware-update package manager. The constructor copies the managed package into
 * a native buffer and creates the native manager over it, and each query method forwards to a
 * NativeMethods call on that pointer. GetSectionData copies a section back into a new managed
 * array sized by the section's byte count. UnmanagedObject exposes the raw pointer, which
 * FwUpdateProtocolNET.SetUpdatePkgManager hands to the native protocol. Native memory is released
 * only through Dispose.
 */
using System;
using System.Runtime.InteropServices;

namespace renviza
{
	public class FwUpdatePkgManagerNET : IDisposable
	{
		/// <summary>
		/// Native copy of the package. The manager is created over it, so it is freed only after
		/// the manager is destroyed.
		/// </summary>
		private unsafe sbyte*		buf;
		private uint				size;
		private unsafe FwUpdatePkgManager	*pkt;
		
		
		/// <summary>
		/// Copies the package into native memory and makes the package manager over it.
		/// </summary>
		public unsafe FwUpdatePkgManagerNET( Byte[] package )
		{
			size = (uint) package.Length;
			buf = NativeMethods.NewArray( size );
			Marshal.Copy( package, 0, (IntPtr) buf, package.Length );
			pkt = NativeMethods.FwUpdatePkgManager_New( buf, size );
		}
		
		
		unsafe void ReleaseUnmanagedResources()
		{
			// The manager is torn down before buf is freed.
			if(pkt!=null)
				NativeMethods.FwUpdatePkgManager_DeletingDestructor( pkt, 1u );
			NativeMethods.DeleteArray( buf );
		}
		
		
		public unsafe bool Validate()
		{
			return NativeMethods.FwUpdatePkgManager_Validate( pkt );
		}
		
		
		public unsafe bool IsValidated()
		{
			return NativeMethods.FwUpdatePkgManager_IsValidated( pkt );
		}
		
		
		public unsafe void Reset()
		{
			NativeMethods.FwUpdatePkgManager_Reset( pkt );
		}
		
		
		public unsafe int GetBytesPerAddress()
		{
			return NativeMethods.FwUpdatePkgManager_GetBytesPerAddress( pkt );
		}
		
		
		public unsafe int GetAddressIncrement()
		{
			return NativeMethods.FwUpdatePkgManager_GetAddressIncrement( pkt );
		}
		
		
		public unsafe int GetFirmwareId()
		{
			return NativeMethods.FwUpdatePkgManager_GetFirmwareId( pkt );
		}
		
		
		public unsafe int GetCurrentSection()
		{
			return NativeMethods.FwUpdatePkgManager_GetCurrentSection( pkt );
		}
		
		
		public unsafe int SectionsCount()
		{
			return NativeMethods.FwUpdatePkgManager_SectionsCount( pkt );
		}
		

		public unsafe uint GetSectionBytesCount( int pos )
		{
			return NativeMethods.FwUpdatePkgManager_GetSectionBytesCount( pkt, pos );
		}
		
		
		public unsafe Byte[] GetSectionData( int pos )
		{
			// The array length comes from the section's byte count: a count of 256 gives a
			// 256-byte array and copies 256 bytes, while a count of 0 gives an empty array and
			// copies nothing.
			int sect_size = (int)GetSectionBytesCount( pos );
			Byte[] section_data = new Byte[ sect_size ];
			
			sbyte* ch = NativeMethods.FwUpdatePkgManager_GetSectionData( pkt, pos );		
			
			Marshal.Copy((IntPtr) ch, section_data, 0, section_data.Length);
			return section_data;
		}
		
		
		public unsafe uint GetCurrentByte()
		{
			return NativeMethods.FwUpdatePkgManager_GetCurrentByte( pkt );
		}
		
		
		public unsafe uint GetTotalBytes()
		{
			return NativeMethods.FwUpdatePkgManager_GetTotalBytes( pkt );
		}
		
		
		public unsafe bool Eof()
		{
			return NativeMethods.FwUpdatePkgManager_Eof( pkt );
		}
		
		
		public unsafe bool SetStartAddress( uint new_address )
		{
			return NativeMethods.FwUpdatePkgManager_SetStartAddress( pkt, new_address );
		}
		
		
		public unsafe uint GetStartAddress()
		{
			return NativeMethods.FwUpdatePkgManager_GetStartAddress( pkt );
		}
		
		
		/// <summary>
		/// The pointer is still owned by this wrapper and is destroyed by Dispose.
		/// </summary>
		public unsafe FwUpdatePkgManager* UnmanagedObject
		{
			get
			{
				return pkt;
			}
		}
		
		
		protected virtual void Dispose(bool disposing)
		{
            // Dispose(false) releases nothing.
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
