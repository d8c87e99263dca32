using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MineNix
{
	/// <summary>
	/// Runtime-created wrapper for the COM class with this GUID; every method goes straight to the
	/// component by dispatch ID.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfaces(typeof(_IGateEvents))]
	[Guid("A66F06AC-5216-4048-AE23-78F2F4042BF1")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ComImport]
	public class GateClass : IGate, Gate, _IGateEvents_Event
	{
		/// <summary>
		/// Dispatch IDs must match IGate, since late-bound callers look the methods up by these
		/// numbers.
		/// </summary>
		[DispId(17)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern int spgOpen([MarshalAs(UnmanagedType.BStr)] [In] string version, byte logLevel, int config);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(18)]
		public virtual extern int spgClose();

		/// <summary>
		/// The three amounts are separate 32-bit integers whose units the component sets, and each
		/// call returns an int status.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(19)]
		public virtual extern int sendPayment([MarshalAs(UnmanagedType.BStr)] [In] string payRefNum, int netAmount, int cashbackAmount, int extraAmount, byte status, [MarshalAs(UnmanagedType.BStr)] [In] string displayText);

		[DispId(20)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern int sendStatus(byte status, [In] [MarshalAs(UnmanagedType.BStr)] string displayText);

		/// <summary>
		/// Dispatch ID 23 skips 21 and 22, so numbering must follow the component, not run in
		/// sequence.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(23)]
		public virtual extern int setData([In] [MarshalAs(UnmanagedType.BStr)] string data, short dataType);

		/// <summary>
		/// The current request's values, which the component fills before it raises OnRenvadorGet or
		/// OnRenvadorResult (read by PaypointConnect). Their dispatch IDs are not known here.
		/// </summary>
		public virtual extern string paymentRef { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		public virtual extern byte result { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern byte partPayment { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern string hostReferenceNumber { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		public virtual extern byte transactionType { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern int netAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern int cashbackAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern int extraAmount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern int issuer { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		public virtual extern string operatorId { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		public virtual extern string trunkNumber { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		public virtual extern string enteredReference { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		public virtual extern string payTerminalId { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }

		public virtual extern event _IGateEvents_OnRenvadorGetEventHandler OnRenvadorGet;

		public virtual extern event _IGateEvents_OnRenvadorResultEventHandler OnRenvadorResult;
	}
}
