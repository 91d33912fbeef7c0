// Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook): the application,
// its explorer with the selected items, inspectors of opened items, the item context menu, mails
// that forward and send, and address lists, kept in memory.
using System;
using System.Collections;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Outlook
{
	public enum OlObjectClass { olMail = 43, olNote = 44, olTask = 48, olSelection = 74 }
	public enum OlItemType { olMailItem = 0, olTaskItem = 3, olNoteItem = 5 }
	public enum OlBodyFormat { olFormatPlain = 1, olFormatHTML = 2, olFormatRichText = 3 }
	public enum OlFlagIcon { olNoFlagIcon = 0, olGreenFlagIcon = 3 }

	public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);
	public delegate void InspectorsEvents_NewInspectorEventHandler(Inspector Inspector);
	public delegate void ApplicationEvents_11_ItemContextMenuDisplayEventHandler(CommandBar CommandBar, Selection Selection);

	/// <summary>Outlook keeps its bars on the explorer window, not on the application.</summary>
	public class Application : OfficeStandIn.HostApplication
	{
		private Explorer explorer = new Explorer();
		private Explorers explorers = new Explorers();
		private Inspectors inspectors = new Inspectors();

		private NameSpace session = new NameSpace();

		public Application(string version) : base("Outlook", version) { }

		/// <summary>What was sent, in order; the stand-in keeps it for the user to read.</summary>
		public readonly ArrayList Sent = new ArrayList();

		public NameSpace GetNamespace(string Type)
		{
			// The Type argument is ignored here, whereas Outlook accepts only "MAPI" as the
			// namespace type.
			return session;
		}

		public object CreateItem(OlItemType ItemType)
		{
			switch (ItemType)
			{
				case OlItemType.olMailItem: return new MailItem(this);
				case OlItemType.olNoteItem: return new NoteItem();
				// Any item type other than mail or note gives a TaskItem here, unlike Outlook,
				// which creates an item of the requested type.
				default: return new TaskItem();
			}
		}

		public event ApplicationEvents_11_ItemContextMenuDisplayEventHandler ItemContextMenuDisplay;

		/// <summary>A method in Outlook; the add-ins read it by late binding, as a property.</summary>
		public Explorer ActiveExplorer { get { return explorer; } }
		public Explorers Explorers { get { return explorers; } }
		public Inspectors Inspectors { get { return inspectors; } }

		public Inspector ActiveInspector()
		{
			return inspectors.Active;
		}

		/// <summary>The user right-clicks the selection: a fresh popup bar is offered to the add-ins.</summary>
		public CommandBar ShowContextMenu()
		{
			CommandBar bar = new CommandBars().Add("Context Menu", MsoBarPosition.msoBarPopup, false, true);
			if (ItemContextMenuDisplay != null)
				ItemContextMenuDisplay(bar, explorer.Selection);
			return bar;
		}
	}

	public class Explorer : OfficeStandIn.RemoteObject
	{
		private CommandBars bars = OfficeStandIn.HostApplication.StandardBars();
		private Selection selection = new Selection();

		public CommandBars CommandBars { get { return bars; } }
		public Selection Selection { get { return selection; } }

		public void ClearSelection()
		{
			selection.items.Clear();
		}

		public void AddToSelection(object Item)
		{
			selection.items.Add(Item);
		}
	}

	public class Explorers : OfficeStandIn.RemoteObject
	{
		/// <summary>
		/// Nothing in this stub raises NewExplorer, whereas Outlook raises it when a new explorer
		/// window opens.
		/// </summary>
		public event ExplorersEvents_NewExplorerEventHandler NewExplorer;
	}

	public class Selection : OfficeStandIn.RemoteObject
	{
		internal ArrayList items = new ArrayList();

		public int Count { get { return items.Count; } }

		public object this[object Index] { get { return items[Convert.ToInt32(Index) - 1]; } }
	}

	public interface Inspector
	{
		string Caption { get; }
		CommandBars CommandBars { get; }
	}

	/// <summary>The window of an opened item; its caption is the item's subject.</summary>
	public class InspectorClass : OfficeStandIn.RemoteObject, Inspector
	{
		private object item;
		private CommandBars bars = OfficeStandIn.HostApplication.StandardBars();

		internal InspectorClass(object item)
		{
			this.item = item;
		}

		public string Caption { get { return ((OfficeStandIn.OutlookItem)item).Subject; } }
		public CommandBars CommandBars { get { return bars; } }
	}

	public class Inspectors : OfficeStandIn.RemoteObject
	{
		internal Inspector Active;

		public event InspectorsEvents_NewInspectorEventHandler NewInspector;

		/// <summary>The user opens an item: its inspector is made and announced.</summary>
		public Inspector Open(object item)
		{
			Active = new InspectorClass(item);
			if (NewInspector != null)
				NewInspector(Active);
			return Active;
		}
	}

	public class MailItem : OfficeStandIn.OutlookItem
	{
		private Application application;
		private Attachments attachments = new Attachments();

		internal MailItem(Application application) : base(OlObjectClass.olMail)
		{
			this.application = application;
			UnRead = true;
		}

		public string Body { get; set; } = "";
		public string HTMLBody { get; set; } = "";
		public OlBodyFormat BodyFormat { get; set; } = OlBodyFormat.olFormatPlain;
		public string To { get; set; } = "";
		public bool DeleteAfterSubmit { get; set; }
		public OlFlagIcon FlagIcon { get; set; }
		public bool UnRead { get; set; }
		public Attachments Attachments { get { return attachments; } }

		/// <summary>A new mail with "FW: " before the subject, the body and the attachments.</summary>
		public MailItem Forward()
		{
			MailItem forward = new MailItem(application);
			forward.Subject = "FW: " + Subject;
			forward.Body = Body;
			forward.HTMLBody = HTMLBody;
			forward.BodyFormat = BodyFormat;
			forward.UnRead = false;
			foreach (Attachment attachment in attachments)
				forward.Attachments.Add(attachment.FileName);
			return forward;
		}

		public void Send()
		{
			if (To == null || To.Trim() == "")
				throw new InvalidOperationException("There must be at least one name or distribution list in the To, Cc, or Bcc box.");
			application.Sent.Add(this);
		}
	}

	public class Attachments : OfficeStandIn.RemoteObject, IEnumerable
	{
		internal ArrayList items = new ArrayList();

		public int Count { get { return items.Count; } }

		public Attachment Item(object Index)
		{
			return (Attachment)items[Convert.ToInt32(Index) - 1];
		}

		/// <summary>Attaches a file; the stand-in keeps its name only.</summary>
		public Attachment Add(object Source)
		{
			Attachment attachment = new Attachment(this, System.IO.Path.GetFileName((string)Source));
			items.Add(attachment);
			return attachment;
		}

		/// <summary>Walks the attachments by position, as Outlook does: one deleted on the way moves the next into its place.</summary>
		public IEnumerator GetEnumerator()
		{
			return new Walker(items);
		}

		private class Walker : OfficeStandIn.RemoteObject, IEnumerator
		{
			private ArrayList items;
			private int index = -1;

			internal Walker(ArrayList items)
			{
				this.items = items;
			}

			public object Current { get { return items[index]; } }

			public bool MoveNext()
			{
				return ++index < items.Count;
			}

			public void Reset()
			{
				index = -1;
			}
		}
	}

	public class Attachment : OfficeStandIn.RemoteObject
	{
		private Attachments owner;
		private string fileName;

		internal Attachment(Attachments owner, string fileName)
		{
			this.owner = owner;
			this.fileName = fileName;
		}

		public string FileName { get { return fileName; } }

		public void Delete()
		{
			owner.items.Remove(this);
		}
	}

	/// <summary>The MAPI session: its address lists.</summary>
	public class NameSpace : OfficeStandIn.RemoteObject
	{
		private AddressLists addressLists = new AddressLists();

		public AddressLists AddressLists { get { return addressLists; } }
	}

	public class AddressLists : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList lists = new ArrayList();

		/// <summary>
		/// Only a list's name is accepted as the index here, unlike Outlook, whose AddressLists
		/// also takes a one-based number.
		/// </summary>
		public AddressList this[object Index]
		{
			get
			{
				foreach (AddressList list in lists)
					if (list.Name == (string)Index)
						return list;
				throw new ArgumentException("No address list " + Index);
			}
		}

		/// <summary>The list of that name, made when there is none (the stand-in's own).</summary>
		public AddressList Get(string name)
		{
			foreach (AddressList list in lists)
				if (list.Name == name)
					return list;
			AddressList added = new AddressList(name);
			lists.Add(added);
			return added;
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(lists).GetEnumerator();
		}
	}

	public class AddressList : OfficeStandIn.RemoteObject
	{
		private string name;
		private AddressEntries entries = new AddressEntries();

		internal AddressList(string name)
		{
			this.name = name;
		}

		public string Name { get { return name; } }
		public AddressEntries AddressEntries { get { return entries; } }
	}

	public class AddressEntries : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList entries = new ArrayList();

		public AddressEntry Add(string Type, object Name, object Address)
		{
			// The Type argument is ignored in this stub, whereas Outlook uses it to set the kind
			// of the new entry.
			AddressEntry entry = new AddressEntry((string)Name, (string)Address);
			entries.Add(entry);
			return entry;
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(entries).GetEnumerator();
		}
	}

	public class AddressEntry : OfficeStandIn.RemoteObject
	{
		private string name;
		private string address;

		internal AddressEntry(string name, string address)
		{
			this.name = name;
			this.address = address;
		}

		public string Name { get { return name; } }
		public string Address { get { return address; } }
	}

	public class NoteItem : OfficeStandIn.OutlookItem
	{
		internal NoteItem() : base(OlObjectClass.olNote) { }
	}

	public class TaskItem : OfficeStandIn.OutlookItem
	{
		internal TaskItem() : base(OlObjectClass.olTask) { }
	}
}

namespace OfficeStandIn
{
	using Microsoft.Office.Interop.Outlook;

	/// <summary>What every stand-in Outlook item has: its class and subject.</summary>
	public class OutlookItem : OfficeStandIn.RemoteObject
	{
		private OlObjectClass itemClass;

		protected OutlookItem(OlObjectClass itemClass)
		{
			this.itemClass = itemClass;
		}

		public OlObjectClass Class { get { return itemClass; } }
		public string Subject { get; set; } = "";
	}
}
