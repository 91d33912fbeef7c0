// Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook): the application,
// its explorer with the selected items, inspectors of opened items and the item context menu,
// kept in memory.
using System;
using System.Collections;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Outlook
{
	public enum OlObjectClass { olAppointment = 26, olContact = 40, olMail = 43, olNote = 44, olTask = 48, olSelection = 74 }

	public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);
	public delegate void InspectorsEvents_NewInspectorEventHandler(Inspector Inspector);
	public delegate void ApplicationEvents_11_ItemContextMenuDisplayEventHandler(CommandBar CommandBar, Selection Selection);

	/// <summary>Outlook keeps its bars on the explorer window, not on the application.</summary>
	public class Application : OfficeStandIn.HostApplication
	{
		private Explorer explorer = new Explorer();
		private Explorers explorers = new Explorers();
		private Inspectors inspectors = new Inspectors();

		public Application(string version) : base("Outlook", version) { }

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

	public class Explorer : MarshalByRefObject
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

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public class Explorers : MarshalByRefObject
	{
		public event ExplorersEvents_NewExplorerEventHandler NewExplorer;

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public class Selection : MarshalByRefObject, IEnumerable
	{
		internal ArrayList items = new ArrayList();

		public int Count { get { return items.Count; } }

		public object this[object Index] { get { return items[Convert.ToInt32(Index) - 1]; } }

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(items).GetEnumerator();
		}

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public interface Inspector
	{
		string Caption { get; }
		CommandBars CommandBars { get; }
		object CurrentItem { get; }
	}

	/// <summary>The window of an opened item; its caption is the item's subject.</summary>
	public class InspectorClass : MarshalByRefObject, Inspector
	{
		private object item;
		private CommandBars bars = OfficeStandIn.HostApplication.StandardBars();

		internal InspectorClass(object item)
		{
			this.item = item;
		}

		public string Caption { get { return ((OfficeStandIn.OutlookItem)item).Subject; } }
		public CommandBars CommandBars { get { return bars; } }
		public object CurrentItem { get { return item; } }

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public class Inspectors : MarshalByRefObject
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

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}

	public class MailItem : OfficeStandIn.OutlookItem
	{
		public MailItem() : base(OlObjectClass.olMail) { }
	}

	public class NoteItem : OfficeStandIn.OutlookItem
	{
		public NoteItem() : base(OlObjectClass.olNote) { }
	}

	public class TaskItem : OfficeStandIn.OutlookItem
	{
		public TaskItem() : base(OlObjectClass.olTask) { }
	}
}

namespace OfficeStandIn
{
	using Microsoft.Office.Interop.Outlook;

	/// <summary>What every stand-in Outlook item has: its class and subject.</summary>
	public class OutlookItem : MarshalByRefObject
	{
		private OlObjectClass itemClass;

		protected OutlookItem(OlObjectClass itemClass)
		{
			this.itemClass = itemClass;
		}

		public OlObjectClass Class { get { return itemClass; } }
		public string Subject { get; set; } = "";

		public override object InitializeLifetimeService()
		{
			return null;
		}
	}
}
