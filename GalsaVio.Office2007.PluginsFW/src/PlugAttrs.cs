/*
 * Declares four attributes for plugin classes; each stores the one value given to its constructor
 * and exposes it through a read-only property, with no other logic.
 */
using System;

namespace GalsaVio.Office2007.PluginsFW
{
	/// <summary>
	/// May be applied several times to one class, one per host name, and subclasses inherit it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
	public class LoadInAttribute : Attribute
	{
		private string hostName;

		public LoadInAttribute(string HostName)
		{
			hostName = HostName;
		}

		public string HostName
		{
			get
			{
				return hostName;
			}
		}
	}

	/// <summary>
	/// Allowed once per class and not inherited, so a subclass does not take its base class's name.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
	public class PlugNameAttribute : Attribute
	{
		private string name;

		public PlugNameAttribute(string Name)
		{
			name = Name;
		}

		public string Name
		{
			get
			{
				return name;
			}
		}
	}

	/// <summary>
	/// An Outlook plugin with this set to true gets its button in every opened item's inspector.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class ShowInInspectorAttribute : Attribute
	{
		private bool value;

		public ShowInInspectorAttribute(bool Value)
		{
			value = Value;
		}

		public bool Value
		{
			get
			{
				return value;
			}
		}
	}

	/// <summary>
	/// Allowed once per class; subclasses inherit it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class PlugDescrAttribute : Attribute
	{
		private string text;

		public PlugDescrAttribute(string Text)
		{
			text = Text;
		}

		public string Text
		{
			get
			{
				return text;
			}
		}
	}
}
