// Stand-in for Office's office.dll (Microsoft.Office.Core): command bars, buttons (their Click
// and OnAction macro), popups and the Assistant, kept in memory. Balloons print "heading: text".
using System;
using System.Collections;

namespace Microsoft.Office.Core
{
	public enum MsoControlType { msoControlButton = 1, msoControlPopup = 10 }
	public enum MsoBarPosition { msoBarTop = 1, msoBarPopup = 5, msoBarMenuBar = 6 }
	public enum MsoBalloonButtonType { msoBalloonButtonOK = -1, msoBalloonButtonCancel = -2, msoBalloonButtonYes = -3, msoBalloonButtonNo = -4, msoBalloonButtonRetry = -7, msoBalloonButtonAbort = -8, msoBalloonButtonIgnore = -9 }
	public enum MsoButtonSetType { msoButtonSetNone = 0, msoButtonSetOK = 1, msoButtonSetCancel = 2, msoButtonSetOkCancel = 3, msoButtonSetYesNo = 4, msoButtonSetYesNoCancel = 5, msoButtonSetBackClose = 6, msoButtonSetNextClose = 7, msoButtonSetBackNextClose = 8, msoButtonSetRetryCancel = 9, msoButtonSetAbortRetryIgnore = 10, msoButtonSetSearchClose = 11, msoButtonSetBackNextSnooze = 12, msoButtonSetTipsOptionsClose = 13, msoButtonSetYesAllNoCancel = 14 }
	public enum MsoIconType { msoIconNone = 0, msoIconAlert = 2, msoIconTip = 3, msoIconAlertInfo = 4, msoIconAlertWarning = 5, msoIconAlertQuery = 6, msoIconAlertCritical = 7 }
	public enum MsoModeType { msoModeModal = 0, msoModeAutoDown = 1, msoModeModeless = 2 }

	public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

	public class CommandBars : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList bars = new ArrayList();
		/// <summary>Runs a button's OnAction macro, where the application has macros (Word).</summary>
		internal Func<string, object> Macros;

		/// <summary>The first control with that tag, on any bar or in any popup.</summary>
		public CommandBarControl FindControl(object Type, object Id, object Tag, object Visible)
		{
			// Only Tag is compared here, and Type, Id and Visible are ignored, whereas Office's
			// FindControl also filters controls by these arguments.
			foreach (CommandBar bar in bars)
			{
				CommandBarControl found = bar.Controls.Find((string)Tag);
				if (found != null)
					return found;
			}
			return null;
		}

		/// <summary>
		/// Only a bar's name is accepted as the index here, unlike Office, whose CommandBars
		/// collection also takes a one-based number.
		/// </summary>
		public CommandBar this[object Index]
		{
			get
			{
				foreach (CommandBar bar in bars)
					if (bar.Name == (string)Index)
						return bar;
				throw new ArgumentException("No command bar named " + Index);
			}
		}

		public CommandBar ActiveMenuBar
		{
			get
			{
				foreach (CommandBar bar in bars)
					if (bar.Position == MsoBarPosition.msoBarMenuBar)
						return bar;
				return null;
			}
		}

		public CommandBar Add(object Name, object Position, object MenuBar, object Temporary)
		{
			CommandBar bar = new CommandBar(this, Name as string);
			if (Position is MsoBarPosition)
				bar.Position = (MsoBarPosition)Position;
			if (MenuBar is bool && (bool)MenuBar)
				bar.Position = MsoBarPosition.msoBarMenuBar;
			bars.Add(bar);
			return bar;
		}

		internal void Remove(CommandBar bar)
		{
			bars.Remove(bar);
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(bars).GetEnumerator();
		}
	}

	public class CommandBar : OfficeStandIn.RemoteObject
	{
		private CommandBars owner;
		private CommandBarControls controls;
		public string Name;
		public bool Visible;
		public MsoBarPosition Position = MsoBarPosition.msoBarTop;

		internal CommandBar(CommandBars owner, string name)
		{
			this.owner = owner;
			Name = name;
			controls = new CommandBarControls(this);
		}

		/// <summary>Set by the host program: shows a popup to its user and returns once the user chose or dismissed.</summary>
		public static Action<CommandBar> ShowPopupToUser;

		internal CommandBars Owner { get { return owner; } }
		public CommandBarControls Controls { get { return controls; } }

		public void ShowPopup(object x, object y)
		{
			// The x and y arguments are ignored here, whereas Office shows the popup at that
			// screen position.
			if (ShowPopupToUser != null)
				ShowPopupToUser(this);
		}

		public void Delete()
		{
			if (owner != null)
				owner.Remove(this);
		}
	}

	public class CommandBarControls : OfficeStandIn.RemoteObject, IEnumerable
	{
		private CommandBar parent;
		private ArrayList items = new ArrayList();

		internal CommandBarControls(CommandBar parent)
		{
			this.parent = parent;
		}

		public CommandBarControl Add(object Type, object Id, object Parameter, object Before, object Temporary)
		{
			CommandBarControl ctrl;
			if (Type is MsoControlType && (MsoControlType)Type == MsoControlType.msoControlPopup)
				ctrl = new CommandBarPopup();
			else
				ctrl = new CommandBarButton();
			// Id, Parameter, Before and Temporary are ignored, so a control is always appended at
			// the end, unlike Office, where Before sets the position it is inserted at.
			ctrl.parent = parent;
			items.Add(ctrl);
			return ctrl;
		}

		internal void Remove(CommandBarControl ctrl)
		{
			items.Remove(ctrl);
		}

		internal CommandBarControl Find(string tag)
		{
			foreach (CommandBarControl ctrl in items)
			{
				if (ctrl.Tag == tag)
					return ctrl;
				CommandBarControl found = ctrl is CommandBarPopup ? ((CommandBarPopup)ctrl).Controls.Find(tag) : null;
				if (found != null)
					return found;
			}
			return null;
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(items).GetEnumerator();
		}
	}

	public class CommandBarControl : OfficeStandIn.RemoteObject
	{
		internal CommandBar parent;
		private string caption = "";
		public string Tag { get; set; } = "";
		public string TooltipText { get; set; } = "";
		public string OnAction { get; set; } = "";
		public bool Visible { get; set; } = true;

		public string Caption { get { return caption; } set { caption = value; } }

		public void Delete(object Temporary)
		{
			if (parent != null)
				parent.Controls.Remove(this);
			parent = null;
		}

		/// <summary>
		/// The base Execute does nothing in this stub, whereas in Office executing a control runs
		/// its action.
		/// </summary>
		public virtual void Execute()
		{
		}
	}

	public class CommandBarButton : CommandBarControl
	{
		public stdole.IPictureDisp Picture { get; set; }
		public stdole.IPictureDisp Mask { get; set; }
		public event _CommandBarButtonEvents_ClickEventHandler Click;

		public override void Execute()
		{
			bool cancel = false;
			if (Click != null)
				Click(this, ref cancel);
			if (OnAction != "" && parent != null && parent.Owner != null && parent.Owner.Macros != null)
				parent.Owner.Macros(OnAction);
		}
	}

	public class CommandBarPopup : CommandBarControl
	{
		private CommandBar bar;

		public CommandBarPopup()
		{
			bar = new CommandBar(null, "");
		}

		public CommandBarControls Controls { get { return bar.Controls; } }
	}

	public class Assistant : OfficeStandIn.RemoteObject
	{
		public bool Visible;

		public Balloon NewBalloon { get { return new Balloon(); } }
	}

	public class Balloon : OfficeStandIn.RemoteObject
	{
		public string Heading = "";
		public string Text = "";
		public MsoButtonSetType Button;
		public MsoIconType Icon;
		public MsoModeType Mode;

		/// <summary>Set by the host program: waits for its user to press one of a balloon's buttons and returns it.</summary>
		public static Func<Balloon, MsoBalloonButtonType> AskUser;

		/// <summary>A modal balloon with more than an OK button waits for the user's choice.</summary>
		public MsoBalloonButtonType Show()
		{
			Console.WriteLine("{0}: {1}", Heading, Text);
			if (Mode != MsoModeType.msoModeModal || Button <= MsoButtonSetType.msoButtonSetOK || AskUser == null)
				return MsoBalloonButtonType.msoBalloonButtonOK;
			return AskUser(this);
		}

		/// <summary>
		/// Close does nothing in this stub, while Office closes the Assistant's open balloon.
		/// </summary>
		public void Close()
		{
		}
	}
}
