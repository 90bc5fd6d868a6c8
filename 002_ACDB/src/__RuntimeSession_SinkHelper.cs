/*
 * Sink object that the event provider advises on the COM connection point; a BatchAvailable call
 * from COM is forwarded to the one stored delegate, if it is set.
 */
using System.Runtime.InteropServices;

namespace ACDB
{
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class __RuntimeSession_SinkHelper : __RuntimeSession
	{
		public __RuntimeSession_BatchAvailableEventHandler m_BatchAvailableDelegate;

		/// <summary>
		/// Cookie written by Advise and passed back to Unadvise when this sink is removed.
		/// </summary>
		public int m_dwCookie;

        public void BatchAvailable()
        {
            if (m_BatchAvailableDelegate != null)
				m_BatchAvailableDelegate();
        }

        internal __RuntimeSession_SinkHelper()
		{
			m_dwCookie = 0;
			m_BatchAvailableDelegate = null;
		}
	}
}
