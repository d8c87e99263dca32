/*
 * Receives calls on _IGateEvents and forwards each one to the matching public delegate field,
 * doing nothing when that field is null. The internal constructor starts the cookie at zero with
 * no delegates, and whoever sets up the sink fills these fields.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace MineNix
{
	[ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
	public sealed class _IGateEvents_SinkHelper : _IGateEvents
	{
		public int m_dwCookie;

		public _IGateEvents_OnRenvadorGetEventHandler m_OnRenvadorGetDelegate;

		public _IGateEvents_OnRenvadorResultEventHandler m_OnRenvadorResultDelegate;

		public void OnRenvadorGet()
		{
			if (this.m_OnRenvadorGetDelegate != null)
			{
				this.m_OnRenvadorGetDelegate();
			}
		}

		public void OnRenvadorResult()
		{
			if (this.m_OnRenvadorResultDelegate != null)
			{
				this.m_OnRenvadorResultDelegate();
			}
		}

		internal _IGateEvents_SinkHelper()
		{
			this.m_dwCookie = 0;
			this.m_OnRenvadorGetDelegate = null;
			this.m_OnRenvadorResultDelegate = null;
		}
	}
}
