/*
 * xUnit tests that each run the Office 2003 add-in in a fresh HostRun copy, sometimes after
 * writing a dispatcher config and VB sources into it. They type host commands such as bars, click,
 * select, set and press, then check the printed lines: "[window]" lines for dialogs, the indented
 * bar tree, and "Name: text" balloons. Several tests run the host twice on the same copy to see
 * what the first start saved or what a changed config does.
 */
using System.IO;
using Xunit;

namespace OfficePlugins.Tests
{
	/// <summary>The Office 2003 add-in with HelloWrd, started in the stand-in host.</summary>
	public class Office2003Tests
	{
		/// <summary>
		/// VB source of a plugin named "VB Hello" that shows a message with appName; tests put it
		/// into Plugins so that it is compiled from source.
		/// </summary>
		private const string Vb = "Imports GalsaVio.Office2003\n<PlugName(\"VB Hello\")> Public Class VbHello\n  Inherits OfficePlugin\n  Public Overrides Sub DoAction()\n    ShowMsg(\"Hello from VB in \" & appName, Name)\n  End Sub\nEnd Class\n";

		private static HostRun AddIn()
		{
			return new HostRun("Office2003", "Office2003.Plugins.dll");
		}

		/// <summary>A dispatcher config with base types that the dispatcher finds beside it.</summary>
		private static void WriteConfig(HostRun run, bool local, bool deep, string place)
		{
			// The flags go in lowercase, so WriteConfig(run, true, false, "Button") gives
			// LoadLocally="true" LoadDeep="false" DeployPluginsIn="Button".
			run.Write("Office2003.Plugins.config", string.Format(
				"<cfg LoadLocally=\"{0}\" LoadDeep=\"{1}\" DeployPluginsIn=\"{2}\"><path>Plugins</path>" +
				"<type>PluginList</type><type>CommandBarControl</type><srcmask>*.vb</srcmask><GenericDllPrefix>®!you can remove this file!™</GenericDllPrefix></cfg>",
				local ? "true" : "false", deep ? "true" : "false", place));
		}

		[Fact]
		public void StartWithoutConfigWritesDefaultsAndPutsHelloOnTheStandardBar()
		{
			HostRun run = AddIn();
			// With no config the test expects a failed restore message, answers it with press OK,
			// and expects defaults with DeployPluginsIn="Button" to be written.
			string output = run.Run("Word", "11.0", "press OK", "bars");

			Assert.Contains("[window] Restoring configuration failed", output);
			Assert.Contains("DeployPluginsIn=\"Button\"", run.ReadUnicode("Office2003.Plugins.config"));
			Assert.Contains("Standard\n  Plugin&s [!Place for plugins buttons!]\n    &Configure [!Configure plugins button!]\n    Hello, Any Programs [", output);
		}

		[Theory]
		[InlineData("Excel", "Bar", "GalsaVio_Plugins\n  Plugin&s")]
		[InlineData("Outlook", "Menu", "Menu Bar\n  .Net Plugin(s)")]
		public void ConfigReadAtStartPlacesTheControl(string app, string place, string expected)
		{
			HostRun run = AddIn();
			// Excel with "Bar" expects a GalsaVio_Plugins bar of its own, and Outlook with "Menu"
			// a ".Net Plugin(s)" entry on the Menu Bar.
			WriteConfig(run, true, true, place);
			string output = run.Run(app, "11.0", "bars");

			// With a config present, no dialog line may appear.
			Assert.DoesNotContain("[window]", output);
			Assert.Contains(expected, output);
			Assert.Contains("Hello, Any Programs [!Button for Hello, Any Programs!]", output);
		}

		[Fact]
		public void ClickHelloShowsTheBalloonWithTheHostName()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, true, "Button");
			Assert.Contains("Sample Hello plugin: We are in Microsoft Excel", run.Run("Excel", "11.0", "click Hello, Any Programs"));

			// Empty caption and text in the saved settings count as unset.
			run.Write("Plugins/Hello, Any Programs.config", "<HelloPluginConfig caption=\"\" text=\"\" />");
			Assert.Contains("Sample Hello plugin: We are in Microsoft Excel", run.Run("Excel", "11.0", "click Hello, Any Programs"));
		}

		[Fact]
		public void VbSourcesCompileAndLoadFromDeepFolders()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, true, "Button");
			run.Write("Plugins/deep/er/VbHello.vb", Vb);
			// The source sits two folders below Plugins, so it loads only with LoadDeep true; the
			// second run on the same copy turns LoadDeep off and the control is gone.
			Assert.Contains("VB Hello: Hello from VB in Microsoft Word", run.Run("Word", "11.0", "click VB Hello"));

			WriteConfig(run, true, false, "Button");
			Assert.Contains("no control VB Hello", run.Run("Word", "11.0", "click VB Hello"));
		}

		[Fact]
		public void BrokenSourcesLeaveALogAndAMessage()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, false, "Button");
			run.Write("Plugins/Bad.vb", "Public Class Bad\n  Inherits Nope\nEnd Class\n");
			run.Write("Plugins/Script.js", "var x = 1;\n");
			// Besides the compile error on Bad.vb, each broken source must leave a .log beside it,
			// and the Hello plugin must still load.
			string output = run.Run("Word", "11.0", "press OK", "press OK", "press OK", "bars");

			Assert.Contains("Compilation error(s) in file\n" + Path.Combine(run.Plugins, "Bad.vb"), output);
			Assert.Contains("'Nope' is not defined", run.ReadUnicode("Plugins/Bad.vb.log"));
			Assert.Contains("JScript .NET is not available here", run.ReadUnicode("Plugins/Script.js.log"));
			Assert.Contains("Hello, Any Programs [", output);
		}

		/// <summary>A plugin that asks a yes/no question and tells the answer that ShowMsg gave it.</summary>
		private const string Ask = "Imports GalsaVio.Office2003\nImports Microsoft.Office.Core\n<PlugName(\"Ask\")> Public Class Ask\n  Inherits OfficePlugin\n" +
			"  Public Overrides Sub DoAction()\n    ShowMsg(\"You pressed \" & ShowMsg(\"Sure?\", Name, MsoButtonSetType.msoButtonSetYesNo).ToString(), Name)\n  End Sub\nEnd Class\n";

		[Fact]
		public void PluginsInASeparateDomainAnswerTheirButtons()
		{
			HostRun run = AddIn();
			// local false loads the plugins in a separate domain; press Yes answers the Ask
			// question, giving msoBalloonButtonYes.
			WriteConfig(run, false, true, "Button");
			run.Write("Plugins/VbHello.vb", Vb);
			run.Write("Plugins/Ask.vb", Ask);
			string output = run.Run("Outlook", "11.0", "click Hello, Any Programs", "click VB Hello", "click Ask", "press Yes");

			Assert.Contains("Sample Hello plugin: We are in Outlook", output);
			Assert.Contains("VB Hello: Hello from VB in Outlook", output);
			Assert.Contains("Ask: You pressed msoBalloonButtonYes", output);
			Assert.DoesNotContain("[window]", output);
		}

		[Fact]
		public void ConfigureOkRenamesAndSavesTheCaptionForTheNextStartInASeparateDomain()
		{
			HostRun run = AddIn();
			WriteConfig(run, false, true, "Button");
			// The dialog prints the settings, PathWithPlugins among them; pressing OK renames the
			// button, saves the caption into the plugin's config and keeps it for the second
			// start.
			string output = run.Run("Excel", "11.0", "click Configure", "select Hello, Any Programs", "set Caption Hi there", "press OK", "bars");

			Assert.DoesNotContain("[window] Config ", output);
			Assert.Contains("  PathWithPlugins = {Plugins}", output);
			Assert.Contains("    Hi there [!Button for Hello, Any Programs!]", output);
			Assert.Contains("caption=\"Hi there\"", run.ReadUnicode("Plugins/Hello, Any Programs.config"));
			Assert.Contains("    Hi there [!Button", run.Run("Excel", "11.0", "bars"));
		}

		[Fact]
		public void ConfigureCancelChangesNothingAndReloadAppliesChangedSettings()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, true, "Button");
			run.Write("Plugins/deep/VbHello.vb", Vb);
			string output = run.Run("Word", "11.0", "click Configure", "set LoadDeep false", "press Cancel",
				"click Configure", "press Reload", "bars", "click Configure", "set LoadDeep false", "press Reload", "bars");

			// Each bar dump holds "Menu Bar", so bars[1] is the dump after Cancel and Reload,
			// where LoadDeep is still true and VB Hello stays, and bars[2] the one after LoadDeep
			// false and Reload.
			string[] bars = output.Split(new string[] { "Menu Bar\n" }, System.StringSplitOptions.None);
			Assert.Contains("VB Hello [", bars[1]);
			Assert.DoesNotContain("VB Hello [", bars[2]);
			Assert.Contains("LoadDeep=\"false\"", run.ReadUnicode("Office2003.Plugins.config"));
		}

		[Fact]
		public void QuitSavesSettingsAndRemovesTheControl()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, true, "Bar");
			// With no commands the host only quits; nothing named Plugin may be left after the
			// "quit; bars left:" line.
			string output = run.Run("Word", "11.0");

			Assert.DoesNotContain("Plugin", output.Substring(output.IndexOf("quit; bars left:")));
			Assert.True(File.Exists(Path.Combine(run.Plugins, "Hello, Any Programs.config")));
		}
	}
}
