/*
 * Pairs a display name with a plugin object; ToString returns the name, and as a
 * MarshalByRefObject it crosses domains by reference.
 */
using System;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Plugin provides information about the plugin
	/// </summary>
	public class Plugin:MarshalByRefObject
	{
		private string name;
		private object instance=null;
		public Plugin(string name, object instance)
		{
			this.name = name;
			this.instance = instance;
		}

		public override string ToString()
		{
			return name;
		}
		public string Name
		{
			get
			{
				return name;
			}
		}
		public object Instance
		{
			get
			{
				return instance;
			}
		}
	}
}
