/*
 * Parameterless handler type for OnRenvadorResult; ComVisible(false) hides it from COM.
 */
using System.Runtime.InteropServices;

namespace MineNix
{
	[ComVisible(false)]
	public delegate void _IGateEvents_OnRenvadorResultEventHandler();
}
