/*
 * Serializable settings for the hello plugin, holding the menu caption and the balloon text as XML
 * attributes.
 */
using System.Xml.Serialization;
using System.ComponentModel;
using System.Drawing.Design;

using GalsaVio.Office2007.PluginsFW;

namespace GalsaVio.Office2007.Plugins.Demo
{
	[System.Serializable]
	public class HelloPluginConfig : Config
	{
		[XmlAttribute("caption"), Description("Text of plugin label in menu")]
		public string Caption
		{
			get { return caption; }
			set { caption = value; }
		}

		[XmlAttribute("text"), Description("Text in balloon")]
		public string Text
		{
			get { return text; }
			set { text = value; }
		}

		/// <summary>
		/// Both start empty, which the plugin treats as unset.
		/// </summary>
		string caption = "", text = "";
	}
}
