/*
 * Exposes the gate component through the COM-style IGate, Gate and _IGateEvents_Event interfaces.
 * Each method and property getter passes its arguments to one private component instance and
 * returns that component's value unchanged. The constructor subscribes to the component's two
 * events and raises them again as this class's own events, so callers attach handlers here rather
 * than on the component.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MineNix
{
	/// <summary>
	/// Wrapper for the gate component with this GUID; every member goes straight to the component,
	/// here the plain stand-in PaypointGate.Gate (no COM under Mono).
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfaces(typeof(_IGateEvents))]
	[Guid("A66F06AC-5216-4048-AE23-78F2F4042BF1")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class GateClass : IGate, Gate, _IGateEvents_Event
	{
		/// <summary>
		/// This is the only component instance, created with the wrapper and never replaced
		/// (readonly), so every call, getter and forwarded event shares its state.
		/// </summary>
		private readonly PaypointGate.Gate component = new PaypointGate.Gate();

		public GateClass()
		{
			// The lambdas read the event field each time the component raises, so handlers added
			// after construction still run; with no handler attached, ?. makes the forward do
			// nothing.
			component.OnRenvadorGet += () => OnRenvadorGet?.Invoke();
			component.OnRenvadorResult += () => OnRenvadorResult?.Invoke();
		}

		/// <summary>
		/// The DispId values repeat IGate's, so a dispatch call by number reaches the same member
		/// either way; the int status is the component's own return.
		/// </summary>
		[DispId(17)]
		public virtual int spgOpen([MarshalAs(UnmanagedType.BStr)] [In] string version, byte logLevel, int config) => component.spgOpen(version, logLevel, config);

		[DispId(18)]
		public virtual int spgClose() => component.spgClose();

		[DispId(19)]
		public virtual int sendPayment([MarshalAs(UnmanagedType.BStr)] [In] string payRefNum, int netAmount, int cashbackAmount, int extraAmount, byte status, [MarshalAs(UnmanagedType.BStr)] [In] string displayText) => component.sendPayment(payRefNum, netAmount, cashbackAmount, extraAmount, status, displayText);

		[DispId(20)]
		public virtual int sendStatus(byte status, [In] [MarshalAs(UnmanagedType.BStr)] string displayText) => component.sendStatus(status, displayText);

		[DispId(23)]
		public virtual int setData([In] [MarshalAs(UnmanagedType.BStr)] string data, short dataType) => component.setData(data, dataType);

		/// <summary>
		/// The current request's values, which the component fills before it raises OnRenvadorGet or
		/// OnRenvadorResult (read by PaypointConnect). Their dispatch IDs are not known here.
		/// </summary>
		public virtual string paymentRef { [return: MarshalAs(UnmanagedType.BStr)] get { return component.paymentRef; } }
		public virtual byte result { get { return component.result; } }
		public virtual byte partPayment { get { return component.partPayment; } }
		public virtual string hostReferenceNumber { [return: MarshalAs(UnmanagedType.BStr)] get { return component.hostReferenceNumber; } }
		public virtual byte transactionType { get { return component.transactionType; } }
		public virtual int netAmount { get { return component.netAmount; } }
		public virtual int cashbackAmount { get { return component.cashbackAmount; } }
		public virtual int extraAmount { get { return component.extraAmount; } }
		public virtual int issuer { get { return component.issuer; } }
		public virtual string operatorId { [return: MarshalAs(UnmanagedType.BStr)] get { return component.operatorId; } }
		public virtual string trunkNumber { [return: MarshalAs(UnmanagedType.BStr)] get { return component.trunkNumber; } }
		public virtual string enteredReference { [return: MarshalAs(UnmanagedType.BStr)] get { return component.enteredReference; } }
		public virtual string payTerminalId { [return: MarshalAs(UnmanagedType.BStr)] get { return component.payTerminalId; } }

		/// <summary>
		/// These events are raised only by the lambdas in the constructor, once each time the
		/// component raises its matching event.
		/// </summary>
		public virtual event _IGateEvents_OnRenvadorGetEventHandler OnRenvadorGet;

		public virtual event _IGateEvents_OnRenvadorResultEventHandler OnRenvadorResult;
	}
}
