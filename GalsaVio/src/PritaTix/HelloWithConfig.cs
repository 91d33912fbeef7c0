#region Using directives
using System;
using Microsoft.Office.Core;

using GalsaVio.Office2003;

#endregion Using directives

//-------------------------------
//   configurable Hello World
//-------------------------------

namespace PritaTix {

  /// <summary>demonstrate configuration of plugin</summary>
  [LoadIn("Excel")][LoadIn("Outlook")][LoadIn("Word")]
  
  [PlugDescr("Using plugin in some programs")]
  [PlugName("Hello, Any Programs")]
  public class HelloWrd : OfficePlugin {

    private string Text = "Sample Hello plugin";
    private HelloPluginConfig cfg = new HelloPluginConfig();	
			
    // --- plugin lifecycle
    public override void InitializePlugin(object App, CommandBarControl Menu) {
      // The base call has to come first, since Menu_Item and ConfigFileName are read by the
      // restore and save that follow.
      base.InitializePlugin(App, Menu);

      // no main app - should be config plugin
      if (App != null)  // maybe ok
        RestoreCfg();
      else      
        // maybe creation
        SaveCfg();
    }
    
    /// <summary>Plugin action in main program</summary>
    public override void DoAction() {
      ShowMsg("We are in " + appName, Text, MsoButtonSetType.msoButtonSetOK, MsoIconType.msoIconTip);
    } // DoAction
    
    #region Configuration
    //--- configuration
    private void RestoreCfg() {
      try {
        cfg = (HelloPluginConfig) cfg.RestoreFrom(ConfigFileName);
      }
      catch { }   // first run, config not exists
      
      try {
        // A null result from the restore, or a failed read that leaves cfg unchanged, lands here;
        // a new object is filled from the current caption and text so later saves write something
        // meaningful.
        if (cfg == null) {  // not exists
          cfg = new HelloPluginConfig();	
          cfg.Caption = Menu_Item.Caption;
          cfg.Text = Text;
        }
        else {
          // A config read back from file replaces the in-code defaults, so the balloon text and
          // menu caption follow the saved values rather than the field initialisers; empty
          // values count as unset and are filled from the current ones, as in Config's setter.
          if ((cfg.Text != null) & (cfg.Text != ""))
            Text = cfg.Text;
          else
            cfg.Text = Text;
          if ((cfg.Caption != null) & (cfg.Caption != ""))
            Menu_Item.Caption = cfg.Caption;
          else
            cfg.Caption = Menu_Item.Caption;
        }
      }
      catch (Exception e){  // fail second time reading
        ShowMsg(e.Message + "\n" + e.StackTrace, this.Name);
      }
      
    }  // RestoreCfg
    
    private void SaveCfg() {
      cfg.SaveTo(ConfigFileName);
    } // SaveCfg

    public override object Config {
        get { return cfg; }
        set {
            // A null assignment is ignored: the previous config, menu caption and text stay as
            // they were.
            if (value != null) {
              cfg = (HelloPluginConfig) value;
              
              // Non-short-circuit & evaluates both sides, but comparing null with "" is still
              // legal, so a null caption falls to the else branch without error.
              if ((cfg.Caption != null) & (cfg.Caption != ""))
                Menu_Item.Caption = cfg.Caption;
              else
                cfg.Caption = Menu_Item.Caption;
                   
              if ((cfg.Text != null) & (cfg.Text != ""))
                Text = cfg.Text;
              else
                cfg.Text = Text;  
                
              // Every assignment that passes a non-null value is written straight to the file,
              // even when nothing changed.
              SaveCfg();
            }                  
        }
    } // Config
    #endregion Configuration

  } // class HelloWrd
  
  // configuration for Hello
  [Serializable]
  public class HelloPluginConfig :  GalsaVio.Office2003.Config {
  
    public HelloPluginConfig() { }
    
    // properties  ==============================
    private string caption = "";
 
    /// <summary>text od plugin label in menu</summary>
    [System.Xml.Serialization.XmlAttribute("caption")]
		[System.ComponentModel.Description("Text of plugin label in menu")]
    public string Caption {
      get { return caption;}
      set { caption = value;}
		}
    
    private string text = "";
 
    /// <summary>text in ballon</summary>
    [System.Xml.Serialization.XmlAttribute("text")]
		[System.ComponentModel.Description("Text in balloon")]
    public string Text {
      get { return text;}
      set { text = value;}
		}
		    
  } // class HelloPluginConfig
  
  
} // namespace PritaTix
