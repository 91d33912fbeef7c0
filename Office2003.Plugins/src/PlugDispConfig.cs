/*
 * Holds the plugin loader settings, which are both XML-serialized under the root "cfg" and edited
 * in a property grid whose help text comes from the Description attributes. The array properties
 * become repeated elements named path, type and srcmask. Every property stores and returns its
 * field without validation, so arrays that were never set stay null.
 */
using System;
using System.Xml.Serialization;
using System.ComponentModel;

namespace GalsaVio.Office2003
{
  [Serializable]
  [System.Xml.Serialization.XmlRootAttribute("cfg")]
  public class PlugDispConfig : Config
  {
    /// <summary>
    /// XmlSerializer needs this public parameterless constructor to rebuild the object when
    /// reading.
    /// </summary>
    public PlugDispConfig(){}

    private string[] pluginPath;
    private bool loadLocally;
    private bool loadDeep;    
    private string[] srcExtensions;
    private string genericDllPrefix;
    private PlugsPlace deployPlugins;
	
    [Description("Folders with plugins")]
    [XmlElement("path")]
    public string[] PathWithPlugins{
      get {return pluginPath;}
      set {pluginPath = value;}
    }

    /// <summary>
    /// Useful for sources only becouse types MUST be defined
    /// in plugin's signatures. 
    /// </summary>
    string[] baseTypes = null;

    [Description("Base types for plugins in sources")]
    [XmlElement("type")]
    public string[] BaseTypes{
      get 
      {       
        return baseTypes;
      }
      set {baseTypes = value;}
    }


    /// <summary>
    /// An unnamed XmlAttribute or XmlElement takes the property's own name, so these values appear
    /// as LoadLocally, LoadDeep, GenericDllPrefix and DeployPluginsIn in the XML.
    /// </summary>
    [Description("Load plugins in current Domain")]
    [XmlAttribute()]
    public bool LoadLocally{
      get {return loadLocally;}
      set {loadLocally = value;}
    }

    [XmlAttribute()]
    [Description("Load plugins from nested subdirs")]
    public bool LoadDeep{
      get {return loadDeep;}
      set {loadDeep = value;}
    }

    [Description("Masks of sources for compiling and loading")]
    [XmlElement("srcmask")]
    public string[] SrcExtensions{
      get {return srcExtensions;}
      set {srcExtensions = value;}
    }

    [XmlElement()]
    [Description("String added to assembly filenames while compiling source")]  
    public string GenericDllPrefix{
      get {return genericDllPrefix;}
      set {genericDllPrefix = value;}
    }

    [Description("Control for Deploying of plugins buttons")]
    [XmlAttribute()]
    public PlugsPlace DeployPluginsIn
    {
      get {return deployPlugins;}
      set { deployPlugins = value; }
    }


  }

}
