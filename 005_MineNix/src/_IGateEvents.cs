/*
 * Declares the dispatch-only source interface for the gate's two outgoing notifications:
 * OnRenvadorGet with dispatch ID 1 and OnRenvadorResult with ID 2. Both take no arguments, so a
 * receiver gets the data by reading the gate's properties.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MineNix
{
	[ComImport]
	[Guid("3977C761-BFFE-4D2D-A5C9-C6A1A79525E6")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	public interface _IGateEvents
	{
		[DispId(1)]
		[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
		void OnRenvadorGet();

		[DispId(2)]
		[MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
		void OnRenvadorResult();
	}
}
