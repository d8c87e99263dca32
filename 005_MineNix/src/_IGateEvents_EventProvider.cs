/*
 * Exposes two .NET events backed by the COM connection point of the object passed to the
 * constructor. The first handler added to either event looks up the connection point through Init.
 * Each handler gets its own sink helper, which is advised on the connection point and kept with
 * its cookie in a list that both events share. Removing a handler unadvises its helper. When the
 * list held just one helper, removal also releases the connection point and clears the list, so
 * the next add starts over. All add and remove accessors lock on the instance.
 */
namespace MineNix
{
    using System;
    using System.Collections;

    /// <summary>
    ///Event Source Wrapper Class
    /// </summary>
    internal sealed partial class _IGateEvents_EventProvider : _IGateEvents_Event, IDisposable
    {
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds sink helpers for both events; null before the first add and again after the last
        /// helper is removed.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means not connected; the add accessors test this to decide whether Init must run.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        ///      Init() -- Init our connection.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            Guid tempGuid = new Guid(0x3977c761, (ushort)0xbffe, (ushort)0x4d2d, (byte)0xa5, (byte)0xc9, (byte)0xc6, (byte)0xa1, (byte)0xa7, (byte)0x95, (byte)0x25, (byte)0xe6);
            // Asks the container for the connection point of the outgoing interface named by
            // tempGuid.
            m_ConnectionPointContainer.FindConnectionPoint(ref tempGuid, out tempConnectionPoint);
            m_ConnectionPoint = ((System.Runtime.InteropServices.ComTypes.IConnectionPoint)(tempConnectionPoint));
            // A fresh list is created on each Init, which only runs while m_ConnectionPoint is
            // null.
            m_aEventSinkHelpers = new ArrayList();
        }
        
        /// <summary>
        ///  Event Wrapper Class -- Advises the connectionpoint and add ourself to a list of 
        ///  Eventsink helpers.
        /// </summary>
        public  event _IGateEvents_OnRenvadorGetEventHandler OnRenvadorGet
        {
            add
            {
                // Locking the instance serializes subscriptions to both events, since they share
                // the list and connection point.
                lock (this)
                {
                    if ((m_ConnectionPoint == null))
                    {
                        Init();
                    }
                    _IGateEvents_SinkHelper tempSinkHelper;
                    tempSinkHelper = new _IGateEvents_SinkHelper();
                    int tempInt = 0;
                    // Advise returns a cookie that Unadvise needs later, so it is stored on the
                    // helper.
                    this.m_ConnectionPoint.Advise(tempSinkHelper, out tempInt);
                    tempSinkHelper.m_dwCookie = tempInt;
                    tempSinkHelper.m_OnRenvadorGetDelegate = value;
                    this.m_aEventSinkHelpers.Add(tempSinkHelper);
                }
            }
            remove
            {
                lock (this)
                {
                    // With no list there is nothing to remove, so removing an unknown or already
                    // removed handler does nothing.
                    if ((m_aEventSinkHelpers != null))
                    {
                        int tempCount;
                        // The count covers helpers of both events, not just this one.
                        tempCount = m_aEventSinkHelpers.Count;
                        int tempCounter;
                        for (tempCounter = 0; (tempCounter < tempCount); tempCounter = (tempCounter + 1))
                        {
                            _IGateEvents_SinkHelper tempSinkHelper;
                            tempSinkHelper = ((_IGateEvents_SinkHelper)(m_aEventSinkHelpers[tempCounter]));
                            // Helpers created for the other event leave this delegate null and are
                            // skipped. Only the first match is removed, so a handler added twice
                            // needs two removes.
                            if (((tempSinkHelper.m_OnRenvadorGetDelegate != null) 
                                        && tempSinkHelper.m_OnRenvadorGetDelegate.Equals(value)))
                            {
                                // The loop breaks right after RemoveAt, so the shifted indexes are
                                // never read.
                                m_aEventSinkHelpers.RemoveAt(tempCounter);
                                m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                                // With one handler on each event, tempCount is 2 and the
                                // connection point stays open; removing the remaining handler sees
                                // tempCount 1 and releases it.
                                if ((tempCount > 1))
                                {
                                    break;
                                }
                                // Releasing and clearing both fields makes the next add call Init
                                // again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        
        /// <summary>
        ///  Event Wrapper Class -- Advises the connectionpoint and add ourself to a list of 
        ///  Eventsink helpers.
        /// </summary>
        public  event _IGateEvents_OnRenvadorResultEventHandler OnRenvadorResult
        {
            add
            {
                lock (this)
                {
                    if ((m_ConnectionPoint == null))
                    {
                        Init();
                    }
                    _IGateEvents_SinkHelper tempSinkHelper;
                    tempSinkHelper = new _IGateEvents_SinkHelper();
                    int tempInt = 0;
                    this.m_ConnectionPoint.Advise(tempSinkHelper, out tempInt);
                    tempSinkHelper.m_dwCookie = tempInt;
                    tempSinkHelper.m_OnRenvadorResultDelegate = value;
                    this.m_aEventSinkHelpers.Add(tempSinkHelper);
                }
            }
            remove
            {
                lock (this)
                {
                    if ((m_aEventSinkHelpers != null))
                    {
                        int tempCount;
                        tempCount = m_aEventSinkHelpers.Count;
                        int tempCounter;
                        for (tempCounter = 0; (tempCounter < tempCount); tempCounter = (tempCounter + 1))
                        {
                            _IGateEvents_SinkHelper tempSinkHelper;
                            tempSinkHelper = ((_IGateEvents_SinkHelper)(m_aEventSinkHelpers[tempCounter]));
                            // Same matching as OnRenvadorGet, on the result delegate; helpers made
                            // for the other event are skipped.
                            if (((tempSinkHelper.m_OnRenvadorResultDelegate != null) 
                                        && tempSinkHelper.m_OnRenvadorResultDelegate.Equals(value)))
                            {
                                m_aEventSinkHelpers.RemoveAt(tempCounter);
                                m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                                // The count includes helpers from both events, so the connection
                                // point is released only when this was the last helper of either
                                // kind.
                                if ((tempCount > 1))
                                {
                                    break;
                                }
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                                break;
                            }
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// The cast to IConnectionPointContainer throws if poParent does not support that
        /// interface.
        /// </summary>
        public _IGateEvents_EventProvider(System.Object poParent)
        {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(poParent));
        }
        
        public void Dispose()
        {
            Finalize();
            // Once cleanup has run, this tells the garbage collector not to call the finalizer for
            // this instance.
            System.GC.SuppressFinalize(this);
        }
    }
}
