/*
 * Parameterless handler type for OnRenvadorGet; ComVisible(false) hides it from COM.
 */
using System.Runtime.InteropServices;

namespace MineNix
{
	[ComVisible(false)]
	public delegate void _IGateEvents_OnRenvadorGetEventHandler();
}
