/*
 * Bridges COM connection-point events from a runtime session to .NET BatchAvailable handlers. Each
 * added handler gets its own sink advised on a connection point that is looked up lazily on the
 * first add. Removing the last handler, or disposing, unadvises and releases the connection point,
 * so a later add starts over. A lock on the instance serializes all access to this shared state.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Threading;

namespace ACDB
{
	
	internal sealed partial class __RuntimeSession_EventProvider : __RuntimeSession_Event, IDisposable
	{
		private IConnectionPointContainer m_ConnectionPointContainer;

		/// <summary>
		/// One sink per added handler; null before the first add and after the last removal.
		/// </summary>
		private ArrayList m_aEventSinkHelpers;

		private IConnectionPoint m_ConnectionPoint;

		private void Init()
		{
			// Looked up by the GUID of the __RuntimeSession interface that the sink helpers
			// implement.
			Guid riid = typeof(__RuntimeSession).GUID;
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out m_ConnectionPoint);
			m_aEventSinkHelpers = new ArrayList();
		}

		public void add_BatchAvailable(__RuntimeSession_BatchAvailableEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__RuntimeSession_SinkHelper sinkHelper = new __RuntimeSession_SinkHelper();
				// Advise writes the sink's cookie, which Unadvise needs later; until the delegate
				// is set on the next line, the sink ignores events.
				m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
				sinkHelper.m_BatchAvailableDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_BatchAvailable(__RuntimeSession_BatchAvailableEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__RuntimeSession_SinkHelper sinkHelper = (__RuntimeSession_SinkHelper)m_aEventSinkHelpers[index];
							// Only the first matching sink is removed, so a handler added twice
							// needs two removals.
							if (sinkHelper.m_BatchAvailableDelegate != null && sinkHelper.m_BatchAvailableDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								// count was read before RemoveAt: with two handlers, the first
								// removal keeps the connection and the second releases it.
								if (count <= 1)
								{
									Marshal.ReleaseComObject(m_ConnectionPoint);
									m_ConnectionPoint = null;
									m_aEventSinkHelpers = null;
								}
								return;
							}
							index++;
						}
						while (index < count);
					}
					return;
				}
				return;
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public __RuntimeSession_EventProvider(object pContainer)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)pContainer;
		}

		/// <summary>
		/// A second call does nothing, because Finalize finds m_ConnectionPoint null.
		/// </summary>
		public void Dispose()
		{
			Finalize();
			GC.SuppressFinalize(this);
		}
	}

	internal sealed partial class __RuntimeSession_EventProvider
	{
		event __RuntimeSession_BatchAvailableEventHandler __RuntimeSession_Event.BatchAvailable
		{
			add { add_BatchAvailable(value); }
			remove { remove_BatchAvailable(value); }
		}

		/// <summary>
		/// Unadvises every sink still connected and releases the connection point.
		/// </summary>
		public void Finalize()
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint != null)
				{
					foreach (__RuntimeSession_SinkHelper sink in m_aEventSinkHelpers)
					{
						m_ConnectionPoint.Unadvise(sink.m_dwCookie);
					}
					Marshal.ReleaseComObject(m_ConnectionPoint);
					m_ConnectionPoint = null;
					m_aEventSinkHelpers = null;
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
	}
}
