// Stand-in for the Office host program (Word, Excel or Outlook): builds the application object,
// starts the add-in that carries a ProgId and reads typed commands until "quit". Windows that
// the add-in opens are printed; "press", "select" and "set" stand for the user's hand on them.
using System;
using System.Collections;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Office.Core;

namespace OfficeStandIn
{
	public class OfficeHost : MarshalByRefObject
	{
		private delegate void Command(string line);

		private object app;
		private IDTExtensibility2 addIn;
		private Control invoker = new Control();
		private ArrayList seen = new ArrayList();
		/// <summary>Outlook's items, and the bars of opened items and of the last context menu.</summary>
		private ArrayList items = new ArrayList();
		private CommandBars inspectorBars;
		private CommandBar contextMenu;
		/// <summary>Word's popup while it waits for the user's choice.</summary>
		private CommandBar popup;
		/// <summary>A balloon while it waits for the user's button, and the button pressed.</summary>
		private Balloon balloon;
		private MsoBalloonButtonType pressed;
		/// <summary>Set when the host waits for the next command: the last one is done, or it opened a window.</summary>
		private AutoResetEvent ready = new AutoResetEvent(false);
		/// <summary>The command closed a window or popup: the code that opened it goes on and tells when it is done.</summary>
		private bool handedBack;
		/// <summary>The host's hand in each domain that the add-in made for its plugins, by domain.</summary>
		private Hashtable hands = new Hashtable();

		[STAThread]
		public static int Main(string[] args)
		{
			if (args.Length < 3)
			{
				Console.WriteLine("usage: OfficeHost <Word|Excel|Outlook> <version> <add-in.dll>");
				return 2;
			}
			new OfficeHost().Run(args[0], args[1], args[2]);
			return 0;
		}

		private void Run(string appName, string version, string addInPath)
		{
			switch (appName.ToLower())
			{
				case "word": app = new Microsoft.Office.Interop.Word.Application(version); break;
				case "excel": app = new Microsoft.Office.Interop.Excel.Application(version); break;
				case "outlook": app = new Microsoft.Office.Interop.Outlook.Application(version); break;
				default: throw new ArgumentException("unknown application " + appName);
			}
			foreach (Type type in Assembly.LoadFrom(addInPath).GetTypes())
				if (type.IsDefined(typeof(ProgIdAttribute), false) && typeof(IDTExtensibility2).IsAssignableFrom(type))
					addIn = (IDTExtensibility2)Activator.CreateInstance(type);

			CommandBar.ShowPopupToUser = ShowPopup;
			Balloon.AskUser = AskUser;
			Watch(ready);
			Thread reader = new Thread(new ThreadStart(ReadCommands));
			reader.IsBackground = true;
			reader.Start();

			Array custom = new object[0];
			Console.WriteLine("{0} {1} started", app.GetType().InvokeMember("Name", BindingFlags.GetProperty, null, app, null), version);
			addIn.OnConnection(app, ext_ConnectMode.ext_cm_Startup, null, ref custom);
			addIn.OnStartupComplete(ref custom);
			ReachPluginDomains();
			ready.Set();
			Application.Run();
		}

		/// <summary>Watches this domain's windows from the calling (UI) thread: a new one is printed and wakes the reader.</summary>
		public void Watch(AutoResetEvent ready)
		{
			this.ready = ready;
			invoker.CreateControl();
			System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
			timer.Interval = 100;
			timer.Tick += new EventHandler(PrintNewWindows);
			timer.Start();
		}

		private void ReadCommands()
		{
			string line;
			while (ready.WaitOne() && (line = Console.ReadLine()) != null)
				Front(line.Trim()).Take(line.Trim());
			Take("quit");
		}

		/// <summary>Takes a command on the UI thread, in this hand's domain.</summary>
		public void Take(string line)
		{
			invoker.BeginInvoke(new Command(Execute), new object[] { line });
		}

		/// <summary>Whether a window of this hand's domain is open (as the last look at its windows found).</summary>
		public bool ShowsWindow
		{
			get { return seen.Count > 0; }
		}

		/// <summary>
		/// Who takes a command: for the verbs that work on windows, a plugins' domain while one of its
		/// windows is open (the host's own loop waits for it then), else the host.
		/// </summary>
		private OfficeHost Front(string line)
		{
			if (Array.IndexOf(new string[] { "press", "select", "set", "show" }, line.Split(' ')[0]) >= 0)
				foreach (OfficeHost hand in hands.Values)
					if (hand.ShowsWindow)
						return hand;
			return this;
		}

		/// <summary>
		/// Puts a hand into each domain that the add-in holds for its plugins (in a field of an object
		/// it holds), so that the windows opened there are printed and take commands too. It runs on
		/// the UI thread before the host waits for a command, as a Reload changes the domain.
		/// </summary>
		private void ReachPluginDomains()
		{
			Hashtable found = new Hashtable();
			foreach (FieldInfo held in addIn.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance))
			{
				object holder = held.GetValue(addIn);
				if (holder != null)
					foreach (FieldInfo field in holder.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance))
					{
						AppDomain domain = field.GetValue(holder) as AppDomain;
						if (domain == null || domain == AppDomain.CurrentDomain)
							continue;
						OfficeHost hand = (OfficeHost)(found[domain] ?? hands[domain]);
						if (hand == null)
						{
							hand = (OfficeHost)domain.CreateInstanceFromAndUnwrap(typeof(OfficeHost).Assembly.Location, typeof(OfficeHost).FullName);
							hand.Watch(ready);
						}
						found[domain] = hand;
					}
			}
			hands = found;
		}

		private void Execute(string line)
		{
			string verb = line.Split(' ')[0];
			string rest = line.Substring(verb.Length).Trim();
			try
			{
				switch (verb)
				{
					case "": break;
					case "bars": PrintBars(); break;
					case "click": Click(rest); break;
					case "press": Press(rest); break;
					case "select": Select(rest); break;
					case "add": Add(rest); break;
					case "open": Open(int.Parse(rest)); break;
					case "rightclick": RightClick(); break;
					case "close": inspectorBars = null; break;
					case "address": Address(rest); break;
					case "items": PrintItems(); break;
					case "type": Word.Selection.TypeText(line.Substring(Math.Min(line.Length, 5)).Replace("\\r", "\r")); break;
					case "doc": PrintDocument(); break;
					case "autotext": Word.NormalTemplate.AutoTextEntries.Add(rest, Word.Selection.Range); break;
					case "key": Key(rest); break;
					case "escape": handedBack = popup != null; popup = null; break;
					case "set": Set(rest); break;
					case "show": PrintWindow(TopWindow()); break;
					case "quit": Quit(); break;
					default: Console.WriteLine("commands: bars, click CAPTION, press BUTTON, select NODE, set PROPERTY VALUE, show, quit;" +
						" Outlook: add mail SUBJECT | BODY | FILES, add note|task SUBJECT, address LIST ADDRESS NAME, items," +
						" select N..., open N, close, rightclick; Word: type TEXT, doc, autotext NAME, key KEYS, escape"); break;
				}
			}
			catch (Exception e)
			{
				Console.WriteLine("{0}: {1}", line, e);
				handedBack = false;
			}
			if (!handedBack)
			{
				if (addIn != null)
					ReachPluginDomains();
				ready.Set();
			}
			handedBack = false;
		}

		private void Quit()
		{
			Array custom = new object[0];
			try
			{
				addIn.OnBeginShutdown(ref custom);
				addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
			}
			catch (Exception e)
			{
				Console.WriteLine(e);
			}
			Console.WriteLine("quit; bars left:");
			PrintBars();
			if (app is Microsoft.Office.Interop.Word.Application)
				foreach (Microsoft.Office.Interop.Word.KeyBinding binding in Word.KeyBindings)
					Console.WriteLine("key binding left: {0} {1}", binding.KeyCode, binding.Command);
			Console.Out.Flush();
			Environment.Exit(0);
		}

		/// <summary>The command bars of the application or, for Outlook, of its explorer.</summary>
		private CommandBars Bars()
		{
			PropertyInfo bars = app.GetType().GetProperty("CommandBars");
			if (bars != null)
				return (CommandBars)bars.GetValue(app, null);
			return ((Microsoft.Office.Interop.Outlook.Application)app).ActiveExplorer.CommandBars;
		}

		private void PrintBars()
		{
			foreach (CommandBar bar in Bars())
			{
				Console.WriteLine(bar.Name);
				PrintControls(bar.Controls, "  ");
			}
		}

		private void PrintControls(CommandBarControls controls, string indent)
		{
			foreach (CommandBarControl ctrl in controls)
			{
				Console.WriteLine("{0}{1} [{2}]", indent, ctrl.Caption, ctrl.Tag);
				if (ctrl is CommandBarPopup)
					PrintControls(((CommandBarPopup)ctrl).Controls, indent + "  ");
			}
		}

		private void Click(string caption)
		{
			// The front window first: the context menu (closed by the click), the opened item, the main window.
			ArrayList bars = new ArrayList();
			if (popup != null)
				bars.Add(popup);
			if (contextMenu != null)
				bars.Add(contextMenu);
			contextMenu = null;
			if (inspectorBars != null)
				foreach (CommandBar bar in inspectorBars)
					bars.Add(bar);
			foreach (CommandBar bar in Bars())
				bars.Add(bar);
			foreach (CommandBar bar in bars)
			{
				CommandBarControl ctrl = Find(bar.Controls, caption);
				if (ctrl != null)
				{
					handedBack = popup != null;
					popup = null;
					ctrl.Execute();
					return;
				}
			}
			Console.WriteLine("no control " + caption);
		}

		private static CommandBarControl Find(CommandBarControls controls, string caption)
		{
			foreach (CommandBarControl ctrl in controls)
			{
				if (string.Compare(ctrl.Caption.Replace("&", ""), caption, true) == 0)
					return ctrl;
				if (ctrl is CommandBarPopup)
				{
					CommandBarControl found = Find(((CommandBarPopup)ctrl).Controls, caption);
					if (found != null)
						return found;
				}
			}
			return null;
		}

		private Form TopWindow()
		{
			Form top = null;
			foreach (Form form in Application.OpenForms)
				if (form.Visible)
					top = form;
			if (top == null)
				throw new InvalidOperationException("no window is open");
			return top;
		}

		private void PrintNewWindows(object sender, EventArgs e)
		{
			ArrayList visible = new ArrayList();
			bool opened = false;
			foreach (Form form in Application.OpenForms)
				if (form.Visible)
				{
					visible.Add(form);
					if (!seen.Contains(form))
					{
						PrintWindow(form);
						opened = true;
					}
				}
			seen = visible;
			if (opened)
				ready.Set();
		}

		/// <summary>Prints a window: its title, its message, then its controls.</summary>
		private void PrintWindow(Form form)
		{
			Console.WriteLine("[window] {0}", form.Text);
			FieldInfo message = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
			if (message != null)
				Console.WriteLine("  {0}", message.GetValue(form));
			PrintChildren(form, "  ");
			Console.Out.Flush();
		}

		private void PrintChildren(Control parent, string indent)
		{
			foreach (Control ctrl in parent.Controls)
			{
				if (ctrl is TabPage || ctrl is Label || ctrl is CheckBox)
					Console.WriteLine("{0}{1}: {2}", indent, ctrl.GetType().Name, ctrl.Text);
				else if (ctrl is ButtonBase)
					Console.WriteLine("{0}Button: {1}", indent, ctrl.Text);
				else if (ctrl is ComboBox)
					foreach (object entry in ((ComboBox)ctrl).Items)
						Console.WriteLine("{0}List: {1}{2}", indent, entry, entry == ((ComboBox)ctrl).SelectedItem ? " (selected)" : "");
				else if (ctrl is DataGrid && ((DataGrid)ctrl).DataSource is System.Data.DataTable)
					foreach (System.Data.DataRow row in ((System.Data.DataTable)((DataGrid)ctrl).DataSource).Rows)
						Console.WriteLine("{0}Row: {1}", indent, string.Join(" | ", Array.ConvertAll(row.ItemArray, new Converter<object, string>(Convert.ToString))));
				else if (ctrl is TextBox)
					Console.WriteLine("{0}TextBox: {1}", indent, ctrl.Text.Replace(Environment.NewLine, ", "));
				else if (ctrl is TreeView)
					foreach (TreeNode node in ((TreeView)ctrl).Nodes)
						Console.WriteLine("{0}Node: {1}", indent, node.Text);
				else if (ctrl is PropertyGrid && ((PropertyGrid)ctrl).SelectedObject != null)
					foreach (PropertyDescriptor p in TypeDescriptor.GetProperties(((PropertyGrid)ctrl).SelectedObject))
						if (p.IsBrowsable)
							Console.WriteLine("{0}{1} = {2}", indent, p.DisplayName, Show(p.GetValue(((PropertyGrid)ctrl).SelectedObject)));
				if (!(ctrl is PropertyGrid || ctrl is DataGrid))
					PrintChildren(ctrl, ctrl is TabPage ? indent + "  " : indent);
			}
		}

		private static string Show(object value)
		{
			if (!(value is Array))
				return Convert.ToString(value);
			Array array = (Array)value;
			string[] items = new string[array.Length];
			for (int i = 0; i < array.Length; i++)
				items[i] = Convert.ToString(array.GetValue(i));
			return "{" + string.Join(", ", items) + "}";
		}

		private void Press(string text)
		{
			if (balloon != null)
			{
				pressed = (MsoBalloonButtonType)Enum.Parse(typeof(MsoBalloonButtonType), "msoBalloonButton" + text, true);
				Console.WriteLine("[balloon] {0} pressed", text);
				handedBack = true;
				balloon = null;
				return;
			}
			Form form = null;
			try
			{
				form = TopWindow();
			}
			catch (InvalidOperationException e)
			{
				Console.WriteLine(e.Message);
				return;
			}
			foreach (Control ctrl in AllControls(form))
				if (ctrl is ButtonBase && string.Compare(ctrl.Text.Replace("&", ""), text, true) == 0)
				{
					Console.WriteLine("[{0}] {1} pressed", form.Text, ctrl.Text);
					if (ctrl is Button)
						((Button)ctrl).PerformClick();
					else
						((CheckBox)ctrl).Checked = !((CheckBox)ctrl).Checked;
					// A button that closes its window hands on to the code that opened it; the
					// window counts as new when it is shown again.
					if (form.DialogResult != DialogResult.None)
					{
						handedBack = true;
						seen.Remove(form);
					}
					return;
				}
			Console.WriteLine("no button " + text);
		}

		/// <summary>Shows Word's popup and waits, taking commands, until the user clicks an entry or escapes.</summary>
		private void ShowPopup(CommandBar bar)
		{
			popup = bar;
			Console.WriteLine("[popup] " + bar.Name);
			PrintControls(bar.Controls, "  ");
			ready.Set();
			while (popup != null)
			{
				Application.DoEvents();
				Thread.Sleep(10);
			}
		}

		/// <summary>Shows a balloon's buttons and waits, taking commands, until the user presses one.</summary>
		private MsoBalloonButtonType AskUser(Balloon shown)
		{
			balloon = shown;
			Console.WriteLine("[balloon] " + shown.Button);
			ready.Set();
			while (balloon != null)
			{
				Application.DoEvents();
				Thread.Sleep(10);
			}
			return pressed;
		}

		private Microsoft.Office.Interop.Word.Application Word
		{
			get { return (Microsoft.Office.Interop.Word.Application)app; }
		}

		/// <summary>Prints the document with "|" at the insertion point, or [...] around the selection.</summary>
		private void PrintDocument()
		{
			Microsoft.Office.Interop.Word.Selection sel = Word.Selection;
			object start = 0;
			object end = Word.ActiveDocument.Characters.Count;
			string text = Word.ActiveDocument.Range(ref start, ref end).Text;
			text = sel.Start == sel.End ? text.Insert(sel.Start, "|") : text.Insert(sel.End, "]").Insert(sel.Start, "[");
			Console.WriteLine("[doc] " + text.Replace("\r", "\\r"));
		}

		/// <summary>Presses keys such as Ctrl+Space: the macro bound to them runs.</summary>
		private void Key(string keys)
		{
			int code = 0;
			foreach (string key in keys.Split('+'))
				switch (key.ToLower())
				{
					case "ctrl": code += (int)Microsoft.Office.Interop.Word.WdKey.wdKeyControl; break;
					case "shift": code += (int)Microsoft.Office.Interop.Word.WdKey.wdKeyShift; break;
					case "alt": code += (int)Microsoft.Office.Interop.Word.WdKey.wdKeyAlt; break;
					case "space": code += (int)Microsoft.Office.Interop.Word.WdKey.wdKeySpacebar; break;
					default: code += char.ToUpper(key[0]); break;
				}
			foreach (Microsoft.Office.Interop.Word.KeyBinding binding in Word.KeyBindings)
				if (binding.KeyCode == code)
				{
					object none = Type.Missing;
					Word.Run(binding.Command, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none,
						ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none,
						ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none, ref none);
					return;
				}
			Word.Selection.TypeText(code == (int)Microsoft.Office.Interop.Word.WdKey.wdKeySpacebar ? " " : "");
		}

		private Microsoft.Office.Interop.Outlook.Application Outlook
		{
			get { return (Microsoft.Office.Interop.Outlook.Application)app; }
		}

		/// <summary>Adds an item to Outlook's folder: "add mail SUBJECT | BODY | FILE FILE..." or a note or task with its subject.</summary>
		private void Add(string rest)
		{
			string kind = rest.Split(' ')[0];
			string[] parts = rest.Substring(kind.Length).Split('|');
			OutlookItem item;
			switch (kind)
			{
				case "mail": item = (OutlookItem)Outlook.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem); break;
				case "note": item = (OutlookItem)Outlook.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olNoteItem); break;
				case "task": item = (OutlookItem)Outlook.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olTaskItem); break;
				default: throw new ArgumentException("add mail|note|task SUBJECT");
			}
			item.Subject = parts[0].Trim();
			Microsoft.Office.Interop.Outlook.MailItem mail = item as Microsoft.Office.Interop.Outlook.MailItem;
			if (mail != null && parts.Length > 1)
				mail.Body = parts[1].Trim();
			if (mail != null && parts.Length > 2)
				foreach (string file in parts[2].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
					mail.Attachments.Add(file);
			items.Add(item);
			Console.WriteLine("{0}: {1} {2}", items.Count, item.Class, item.Subject);
		}

		/// <summary>Adds an entry to an address list: "address LIST ADDRESS NAME", or only the list: "address LIST".</summary>
		private void Address(string rest)
		{
			string[] parts = rest.Split(new char[] { ' ' }, 3);
			Microsoft.Office.Interop.Outlook.AddressList list = Outlook.GetNamespace("MAPI").AddressLists.Get(parts[0]);
			if (parts.Length > 1)
				list.AddressEntries.Add("SMTP", parts[2], parts[1]);
		}

		/// <summary>Prints the items with their flag and read state, then what was sent.</summary>
		private void PrintItems()
		{
			for (int i = 0; i < items.Count; i++)
			{
				Microsoft.Office.Interop.Outlook.MailItem mail = items[i] as Microsoft.Office.Interop.Outlook.MailItem;
				Console.WriteLine("{0}: {1} {2}{3}", i + 1, ((OutlookItem)items[i]).Class, ((OutlookItem)items[i]).Subject,
					mail == null ? "" : string.Format(" [{0}, {1}]", mail.FlagIcon, mail.UnRead ? "unread" : "read"));
			}
			foreach (Microsoft.Office.Interop.Outlook.MailItem mail in Outlook.Sent)
			{
				ArrayList names = new ArrayList();
				foreach (Microsoft.Office.Interop.Outlook.Attachment attachment in mail.Attachments)
					names.Add(attachment.FileName);
				Console.WriteLine("sent to {0}: {1} [{2}]", mail.To, mail.Subject, string.Join(" ", (string[])names.ToArray(typeof(string))));
			}
		}

		/// <summary>Opens an item in its inspector and prints the inspector's bars.</summary>
		private void Open(int number)
		{
			Microsoft.Office.Interop.Outlook.Inspector inspector = Outlook.Inspectors.Open(items[number - 1]);
			inspectorBars = inspector.CommandBars;
			Console.WriteLine("Inspector: {0}", inspector.Caption);
			foreach (CommandBar bar in inspectorBars)
			{
				Console.WriteLine(bar.Name);
				PrintControls(bar.Controls, "  ");
			}
		}

		/// <summary>Right-click on the selection: the context menu the add-ins filled is printed.</summary>
		private void RightClick()
		{
			contextMenu = Outlook.ShowContextMenu();
			Console.WriteLine(contextMenu.Name);
			PrintControls(contextMenu.Controls, "  ");
		}

		/// <summary>
		/// Selects a tree node (and brings its tab to the front), a list's entry or a grid's row by
		/// its first column; with no window open, selects Outlook's items by number.
		/// </summary>
		private void Select(string text)
		{
			if (Application.OpenForms.Count == 0 && app is Microsoft.Office.Interop.Outlook.Application)
			{
				Outlook.ActiveExplorer.ClearSelection();
				foreach (string number in text.Split(' '))
					Outlook.ActiveExplorer.AddToSelection(items[int.Parse(number) - 1]);
				return;
			}
			foreach (Control ctrl in AllControls(TopWindow()))
			{
				if (ctrl is ComboBox && ((ComboBox)ctrl).Items.Contains(text))
				{
					((ComboBox)ctrl).SelectedItem = text;
					return;
				}
				if (ctrl is DataGrid && ((DataGrid)ctrl).DataSource is System.Data.DataTable)
				{
					System.Data.DataTable table = (System.Data.DataTable)((DataGrid)ctrl).DataSource;
					for (int i = 0; i < table.Rows.Count; i++)
						if (Convert.ToString(table.Rows[i][0]) == text)
						{
							((DataGrid)ctrl).CurrentRowIndex = i;
							return;
						}
				}
				if (ctrl is TreeView)
					foreach (TreeNode node in ((TreeView)ctrl).Nodes)
						if (node.Text == text)
						{
							ShowTab(ctrl);
							((TreeView)ctrl).SelectedNode = node;
							return;
						}
			}
			Console.WriteLine("nothing to select named " + text);
		}

		private static void ShowTab(Control ctrl)
		{
			for (Control c = ctrl; c != null; c = c.Parent)
				if (c is TabPage)
					((TabControl)c.Parent).SelectedTab = (TabPage)c;
		}

		/// <summary>Sets a property in the property grid on the front tab, as typing into it does.</summary>
		private void Set(string rest)
		{
			string name = rest.Split(' ')[0];
			string value = rest.Substring(name.Length).Trim();
			foreach (Control ctrl in AllControls(TopWindow()))
			{
				PropertyGrid grid = ctrl as PropertyGrid;
				if (grid == null || !grid.Visible || grid.SelectedObject == null)
					continue;
				PropertyDescriptor p = TypeDescriptor.GetProperties(grid.SelectedObject)[name];
				if (p == null)
					continue;
				object old = p.GetValue(grid.SelectedObject);
				p.SetValue(grid.SelectedObject, p.Converter.ConvertFromString(value));
				grid.Refresh();
				typeof(PropertyGrid).GetMethod("OnPropertyValueChanged", BindingFlags.NonPublic | BindingFlags.Instance)
					.Invoke(grid, new object[] { new PropertyValueChangedEventArgs(grid.SelectedGridItem, old) });
				Console.WriteLine("{0} = {1}", name, value);
				return;
			}
			Console.WriteLine("no property " + name);
		}

		private static ArrayList AllControls(Control parent)
		{
			ArrayList all = new ArrayList();
			foreach (Control ctrl in parent.Controls)
			{
				all.Add(ctrl);
				all.AddRange(AllControls(ctrl));
			}
			return all;
		}
	}
}
