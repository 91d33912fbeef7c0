/*
 * Adds a caption setting to the plugin configuration, written to and read from XML as the
 * attribute "caption".
 */
using GalsaVio.Globalization;
using System.ComponentModel;
using System.Drawing.Design;
using System.Xml.Serialization;
namespace GalsaVio.Office2007.PluginsFW
{
	[System.Serializable]
	public class OfficePluginConfig : Config
    {
    	/// <summary>
    	/// Starts empty, so a deserialized config without the attribute keeps an empty caption
    	/// rather than null.
    	/// </summary>
    	private string caption="";
		[System.Xml.Serialization.XmlAttribute("caption")]
		[Description("Text of plugin label in menu")]
		public string Caption
		{
			get { return caption; }
			set { caption = value; }
		}
	}
}
