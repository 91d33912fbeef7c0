// Stand-in for the VBA extensibility library (Microsoft.Vbe.Interop): the Normal template's VBA
// project with its modules' code, and a runner for the few statements that the add-ins write:
// module variables set and read, a function's value, a control executed by tag.
using System;
using System.Collections;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Vbe.Interop
{
	public enum vbext_ComponentType { vbext_ct_StdModule = 1 }

	public class VBE : OfficeStandIn.RemoteObject
	{
		private VBProjects projects = new VBProjects();

		public VBProjects VBProjects { get { return projects; } }

		/// <summary>Runs the Sub or Function of that name in any module; a Function gives its value.</summary>
		internal object Run(string name, CommandBars bars)
		{
			foreach (VBProject project in projects)
				foreach (VBComponent component in project.VBComponents)
				{
					object result;
					if (component.CodeModule.Run(name, bars, out result))
						return result;
				}
			throw new ArgumentException("The macro " + name + " cannot be found.");
		}
	}

	public class VBProjects : OfficeStandIn.RemoteObject, IEnumerable
	{
		/// <summary>
		/// Only a project named Normal is ever present here, while the VBE's collection holds every
		/// open project.
		/// </summary>
		private ArrayList projects = new ArrayList(new object[] { new VBProject("Normal") });

		/// <summary>
		/// Only a project name is matched here, unlike the VBE, whose Item also takes a one-based
		/// number.
		/// </summary>
		public VBProject Item(object index)
		{
			foreach (VBProject project in projects)
				if (project.Name == (string)index)
					return project;
			throw new ArgumentException("Subscript out of range");
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(projects).GetEnumerator();
		}
	}

	public class VBProject : OfficeStandIn.RemoteObject
	{
		private string name;
		private VBComponents components = new VBComponents();

		internal VBProject(string name)
		{
			this.name = name;
		}

		public string Name { get { return name; } }
		public VBComponents VBComponents { get { return components; } }
	}

	public class VBComponents : OfficeStandIn.RemoteObject, IEnumerable
	{
		private ArrayList components = new ArrayList();

		public VBComponent Item(object index)
		{
			foreach (VBComponent component in components)
				if (component.Name == (string)index)
					return component;
			throw new ArgumentException("Subscript out of range");
		}

		public VBComponent Add(vbext_ComponentType ComponentType)
		{
			VBComponent component = new VBComponent("Module" + (components.Count + 1));
			components.Add(component);
			return component;
		}

		public IEnumerator GetEnumerator()
		{
			return new ArrayList(components).GetEnumerator();
		}
	}

	public class VBComponent : OfficeStandIn.RemoteObject
	{
		private CodeModule code = new CodeModule();

		internal VBComponent(string name)
		{
			Name = name;
		}

		public string Name { get; set; }
		public CodeModule CodeModule { get { return code; } }
	}

	public class CodeModule : OfficeStandIn.RemoteObject
	{
		private ArrayList lines = new ArrayList();
		private Hashtable variables = new Hashtable(StringComparer.OrdinalIgnoreCase);

		public int CountOfLines { get { return lines.Count; } }

		public void DeleteLines(int StartLine, int Count)
		{
			lines.RemoveRange(StartLine - 1, Count);
		}

		public void AddFromString(string String)
		{
			// The text is always appended at the end of the module here, whereas the VBE's
			// AddFromString inserts it before the module's first procedure.
			lines.AddRange(String.Replace("\r\n", "\n").Split('\n'));
		}

		public string get_Lines(int StartLine, int Count)
		{
			return string.Join("\r\n", (string[])lines.GetRange(StartLine - 1, Count).ToArray(typeof(string)));
		}

		/// <summary>Runs the procedure if this module has it.</summary>
		internal bool Run(string name, CommandBars bars, out object result)
		{
			result = null;
			int at = FindProcedure(name);
			if (at < 0)
				return false;
			for (int i = at + 1; i < lines.Count; i++)
			{
				string line = ((string)lines[i]).Trim();
				Match assign = Regex.Match(line, @"^(\w+) = (-?\w+)$");
				Match execute = Regex.Match(line, "^CommandBars\\.FindControl\\(Tag:=\"(.*)\"\\)\\.Execute$");
				if (line.StartsWith("End ", StringComparison.OrdinalIgnoreCase))
					return true;
				if (assign.Success)
				{
					int number;
					object value = int.TryParse(assign.Groups[2].Value, out number) ? number : (variables[assign.Groups[2].Value] ?? 0);
					if (string.Compare(assign.Groups[1].Value, name, true) == 0)
						result = value;
					else
						variables[assign.Groups[1].Value] = value;
				}
				else if (execute.Success)
					bars.FindControl(null, null, execute.Groups[1].Value, null).Execute();
				else if (line != "" && !line.StartsWith("'"))
					throw new NotSupportedException("The stand-in VBA cannot run: " + line);
			}
			return true;
		}

		private int FindProcedure(string name)
		{
			for (int i = 0; i < lines.Count; i++)
				if (Regex.IsMatch(((string)lines[i]).Trim(), "^(Sub|Function) " + Regex.Escape(name) + @"\(\)", RegexOptions.IgnoreCase))
					return i;
			return -1;
		}
	}
}
