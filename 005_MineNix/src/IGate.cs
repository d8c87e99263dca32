/*
 * Declares the dual COM interface to the gate: five methods with dispatch IDs 17, 18, 19, 20 and
 * 23, plus read-only properties that describe the current request. Every member is marked
 * InternalCall with the Runtime code type, so it has no managed body and the runtime's COM interop
 * carries each call. Strings cross as BSTR, and several byte parameters are marshaled as one-byte
 * unsigned values. GateClass implements this interface by forwarding.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MineNix
{
	/// <summary>
	/// ComImport with this Guid makes the runtime treat the interface as an existing COM interface
	/// with that IID; InterfaceIsDual allows calls either through the vtable or by dispatch ID.
	/// </summary>
	[ComImport]
	[Guid("5B777C4B-5826-4B6E-A1CC-3325AF37E404")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
	public interface IGate
	{
		/// <summary>
		/// version is passed in as a BSTR and logLevel as one unsigned byte; the int return is
		/// whatever the component reports.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(17)]
		int spgOpen([MarshalAs(UnmanagedType.BStr)] [In] string version, [MarshalAs(UnmanagedType.U1)] [In] byte logLevel, int config);

		[DispId(18)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		int spgClose();

		/// <summary>
		/// The three amounts each cross as a 32-bit int, and status crosses as a single unsigned
		/// byte, matching sendStatus.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(19)]
		int sendPayment([MarshalAs(UnmanagedType.BStr)] [In] string payRefNum, int netAmount, int cashbackAmount, int extraAmount, [MarshalAs(UnmanagedType.U1)] [In] byte status, [MarshalAs(UnmanagedType.BStr)] [In] string displayText);

		[DispId(20)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		int sendStatus([MarshalAs(UnmanagedType.U1)] [In] byte status, [In] [MarshalAs(UnmanagedType.BStr)] string displayText);

		/// <summary>
		/// dataType is a 16-bit short; data is an input BSTR.
		/// </summary>
		[DispId(23)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		int setData([In] [MarshalAs(UnmanagedType.BStr)] string data, short dataType);

		/// <summary>
		/// The current request's values, which the component fills before it raises OnRenvadorGet or
		/// OnRenvadorResult (read by PaypointConnect). Their dispatch IDs are not known here.
		/// </summary>
		string paymentRef { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		/// <summary>
		/// None of these properties has a setter, so callers can read the request values through
		/// this interface but cannot change them.
		/// </summary>
		byte result { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		byte partPayment { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		string hostReferenceNumber { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		byte transactionType { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		int netAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		int cashbackAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		int extraAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		int issuer { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		string operatorId { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		string trunkNumber { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		string enteredReference { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		string payTerminalId { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
	}
}
