/*
 * Remoting lease sponsor that renews each lease it is asked about by five minutes.
 */
using System;
using System.Runtime.Remoting.Lifetime;

namespace GalsaVio.Office2007.PluginsFW
{
	class MySponsor : MarshalByRefObject, ISponsor
	{
		public TimeSpan Renewal(ILease lease)
		{
			return TimeSpan.FromMinutes(5);
		}
	}
}
