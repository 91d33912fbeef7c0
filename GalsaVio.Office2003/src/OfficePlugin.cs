/*
 * Base class for plugins placed on an Office command bar, reachable from other domains as a
 * MarshalByRefObject. The constructor takes the name and description from attributes and builds a
 * tag from the name. InitializePlugin uses that tag to find or add a button and routes its Click
 * to OnOpenItem, which calls DoAction. ShowMsg uses the Office Assistant's balloon when it can and
 * otherwise a WinForms message box. Config keeps the button caption and the settings object in
 * step.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting.Lifetime;
using System.Windows.Forms;

namespace GalsaVio.Office2003
{
	public abstract class OfficePlugin:System.MarshalByRefObject
	{
		/// <summary>
		/// The host application, used only through late binding to read its Name and Assistant
		/// properties.
		/// </summary>
		protected object oApp = null;


		protected Microsoft.Office.Core.CommandBarControl oMenu = null;
		protected string appName=string.Empty;
		protected string sDescription = "Base-plugin";
		protected Microsoft.Office.Core.CommandBarButton Menu_Item=null;
		protected string sName = "Empty .net-Plugin";
		protected string myDir=string.Empty;

		private string aName=string.Empty;
		private string aDescription=string.Empty;
		/// <summary>
		/// Completed in the constructor to "!Button for &lt;Name&gt;!"; InitializePlugin uses it to
		/// find this plugin's button again instead of adding another.
		/// </summary>
		private string aTag="!Button for";

		private string mConfigName="";
		
		private OfficePluginConfig config=new OfficePluginConfig();

		public OfficePlugin()
		{
			try
			{
				// GetCustomAttribute returns null when the attribute is absent; the access then
				// throws, the catch leaves aName empty, and Name falls back to sName.
				aName = ((PlugNameAttribute)Attribute.GetCustomAttribute(this.GetType(),typeof(PlugNameAttribute))).Name;
			} catch {}
			// Name is virtual, so an override runs here before the derived constructor's body.
			// With PlugName("Clock") the tag becomes "!Button for Clock!".
			aTag+=" "+Name+"!";
			try
			{
				aDescription = ((PlugDescrAttribute)Attribute.GetCustomAttribute(this.GetType(),typeof(PlugDescrAttribute))).Text;
			} catch {}
		}
		public virtual string Name
		{
			get
			{
				return aName==string.Empty ? sName : aName;
			}
		}
		public string Description
		{
			get
			{
				return aDescription==string.Empty ? sDescription : aDescription;
			}
		}
		/// <summary>
		/// Returns the first control whose Tag equals TagString, or null.
		/// </summary>
		private Microsoft.Office.Core.CommandBarControl GetControlByTag(
			Microsoft.Office.Core.CommandBar Bar,string TagString)
		{
			foreach(Microsoft.Office.Core.CommandBarControl ctrl  in Bar.Controls)
				if(ctrl.Tag==TagString)
					return ctrl;
			return null;
		}
		private Microsoft.Office.Core.CommandBarControl GetControlByTag(Microsoft.Office.Core.CommandBarControls Ctrls, string TagString)
		{
			foreach(Microsoft.Office.Core.CommandBarControl ctrl  in Ctrls)
				if(ctrl.Tag==TagString)
					return ctrl;
			return null;
		}
		public Microsoft.Office.Core.CommandBarControl MenuItem
		{
			get
			{
				return Menu_Item;
			}
		}

		~OfficePlugin()
		{
		}

		/// <summary>
		/// Returning null gives the object an unlimited remoting lifetime, so no lease ends it
		/// while the host holds it.
		/// </summary>
		public override object InitializeLifetimeService()
		{
			ILease lease = (ILease)base.InitializeLifetimeService();
			if (lease.CurrentState == LeaseState.Initial)
			{
				lease.InitialLeaseTime = TimeSpan.FromDays(186);
				lease.SponsorshipTimeout = TimeSpan.FromMinutes(31);
				lease.RenewOnCallTime = TimeSpan.FromDays(93);
			}
			return null;      
		}

		/// <summary>
		/// Takes the host and the plugins control: the plugin's button is put into the control (one
		/// that carries its tag is reused). Null for both lets go of the host and the button, whose
		/// caption Config still reads when the plugin saves.
		/// </summary>
		public virtual void InitializePlugin(object App, Microsoft.Office.Core.CommandBarControl Menu)
		{
			oApp = App;
			oMenu = Menu;
			if (App == null || Menu == null)
			{
				if (Menu_Item != null)
					Menu_Item.Click -= new Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler(OnOpenItem);
				return;
			}
			// A late-bound call, because App is typed object; it works for any host that exposes a
			// Name property.
			appName = App.GetType().InvokeMember("Name",BindingFlags.GetProperty,null,App,null).ToString();
			// Menu must be a CommandBarPopup, or this cast throws.
			Microsoft.Office.Core.CommandBarControls ctrls = ((Microsoft.Office.Core.CommandBarPopup)Menu).Controls;
			Menu_Item = (Microsoft.Office.Core.CommandBarButton)GetControlByTag(ctrls,aTag);
			// A button found by tag is reused and only its caption, tag, tooltip and handler are
			// set again; otherwise a new temporary button (last argument true) is added.
			if (Menu_Item == null)
				// null, not Missing.Value, for what is left out: Missing does not cross into the
				// host's domain under Mono.
				Menu_Item = (Microsoft.Office.Core.CommandBarButton)ctrls.Add(
					Microsoft.Office.Core.MsoControlType.msoControlButton,null,null,null,true);
			Menu_Item.Caption = Name;
			Menu_Item.Tag = aTag;
			Menu_Item.TooltipText = Description;
			Menu_Item.Click += new Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler(OnOpenItem);
		}

		/// <summary>
		/// Empty hooks for subclasses; nothing in this class calls them.
		/// </summary>
		protected virtual void SaveConfig()
		{
		}

		protected virtual void RestoreConfig()
		{
		}

		/// <summary>
		/// Click handler; it leaves cancel unchanged and hands the work to DoAction.
		/// </summary>
		public virtual void OnOpenItem(Microsoft.Office.Core.CommandBarButton anItem, ref bool cancel)
		{
			DoAction();
		}
#region Property ConfigFileName - needs for save and restore plugin parameters
		public string ConfigFileName 
		{
			get 
			{
				if (mConfigName!="")
					return mConfigName;

				// "C:\Plugins" and "Clock" give "C:\Plugins\Clock.config"; with no directory set,
				// the result is the relative "Clock.config".
				return Path.Combine(LoadedFromDirectory,Name+".config");
			}
			set 
			{
				mConfigName = value;
			}
		}
#endregion
#region Property LoadedFromDirectory - needs to find plugins directory
		/// <summary>
		/// Set by Loader after loading, to the directory where the plugin's DLL or script was
		/// found.
		/// </summary>
		public string LoadedFromDirectory
		{
			get 
			{	
				return myDir;
			}
			set 
			{
				myDir = value;
			}
		}
#endregion
		
		/// <summary>
		/// Default action for subclasses to replace: a message naming the host, titled with the
		/// plugin's name.
		/// </summary>
		public virtual void DoAction()
		{
			ShowMsg("Called from "+appName,Name);
		}
#region Balloon extension for Office and Windows messageboxes
		/// <summary>
		/// Показывает напоминалку MSO
		/// </summary>
		/// <param name="text">
		/// Текст
		/// </param>
		public Microsoft.Office.Core.MsoBalloonButtonType ShowMsg(string text)
		{
			return ShowMsg(text,"",
				Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK,
				Microsoft.Office.Core.MsoIconType.msoIconAlertInfo  );
		}
		public Microsoft.Office.Core.MsoBalloonButtonType ShowMsg(string text, string caption)
		{
			return ShowMsg(text,caption,
				Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK,
				Microsoft.Office.Core.MsoIconType.msoIconAlertInfo );
		}

		public Microsoft.Office.Core.MsoBalloonButtonType ShowMsg(
			string text, string caption, Microsoft.Office.Core.MsoButtonSetType buttons)
		{
			return ShowMsg(text,caption,
				buttons, Microsoft.Office.Core.MsoIconType.msoIconAlertInfo);
		}

		/// <summary>
		/// Falls back to a WinForms message box when the host has no Assistant or it cannot be
		/// shown; the Assistant's visibility is restored afterwards. The result is the button
		/// pressed, or OK when the Assistant failed.
		/// </summary>
		public Microsoft.Office.Core.MsoBalloonButtonType ShowMsg(
			string text, string caption, 
			Microsoft.Office.Core.MsoButtonSetType buttons,
			Microsoft.Office.Core.MsoIconType icon)
		{
			Microsoft.Office.Core.Assistant assistant=null;
			bool visible=false;
			Microsoft.Office.Core.MsoBalloonButtonType result=Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonOK;
			try 
			{
				// Late bound, so a host without an Assistant property leaves assistant null and
				// gets the message box.
				assistant=(Microsoft.Office.Core.Assistant)oApp.GetType().InvokeMember("Assistant",BindingFlags.GetProperty,null,oApp,null);
			}
			catch (Exception){}
			if (assistant==null)
				result=forms2msoResult(MessageBox.Show(text,caption,mso2formsButtons(buttons),mso2formsIcon(icon),MessageBoxDefaultButton.Button1));
			else
				try
				{
					visible=assistant.Visible;
					assistant.Visible=true;
					// Visible is read back because setting it may not take effect; if the
					// Assistant stays hidden, the message box is used.
					if (assistant.Visible)
					{
						Microsoft.Office.Core.Balloon balloon=assistant.NewBalloon;
						balloon.Heading=caption;
						balloon.Text=text;
						balloon.Button=buttons;
						balloon.Icon=icon;
						// Modal mode makes Show wait for a button and return it.
						balloon.Mode=Microsoft.Office.Core.MsoModeType.msoModeModal;
						result=balloon.Show();
					}
					else
						result=forms2msoResult(MessageBox.Show(text,caption,mso2formsButtons(buttons),mso2formsIcon(icon),MessageBoxDefaultButton.Button1));
					assistant.Visible=visible;
				}
				catch (Exception e)
				{
					MessageBox.Show(e.ToString(),"Assistant");
					return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonOK;
				}
			return result;
		}
		/// <summary>
		/// Results with no balloon counterpart, OK among them, map to OK.
		/// </summary>
		private Microsoft.Office.Core.MsoBalloonButtonType forms2msoResult(DialogResult dr)
		{
			switch (dr)
			{
				case DialogResult.Cancel: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonCancel;
				case DialogResult.Yes: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonYes;
				case DialogResult.No: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonNo;
				case DialogResult.Abort: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonAbort;
				case DialogResult.Retry: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonRetry;
				case DialogResult.Ignore: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonIgnore;
				default: return Microsoft.Office.Core.MsoBalloonButtonType.msoBalloonButtonOK;
			}
		}
		private MessageBoxIcon mso2formsIcon(Microsoft.Office.Core.MsoIconType msoI)
		{
			switch (msoI)
			{
				case Microsoft.Office.Core.MsoIconType.msoIconAlert: return MessageBoxIcon.Warning;
				case Microsoft.Office.Core.MsoIconType.msoIconAlertCritical: return MessageBoxIcon.Error;
				case Microsoft.Office.Core.MsoIconType.msoIconAlertInfo: return MessageBoxIcon.Information;
				case Microsoft.Office.Core.MsoIconType.msoIconAlertQuery: return MessageBoxIcon.Question;
				case Microsoft.Office.Core.MsoIconType.msoIconAlertWarning: return MessageBoxIcon.Warning;
				case Microsoft.Office.Core.MsoIconType.msoIconNone: return MessageBoxIcon.None;
				case Microsoft.Office.Core.MsoIconType.msoIconTip: return MessageBoxIcon.Information;
				default: return MessageBoxIcon.None;
			}
		}
		/// <summary>
		/// Sets with no WinForms match are approximated; for example, Back/Close becomes
		/// Retry/Cancel. Unlisted sets give OK.
		/// </summary>
		private MessageBoxButtons mso2formsButtons(Microsoft.Office.Core.MsoButtonSetType msoB)
		{
			switch (msoB)
			{
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetAbortRetryIgnore: return MessageBoxButtons.AbortRetryIgnore;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetBackClose: return MessageBoxButtons.RetryCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetBackNextClose: return MessageBoxButtons.YesNoCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetBackNextSnooze: return MessageBoxButtons.YesNoCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetCancel: return MessageBoxButtons.OKCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetNextClose: return MessageBoxButtons.OKCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetNone: return MessageBoxButtons.OK;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK: return MessageBoxButtons.OK;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOkCancel: return MessageBoxButtons.OKCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetRetryCancel: return MessageBoxButtons.RetryCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetSearchClose: return MessageBoxButtons.RetryCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetTipsOptionsClose: return MessageBoxButtons.OKCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetYesAllNoCancel: return MessageBoxButtons.YesNoCancel;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetYesNo: return MessageBoxButtons.YesNo;
				case Microsoft.Office.Core.MsoButtonSetType.msoButtonSetYesNoCancel: return MessageBoxButtons.YesNoCancel;
				default: return MessageBoxButtons.OK;

			}
		}
#endregion
		/// <summary>
		/// Describes plugin configuration. 
		/// </summary>
		public virtual object Config
		{
			get 
			{
				// Copies the current button caption into the settings, or Name when there is no
				// button yet, so what is saved matches the menu.
				if (config==null)
					config=new OfficePluginConfig();
				
				try
				{
					config.Caption = Menu_Item.Caption;
				} 
				catch 
				{
					try 
					{
						
						config.Caption = Name;
					} 
					catch 
					{
						try
						{
							config.Caption = "???";
						}
						catch
						{
						ShowMsg("XEPHЯ");

						}
					}
				}
				try 
				{
					return config;
				}
				catch 
				{
					ShowMsg("XEPHЯ");
					return config;
				}
			}
			set 
			{
				// value must be an OfficePluginConfig, or this cast throws. A non-empty caption is
				// pushed onto the button, and a null or empty one is filled from the button
				// instead. Both paths need the button, so InitializePlugin must have run.
				config = (OfficePluginConfig)value;

				//Для правильной работы сначала использовать для сохранения,
				//а потом для восстановления
				if ( (config.Caption!=null) & config.Caption!="")
					Menu_Item.Caption = config.Caption;
				else
					config.Caption = Menu_Item.Caption;
			}
		}
	}
}
