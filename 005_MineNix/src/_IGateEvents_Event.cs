using System.Runtime.InteropServices;

namespace MineNix
{
	/// <summary>
	/// The gate's events as .NET events; _IGateEvents_EventProvider connects them to the component.
	/// </summary>
	[ComEventInterface(typeof(_IGateEvents), typeof(_IGateEvents_EventProvider))]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ComVisible(false)]
	public interface _IGateEvents_Event
	{
		event _IGateEvents_OnRenvadorGetEventHandler OnRenvadorGet;

		event _IGateEvents_OnRenvadorResultEventHandler OnRenvadorResult;
	}
}
