/*
 * Per-plugin settings holding the menu caption, stored as the XML attribute "caption"; the
 * parameterless constructor lets XmlSerializer create it on restore.
 */
using System.Xml.Serialization;
using System.ComponentModel;

namespace GalsaVio.Office2003
{
	[System.Serializable]
	public class OfficePluginConfig:Config
	{
		private string caption="";
		/// <summary>
		/// Constructor needed for restore
		/// </summary>
		public OfficePluginConfig()
		{

		}
		[System.Xml.Serialization.XmlAttribute("caption")]
		[Description("Text of plugin label in menu")]
		public string Caption
		{
			get
			{
				return caption;
			}
			set
			{
				caption = value;
			}
		}
	}
}
