using System.Runtime.InteropServices;

namespace MineNix
{
	/// <summary>
	/// The component's coclass interface: IGate with the gate's events; New Gate makes a GateClass.
	/// </summary>
	[ComImport]
	[Guid("5B777C4B-5826-4B6E-A1CC-3325AF37E404")]
	[CoClass(typeof(GateClass))]
	public interface Gate : IGate, _IGateEvents_Event
	{
	}
}
