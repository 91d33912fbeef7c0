/*
 * Holds the settings that control where plugins are found, how they are loaded and where their
 * buttons are placed. It is an XML-serializable Config subclass, so it is saved with SaveTo and
 * read back through RestoreFrom. Each property only stores and returns its field. The XmlElement
 * and XmlAttribute names define the file format.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.ComponentModel.Design;
using GalsaVio.Globalization;
using System.Collections.Generic;

namespace GalsaVio.Office2007.PluginsFW
{
	public class PlugDispConfig:Config
	{
		string[] pluginPath;
		string[] baseTypes=null;
		string[] runInApps;
		bool loadLocally;
		bool loadDeep;
		string[] srcExtensions;
		string genericDllPrefix;
		PlugsPlace deployPlugins;

		/// <summary>
		/// Because XmlElement is applied to an array, each folder becomes its own repeated path
		/// element with no wrapping element, and the same holds for the other array properties.
		/// </summary>
		[Description("Folders with plugins"), XmlElement("path")]
		public string[] PathWithPlugins
		{
			get { return pluginPath; }
			set { pluginPath = value; }
		}

		[Description("Base types for plugins in sources"), XmlElement("type")]
		public string[] BaseTypes
		{
			get { return baseTypes; }
			set { baseTypes = value; }
		}

		/// <summary>
		/// Serialized as an attribute whose value is true or false, not as a child element.
		/// </summary>
		[Description("Load plugins in current Domain"), XmlAttribute("locally")]
		public bool LoadLocally
		{
			get { return loadLocally; }
			set { loadLocally = value; }
		}
		[Description("List of apps where run in"), XmlElement("runIn")]
		public string[] RunInApps
		{
			get { return runInApps; }
			set { runInApps = value; }
		}

		[Description("Load plugins from nested subdirs"), XmlAttribute("deep")]
		public bool LoadDeep
		{
			get { return loadDeep; }
			set { loadDeep = value; }
		}

		[XmlElement("srcmask"), Description("Masks of sources for compiling and loading")]
		public string[] SrcExtensions
		{
			get { return srcExtensions; }
			set { srcExtensions = value; }
		}

		[XmlElement("prefix"), Description("String added to assembly filenames while compiling source")]
		public string GenericDllPrefix
		{
			get { return genericDllPrefix; }
			set { genericDllPrefix = value; }
		}

		/// <summary>
		/// Written as the enum member's name in the deployIn attribute.
		/// </summary>
		[Description("Control for Deploying of plugins buttons"), XmlAttribute("deployIn")]
		public PlugsPlace DeployPluginsIn
		{
			get { return deployPlugins; }
			set { deployPlugins = value; }
		}
	}
}
