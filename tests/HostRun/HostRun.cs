/*
 * Copies an add-in's dist folder into a fresh temp folder and starts OfficeHost.exe under mono
 * with the chosen application, version and add-in DLL. Commands are written to the host's standard
 * input one per line, and standard output and error are gathered into one text. A test makes one
 * instance, may Write files into Dir first, then calls Run once or more; files left by one run
 * stay for the next, which is how settings saved at quit are checked at the next start.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace OfficePlugins.Tests
{
	/// <summary>
	/// A copy of one add-in's dist folder, started in the stand-in host with typed commands.
	/// </summary>
	public class HostRun
	{
		public static readonly string Root = FindRoot();
		public readonly string Dir;
		public readonly string AddIn;

		public HostRun(string addInFolder, string addInDll)
		{
			// The GUID in "N" form is 32 hex digits without dashes, so each instance gets a folder
			// of its own.
			Dir = Path.Combine(Path.GetTempPath(), "addin-" + Guid.NewGuid().ToString("N"));
			Copy(Path.Combine(Root, "dist/" + addInFolder), Dir);
			// Every config file, nested ones included, is removed so that a run sees only what the
			// test writes and otherwise starts from the add-in's defaults.
			foreach (string config in Directory.GetFiles(Dir, "*.config", SearchOption.AllDirectories))
				File.Delete(config);
			AddIn = Path.Combine(Dir, addInDll);
		}

		public string Plugins { get { return Path.Combine(Dir, "Plugins"); } }

		/// <summary>Starts the host, types the commands (then quit) and returns all it printed.</summary>
		public string Run(string app, string version, params string[] commands)
		{
			ProcessStartInfo start = new ProcessStartInfo("mono",
				string.Format("\"{0}\" {1} {2} \"{3}\"", Path.Combine(Root, "dist/OfficeHost/OfficeHost.exe"), app, version, AddIn));
			start.UseShellExecute = false;
			start.RedirectStandardInput = true;
			start.RedirectStandardOutput = true;
			start.RedirectStandardError = true;
			// The stubs folder comes first on PATH, and MONO_PATH lets assemblies in Dir and
			// Plugins be found.
			start.EnvironmentVariables["PATH"] = Path.Combine(Root, "stubs") + ":" + Environment.GetEnvironmentVariable("PATH");
			start.EnvironmentVariables["MONO_PATH"] = Dir + ":" + Plugins;
			Process host = Process.Start(start);
			StringBuilder output = new StringBuilder();
			// The two handlers run on other threads, so both append under the same lock; lines of
			// the two streams interleave in the order they arrive.
			host.OutputDataReceived += delegate(object s, DataReceivedEventArgs e) { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
			host.ErrorDataReceived += delegate(object s, DataReceivedEventArgs e) { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
			host.BeginOutputReadLine();
			host.BeginErrorReadLine();
			foreach (string command in commands)
				host.StandardInput.WriteLine(command);
			// After quit, closing standard input ends the host's input.
			host.StandardInput.WriteLine("quit");
			host.StandardInput.Close();
			// After 120 seconds the host is killed and the output so far goes into the exception.
			if (!host.WaitForExit(120000))
			{
				host.Kill();
				throw new TimeoutException("host hung:\n" + output);
			}
			// The call without a timeout also waits until the asynchronous output handlers have
			// finished, so no last line is lost.
			host.WaitForExit();
			lock (output) return output.ToString();
		}

		public string ReadUnicode(string relativePath)
		{
			// File.ReadAllText picks the encoding from a byte order mark and reads UTF-8 without
			// one.
			return File.ReadAllText(Path.Combine(Dir, relativePath));
		}

		public void Write(string relativePath, string text)
		{
			string path = Path.Combine(Dir, relativePath);
			// Parent folders are made first, so a test can write "Plugins/deep/er/VbHello.vb"
			// directly.
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			File.WriteAllText(path, text);
		}

		private static void Copy(string from, string to)
		{
			Directory.CreateDirectory(to);
			foreach (string file in Directory.GetFiles(from))
				File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
			foreach (string dir in Directory.GetDirectories(from))
				Copy(dir, Path.Combine(to, Path.GetFileName(dir)));
		}

		private static string FindRoot()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			while (!File.Exists(Path.Combine(dir, "OfficePlugins.slnx")))
				dir = Path.GetDirectoryName(dir.TrimEnd('/'));
			return dir;
		}
	}
}
