/*
 * Demo plugin for Word, Excel and Outlook that shows a localized greeting and keeps its menu
 * caption and message text in a config object. Initialization either restores that config from its
 * file or writes it out. The Config property lets the caller replace it, syncing the values both
 * ways and saving.
 */
using System;
using System.Diagnostics;
using Microsoft.Office.Core;

using GalsaVio.Office2007.PluginsFW;

namespace GalsaVio.Office2007.Plugins.Demo 
{
	[PlugName("Hello, Any Programs")]
	[PlugDescr("Using plugin in some programs")]
	[LoadIn("Word")][LoadIn("Excel")][LoadIn("Outlook")]
	public class HelloAny : OfficePlugin
	{
		private string Text = "Sample Hello plugin";
		
		public override void InitializePlugin(object App, CommandBarControl Menu, Intl intl)
		{
			base.InitializePlugin(App, Menu, intl);
			// With a host application the stored config is loaded; without one the current
			// defaults are written to the config file.
			if( App != null ) RestoreCfg(); else SaveCfg();
		}
		
		public override void DoAction()
		{
			GalsaVio.Globalization.Globalizer g = GalsaVio.Globalization.Globalizer.GetInstance(System.Globalization.CultureInfo.CurrentCulture.LCID, MuiFileName);
			ShowMsg(g["Msg"] + " " + appName, g["Text"], MsoButtonSetType.msoButtonSetOK, MsoIconType.msoIconTip);
		}

		#region Config
		HelloPluginConfig cfg = new HelloPluginConfig();

		private void RestoreCfg()
		{
			try
			{
				// A restore failure is ignored and leaves the previous cfg in place, so a fresh
				// instance with empty strings gets both fields filled from the current caption and
				// text below.
				cfg = (HelloPluginConfig)cfg.RestoreFrom(ConfigFileName);
			}
			catch
			{ }
			try
			{
				if (cfg == null)
				{
					cfg = new HelloPluginConfig();
					//сохраняем в cfg исходные данные
					cfg.Caption = Menu_Item.Caption;
					cfg.Text = Text;
				}
				else
				{
					if (String.IsNullOrEmpty(cfg.LocalsFileName)) cfg.LocalsFileName = MuiFileName;
					//Устанавливаем наши значения из cfg; empty values count as unset and are filled
					// from the current text and caption, as the Config setter does.
					if (!String.IsNullOrEmpty(cfg.Text)) Text = cfg.Text;
					else cfg.Text = Text;
					if (!String.IsNullOrEmpty(cfg.Caption)) Menu_Item.Caption = cfg.Caption;
					else cfg.Caption = Menu_Item.Caption;
				}
			}
			catch (Exception ex)
			{ ShowMsg( String.Format("{0}\n{1}", ex.Message, ex.StackTrace), Name); }
		}

		private void SaveCfg()
		{
			cfg.SaveTo(ConfigFileName);
		}

		public override object Config
		{
			get
			{
				return cfg;
			}
			set
			{
				// A null value is ignored; an accepted one is written to the config file at once.
				if (value != null)
				{
					cfg = (HelloPluginConfig)value;
					if (!String.IsNullOrEmpty(cfg.Caption)) Menu_Item.Caption = cfg.Caption;
					else cfg.Caption = Menu_Item.Caption;
					if (!String.IsNullOrEmpty(cfg.Text)) Text = cfg.Text;
					else cfg.Text = Text;
					SaveCfg();
				}
			}
		}
		#endregion Config
		
	}
}
