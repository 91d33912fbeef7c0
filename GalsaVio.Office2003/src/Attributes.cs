/*
 * Declares class-level attributes through which a plugin names its host, its own name and
 * description, a shortcut key and a context menu length. KbdKey parses a shortcut string into
 * modifier flags and one key, and OfficePlugin's constructor reads PlugNameAttribute and
 * PlugDescrAttribute from the plugin's type.
 */
using System;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Указывает для какого хоста пишется плагин
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
	public class LoadInAttribute:Attribute
	{
		/// <summary>
		/// Holds one host name per attribute; because AllowMultiple is set, a class targets several
		/// hosts by repeating the attribute.
		/// </summary>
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
	/// Название плагина из скрипта.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
	public class PlugNameAttribute:Attribute
	{
		/// <summary>
		/// Inherited is false, so a subclass without its own PlugName does not get its parent's,
		/// and OfficePlugin falls back to its default name.
		/// </summary>
		private string name;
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
	[AttributeUsageAttribute(AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
	public sealed class ShortKeyAttribute : System.Attribute
	{
		private string text;
		private KbdKey value;
		/// <summary>
		/// The text is parsed once, here, and Value keeps the parsed KbdKey beside the raw text.
		/// </summary>
		public ShortKeyAttribute(string text)
		{
			this.text = text;
			this.value = new KbdKey(text);
		}

		 public string Text { get { return text; } }
		 public KbdKey Value { get { return value; } }
	}

	[AttributeUsageAttribute(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public sealed class ContextMenuAttribute : System.Attribute
	{
		private int maxlen = 1;
		public ContextMenuAttribute(int maxLen)
		{
			this.maxlen = maxLen;
		}
		public int MaxLen { get { return maxlen; } }
	}

	public class KbdKey
	{
		private bool shift = false;
		private bool ctrl = false;
		private bool alt = false;
		private string key = "";

		public KbdKey(string text)
		{
			// '+', '^' and '%' anywhere in the text mark Shift, Ctrl and Alt, so none of them can
			// itself be the key.
			shift = (text.IndexOf("+") != -1) ? true : false;
			ctrl = (text.IndexOf("^") != -1) ? true : false;
			alt = (text.IndexOf("%") != -1) ? true : false;
			key = text.Replace("+", "").Replace("^", "").Replace("%", "");
			System.Text.RegularExpressions.Regex rx = new System.Text.RegularExpressions.Regex(@"[^{}]{1}|\{\w*\}", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
			// After the markers are stripped, the first match is kept: one character that is not a
			// brace, or a braced word. "^+S" gives Ctrl, Shift and "S". "%{F5}" gives Alt and
			// "{F5}", because '{' fails the first branch and the second branch takes the whole
			// group. An empty remainder gives "".
			key = (rx.IsMatch(key)) ? rx.Matches(key)[0].ToString() : "";
		}
		public bool Shift { get { return shift; } }
		public bool Ctrl { get { return ctrl; } }
		public bool Alt { get { return alt; } }
		public string Key { get { return key; } }
	}
}
