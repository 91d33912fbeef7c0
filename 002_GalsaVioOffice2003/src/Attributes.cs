using System;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Указывает для какого хоста пишется плагин
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
	public class LoadInAttribute:Attribute
	{
		private string hostName;
		/// <summary>
		/// The value is stored as given; null and empty host names are accepted without checks.
		/// </summary>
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
	/// Название плагина из скрипта.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
	public class PlugNameAttribute:Attribute
	{
		private string name;
		/// <summary>
		/// Only one name is allowed per class and it is not inherited, so a subclass must declare
		/// its own or fall back to the default name.
		/// </summary>
		public PlugNameAttribute(string Name)
		{
			this.name=Name;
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
	/// Описание плагина из скрипта.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public class PlugDescrAttribute:Attribute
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
