// Stand-in for Word's interop assembly (Microsoft.Office.Interop.Word): one document of text
// with a selection, its WordML, AutoText, the status bar (printed), key bindings and macros
// run from the Normal template's VBA project, kept in memory.
using System;
using System.Collections;
using System.Security;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
	/// <summary>
	/// Keeps one document's text and selection in memory and prints each status bar text as a
	/// "[status]" line; macros, whether from Run or from command bars, go through the VBE stub with
	/// the command bars.
	/// </summary>
	public enum WdSelectionType { wdSelectionIP = 1, wdSelectionNormal = 2 }
	public enum WdCollapseDirection { wdCollapseEnd = 0, wdCollapseStart = 1 }
	public enum WdConstants { wdBackward = -1073741823 }
	public enum WdInformation { wdActiveEndPageNumber = 3 }
	public enum WdKey { wdKeySpacebar = 32, wdKeyShift = 256, wdKeyControl = 512, wdKeyAlt = 1024 }
	public enum WdKeyCategory { wdKeyCategoryMacro = 2 }

	public class Application : OfficeStandIn.HostApplication
	{
		private CommandBars bars = StandardBars();
		private Document document = new Document();
		private Template normal = new Template();
		private KeyBindings keyBindings = new KeyBindings();
		private Microsoft.Vbe.Interop.VBE vbe = new Microsoft.Vbe.Interop.VBE();
		private string statusBar = "";

		public Application(string version) : base("Microsoft Word", version)
		{
			bars.Macros = delegate(string name) { return vbe.Run(name, bars); };
		}

		public CommandBars CommandBars { get { return bars; } }
		public Document ActiveDocument { get { return document; } }
		public Selection Selection { get { return document.selection; } }
		public Template NormalTemplate { get { return normal; } }
		public object CustomizationContext { get; set; }
		public KeyBindings KeyBindings { get { return keyBindings; } }
		public Microsoft.Vbe.Interop.VBE VBE { get { return vbe; } }
		public bool DisplayStatusBar { get; set; } = true;

		public string StatusBar
		{
			get { return statusBar; }
			set
			{
				statusBar = value;
				Console.WriteLine("[status] " + value);
			}
		}

		public int BuildKeyCode(WdKey Arg1, ref object Arg2, ref object Arg3, ref object Arg4)
		{
			int code = (int)Arg1;
			foreach (object arg in new object[] { Arg2, Arg3, Arg4 })
				if (arg is WdKey || arg is int)
					code += Convert.ToInt32(arg);
			return code;
		}

		/// <summary>Runs a macro of the VBA projects by its name; a function gives back its value.</summary>
		public object Run(string MacroName, ref object varg1, ref object varg2, ref object varg3, ref object varg4, ref object varg5,
			ref object varg6, ref object varg7, ref object varg8, ref object varg9, ref object varg10, ref object varg11,
			ref object varg12, ref object varg13, ref object varg14, ref object varg15, ref object varg16, ref object varg17,
			ref object varg18, ref object varg19, ref object varg20, ref object varg21, ref object varg22, ref object varg23,
			ref object varg24, ref object varg25, ref object varg26, ref object varg27, ref object varg28, ref object varg29,
			ref object varg30)
		{
			// All thirty arguments are ignored in this stub, where Word passes them on to the
			// macro.
			return vbe.Run(MacroName, bars);
		}
	}

	public class Template : OfficeStandIn.RemoteObject
	{
		private AutoTextEntries entries = new AutoTextEntries();

		public string Name { get { return "Normal.dot"; } }
		public AutoTextEntries AutoTextEntries { get { return entries; } }
	}

	public class AutoTextEntries : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList entries = new ArrayList();

		/// <summary>
		/// The range is ignored and the entry keeps only its name, where Word stores the range's
		/// contents as the entry's value.
		/// </summary>
		public AutoTextEntry Add(string Name, Range Range)
		{
			AutoTextEntry entry = new AutoTextEntry(Name);
			entries.Add(entry);
			return entry;
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(entries).GetEnumerator();
		}
	}

	public class AutoTextEntry : OfficeStandIn.RemoteObject
	{
		private string name;

		internal AutoTextEntry(string name)
		{
			this.name = name;
		}

		public string Name { get { return name; } }
	}

	/// <summary>The document's text, which always ends with a paragraph mark, and its selection.</summary>
	public class Document : OfficeStandIn.RemoteObject
	{
		internal string text = "\r";
		internal Selection selection;
		private Window window = new Window();

		public Document()
		{
			selection = new Selection(this);
		}

		public Characters Characters { get { return new Characters(this, 0, text.Length); } }
		public Window ActiveWindow { get { return window; } }

		public Range Range(ref object Start, ref object End)
		{
			return new Range(this, Convert.ToInt32(Start), Convert.ToInt32(End));
		}
	}

	/// <summary>The window lays the text out in one line of fixed-width characters.</summary>
	public class Window : OfficeStandIn.RemoteObject
	{
		public void GetPoint(out int ScreenPixelsLeft, out int ScreenPixelsTop, out int ScreenPixelsWidth, out int ScreenPixelsHeight, object obj)
		{
			// Unlike Word, which measures the laid-out text on screen, this stub gives 8 pixels
			// per character on one line and a fixed height of 16, so characters 5 to 9 give left
			// 40 and width 32.
			Range range = (Range)obj;
			ScreenPixelsLeft = 8 * range.Start;
			ScreenPixelsTop = 0;
			ScreenPixelsWidth = 8 * (range.End - range.Start);
			ScreenPixelsHeight = 16;
		}
	}

	public class Range : OfficeStandIn.RemoteObject
	{
		protected Document document;
		protected int start;
		protected int end;

		internal Range(Document document, int start, int end)
		{
			this.document = document;
			this.start = start;
			this.end = end;
		}

		public int Start { get { return start; } set { start = value; } }
		public int End { get { return end; } }
		public string Text { get { return document.text.Substring(start, end - start); } }
		public Characters Characters { get { return new Characters(document, start, end); } }
		public Document Document { get { return document; } }

		/// <summary>Each word with the spaces after it, as Word counts them; a paragraph mark is a word.</summary>
		public IEnumerable Words
		{
			get
			{
				ArrayList words = new ArrayList();
				foreach (Match m in Regex.Matches(Text, @"\w+ *|[^\w ] *| +"))
					words.Add(new Range(document, start + m.Index, start + m.Index + m.Length));
				return words;
			}
		}

		/// <summary>WordML of the range: a paragraph per paragraph mark, its text in one run.</summary>
		public string get_XML(bool DataOnly)
		{
			// DataOnly is ignored and no styles, properties or formatting are written, unlike
			// Word's full WordML.
			string xml = "<w:wordDocument xmlns:w=\"http://schemas.microsoft.com/office/word/2003/wordml\"><w:body>";
			foreach (string paragraph in Text.Split('\r'))
				xml += "<w:p><w:r><w:t>" + SecurityElement.Escape(paragraph) + "</w:t></w:r></w:p>";
			return xml + "</w:body></w:wordDocument>";
		}
	}

	public class Characters : OfficeStandIn.RemoteObject, IEnumerable
	{
		private Document document;
		private int start;
		private int end;

		internal Characters(Document document, int start, int end)
		{
			this.document = document;
			this.start = start;
			// An insertion point has the character after it.
			this.end = end > start ? end : Math.Min(start + 1, document.text.Length);
		}

		public int Count { get { return end - start; } }

		public IEnumerator GetEnumerator()
		{
			ArrayList characters = new ArrayList();
			for (int i = start; i < end; i++)
				characters.Add(new Range(document, i, i + 1));
			return characters.GetEnumerator();
		}
	}

	public class Selection : Range
	{
		internal Selection(Document document) : base(document, 0, 0) { }

		public WdSelectionType Type { get { return start == end ? WdSelectionType.wdSelectionIP : WdSelectionType.wdSelectionNormal; } }
		public Range Range { get { return new Range(document, start, end); } }

		/// <summary>The stand-in does not wrap lines, so no insertion point ends a wrapped line.</summary>
		public bool IPAtEndOfLine { get { return false; } }

		/// <summary>Moves the start until one of the characters in Cset; backward, it stops after it.</summary>
		public int MoveStartUntil(ref object Cset, ref object Count)
		{
			string set = (string)Cset;
			int old = start;
			if (Convert.ToInt32(Count) < 0)
				while (start > 0 && set.IndexOf(document.text[start - 1]) < 0)
					start--;
			else
				while (start < document.text.Length - 1 && set.IndexOf(document.text[start]) < 0)
					start++;
			if (start > end)
				end = start;
			return start - old;
		}

		/// <summary>
		/// Unit and Count are ignored, so an insertion point deletes nothing here, where Word
		/// deletes the next character.
		/// </summary>
		public int Delete(ref object Unit, ref object Count)
		{
			int length = end - start;
			document.text = document.text.Remove(start, length);
			end = start;
			return length;
		}

		public void InsertBefore(string Text)
		{
			document.text = document.text.Insert(start, Text);
			end += Text.Length;
		}

		/// <summary>Types text at the insertion point, which then stands after it.</summary>
		public void TypeText(string Text)
		{
			InsertBefore(Text);
			start = end;
		}

		public void Collapse(ref object Direction)
		{
			if ((WdCollapseDirection)Direction == WdCollapseDirection.wdCollapseStart)
				end = start;
			else
				start = end;
		}

		/// <summary>
		/// Any question gives 1 in this stub, while Word returns the asked information, such as the
		/// page number of the active end.
		/// </summary>
		public object get_Information(WdInformation Type)
		{
			return 1;
		}
	}

	public class KeyBindings : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList bindings = new ArrayList();

		public KeyBinding Add(WdKeyCategory KeyCategory, string Command, int KeyCode, ref object KeyCode2, ref object CommandParameter)
		{
			KeyBinding binding = new KeyBinding(this, Command, KeyCode);
			bindings.Add(binding);
			return binding;
		}

		internal void Remove(KeyBinding binding)
		{
			bindings.Remove(binding);
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(bindings).GetEnumerator();
		}
	}

	public class KeyBinding : OfficeStandIn.RemoteObject
	{
		private KeyBindings owner;
		private string command;
		private int keyCode;

		internal KeyBinding(KeyBindings owner, string command, int keyCode)
		{
			this.owner = owner;
			this.command = command;
			this.keyCode = keyCode;
		}

		public string Command { get { return command; } }
		public int KeyCode { get { return keyCode; } }

		public void Clear()
		{
			owner.Remove(this);
		}
	}
}
