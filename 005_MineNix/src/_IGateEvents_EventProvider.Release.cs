/*
 * Unadvises every event sink from the component's connection point and releases that point, under
 * a lock on the provider.
 */
namespace MineNix
{
    using System.Runtime.InteropServices;

    internal sealed partial class _IGateEvents_EventProvider
    {
        /// <summary>
        /// What Dispose runs: unadvises every sink and lets the connection point go.
        /// </summary>
        private new void Finalize()
        {
            lock (this)
            {
                // A second call finds the point already released and does nothing.
                if (m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (_IGateEvents_SinkHelper sink in m_aEventSinkHelpers)
                {
                    m_ConnectionPoint.Unadvise(sink.m_dwCookie);
                }
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                // Dropping both references marks the provider as released for later calls.
                m_aEventSinkHelpers = null;
            }
        }
    }
}
