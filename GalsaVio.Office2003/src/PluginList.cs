/*
 * Collects plugin objects found by reflection into a list that can be enumerated, and since the
 * list and its enumerator derive from MarshalByRefObject they are used by reference across
 * application domains. AddAllFromType is the loading path: DeepInherit checks the type's ancestry,
 * TestAttribs filters by host, then an instance is created and stored under the type's short name.
 * Add and Merge append without duplicate checks.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Windows.Forms;

namespace GalsaVio.Office2003
{
	public class PluginList : MarshalByRefObject, IEnumerable
	{
		public ArrayList _plugins = new ArrayList();
		private Exception err = null;
		private ArrayList errors = new ArrayList();

		public PluginList()
		{
		}
		public ArrayList Plugins
		{
			get { return _plugins;}
		}
		#region IEnumerable Members

		public IEnumerator GetEnumerator()
		{
			// Each call returns a fresh enumerator that reads _plugins by index at each step
			// rather than a copy.
			return new PluginListEnumerator(this);
		}

	
		#endregion
		public class PluginListEnumerator : MarshalByRefObject , IEnumerator
		{
			PluginList pluginList;
			int currentItem = -1;
			public PluginListEnumerator(PluginList pluginList)
			{
				this.pluginList = pluginList;
			}
			#region IEnumerator Members

			public void Reset()
			{
				currentItem = -1;
			}

			public bool MoveNext()
			{
				currentItem ++;
				// The index starts at -1, so with two plugins the calls return true, true, then
				// false once the index reaches 2.
				if(currentItem == pluginList._plugins.Count)
				{
					return false;
				}
				return true;
			}

			public object Current
			{
				get {return pluginList._plugins[currentItem];}
			}

			#endregion
		}
		public void Add(Plugin plugin)
		{
			_plugins.Add(plugin);
		}

		public void Merge(PluginList pluginList)
		{
			foreach(Plugin plugin in pluginList.Plugins)
				_plugins.Add(plugin);
		}


		public void AddAllFromType(Type type, string PluginClassName, string ApplicationName)
		{
			//does this plugin inherit from the plugin class?
			//if yes:
			if(DeepInherit(type,PluginClassName))
			{
				if(TestAttribs(type, "LoadIn", ApplicationName))
				{
					//create an object from it's type
					object classObj;
					try
					{
						classObj = Activator.CreateInstance(type);
					}
						//if an error occures - show errormessage 
					catch(Exception e)
					{
						MessageBox.Show(e.Message ,"Loading OfficePlugins error ("+type.FullName+")", MessageBoxButtons.OK,MessageBoxIcon.Error);
						// Only this type is skipped; nothing is added for it.
						return;
					}
					//and add it to the arraylist in the instance
					_plugins.Add(new Plugin(type.Name,classObj));
				}					
			}
		}

		public bool DeepInherit(Type T , string ParentName)
		{
			bool isPlugin = false;
			Type typeHandle = T;

			try
			{
				for(;typeHandle.BaseType != null; )
				{
					// The given type is compared first, then each ancestor, while a base type
					// exists.
					if(typeHandle.FullName == ParentName)
					{
						isPlugin = true;
						break;
					}
					typeHandle = typeHandle.BaseType;
				}
			}
			catch
			{
			}
			return isPlugin;
		}

		public bool TestAttribs(Type type, string AttrName, string AppName)
		{
			LoadInAttribute[] attrs = (LoadInAttribute[]) Attribute.GetCustomAttributes(type, typeof(LoadInAttribute));
			// A type without any LoadIn attribute loads in every host.
			if( attrs.Length == 0 ) return true;

			foreach( LoadInAttribute attr in attrs)
			{
				// This is a substring match: HostName "Calc" accepts AppName "MyCalc", since
				// IndexOf returns 2.
				if(AppName.IndexOf(attr.HostName) != -1)
					return true;
			}
			return false;
		}

		public int Count { get { return Plugins.Count;}}
		public Exception LastError { get { return err;}}
		public ArrayList Errors { get { return errors; }}
	}
}
