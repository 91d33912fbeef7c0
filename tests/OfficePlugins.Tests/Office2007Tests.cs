/*
 * xUnit tests of the Office 2007 add-in in fresh HostRun copies, written like the 2003 tests but
 * with its own PlugDispConfig schema. A runIn list names the applications the add-in starts in,
 * and version 12.0 is required. Besides loading, placing, configuring and saving, they check the
 * Outlook demo in the explorer, an inspector and context menus, and the captions and texts the
 * tests expect from the MUI.
 */
using System.IO;
using Xunit;

namespace OfficePlugins.Tests
{
	/// <summary>The Office 2007 add-in with HelloAny and HelloOutlook, started in the stand-in host.</summary>
	public class Office2007Tests
	{
		private static HostRun AddIn()
		{
			return new HostRun("Office2007", "Office2007.PluginsFW.dll");
		}

		/// <summary>A dispatcher config with base types that the dispatcher finds beside it.</summary>
		private static void WriteConfig(HostRun run, bool local, string place, string runIn)
		{
			// deep is always true here; runIn is "*" or one application name, so WriteConfig(run,
			// false, "Bar", "Excel") loads in a separate domain, on a bar of its own, only in
			// Excel.
			run.Write("Office2007.PluginsFW.config", string.Format(
				"<PlugDispConfig locally=\"{0}\" deep=\"true\" deployIn=\"{1}\"><path>Plugins</path><type>IOfficePlugin</type>" +
				"<type>CommandBarControl</type><runIn>{2}</runIn><srcmask>*.vb</srcmask><prefix>®!you can remove this file!™</prefix></PlugDispConfig>",
				local ? "true" : "false", place, runIn));
		}

		[Fact]
		public void StartWithoutConfigWritesDefaultsAndPutsHelloAnyOnTheStandardBar()
		{
			HostRun run = AddIn();
			// The default written config has runIn "*", and in Word the Outlook-only demo must not
			// appear.
			string output = run.Run("Word", "12.0", "press OK", "bars");

			Assert.Contains("[window] Restoring configuration failed", output);
			Assert.Contains("<runIn>*</runIn>", run.ReadUnicode("Office2007.PluginsFW.config"));
			Assert.Contains("Standard\n  Plugin&s2007 [!Place for plugins 2k7 buttons!]\n    &Configure [!Configure plugins 2k7 button!]\n    Hello, Any Programs [", output);
			Assert.DoesNotContain("Hello, Outlook", output);
		}

		[Fact]
		public void OutlookGetsBothDemosSortedInTheMenuFromTheMui()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Menu", "Outlook");
			string output = run.Run("Outlook", "12.0", "bars");

			// Configure comes first, then the plugins in name order: Forward eMails, Hello, Any
			// Programs, Hello, Outlook.
			Assert.Contains("Menu Bar\n  GalsaVio Plugins for Office [!Place for plugins 2k7 buttons!]\n    &Configure [!Configure plugins 2k7 button!]\n" +
				"    Forward eMails [!Button for Forward eMails!]\n    Hello, Any Programs [!Button for Hello, Any Programs!]\n    Hello, Outlook [!Button for Hello, Outlook!]\n", output);
		}

		[Theory]
		[InlineData("Word", "11.0", "*")]
		[InlineData("Word", "12.0", "Excel")]
		public void TheAddInRunsOnlyInVersion12AndInTheAppsNamed(string app, string version, string runIn)
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Bar", runIn);
			string output = run.Run(app, version, "bars");

			Assert.DoesNotContain("Plugin&s", output);
			Assert.DoesNotContain("GalsaVio_Plugins_2007", output);
		}

		[Fact]
		public void ClickHelloAnyShowsTheBalloonFromItsMui()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Button", "*");
			Assert.Contains("Hello, Any Programs: Hello! We are in Microsoft Excel", run.Run("Excel", "12.0", "click Hello, Any Programs"));

			// An empty caption in the saved settings counts as unset.
			run.Write("Plugins/Hello, Any Programs.config", "<HelloPluginConfig caption=\"\" text=\"\" />");
			Assert.Contains("Hello, Any Programs: Hello! We are in Microsoft Excel", run.Run("Excel", "12.0", "click Hello, Any Programs"));
		}

		[Fact]
		public void HelloOutlookAnswersInExplorerInspectorAndContextMenuOfNotesAndTasks()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Button", "*");
			// Items are numbered in the order added, so 2 is the note and 3 the task. The note is
			// opened in an inspector and closed; selecting the note and the task puts Hello,
			// Outlook on the context menu, while the mail alone shows only Forward eMails.
			string output = run.Run("Outlook", "12.0", "add mail A mail", "add note A note", "add task A task",
				"click Hello, Outlook", "open 2", "click Hello, Outlook", "close",
				"select 2 3", "rightclick", "click Hello, Outlook", "select 1", "rightclick");

			Assert.Contains("Hello, Outlook: Called from Outlook\nInspector: A note", output);
			Assert.Contains("GalsaVio_Plugins_I\n  Hello, Outlook [!Button for Hello, Outlook!]\nI'm in Inspector: Subject:\nA note\n", output);
			Assert.Contains("Context Menu\n  Hello, Outlook [!Button for Hello, Outlook!]\nHello, Outlook: Called from Outlook\n" +
				"Context Menu\n  Forward eMails [!Button for Forward eMails!]\nquit", output);
		}

		[Fact]
		public void ConfigureShowsMuiTextsAndOkSavesHelloAnyForTheNextStart()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Button", "*");
			string output = run.Run("Word", "12.0", "click Configure", "select Hello, Any Programs", "set Caption Hey",
				"set Text Bye", "press OK", "bars");

			// The dialog is printed as tab pages with their controls; the About page must show the
			// version, the link and the caption.
			Assert.Contains("  TabPage: Dispatcher\n", output);
			Assert.Contains("  TabPage: Plugin settings\n", output);
			Assert.Contains("  TabPage: About\n    Label: Version 2.5.1\n    LinkLabel: Developed by GalsaVio\n    Label: Plugin&s2007\n", output);
			Assert.Contains("    Hey [!Button for Hello, Any Programs!]", output);
			Assert.Contains("caption=\"Hey\" text=\"Bye\"", run.ReadUnicode("Plugins/Hello, Any Programs.config"));
			Assert.Contains("    Hey [!Button", run.Run("Word", "12.0", "bars"));
		}

		[Fact]
		public void ConfigureCancelChangesNothingAndReloadAppliesChangedSettings()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Button", "*");
			run.Write("Plugins/deep/Vb7.vb", Vb7);
			string output = run.Run("Word", "12.0", "click Configure", "set LoadDeep false", "press Cancel",
				"click Configure", "press Reload", "bars", "click Configure", "set LoadDeep false", "press Reload", "bars");

			// As in the 2003 tests, bars[1] follows Cancel and Reload with deep still true, and
			// bars[2] follows deep false and Reload, where the deep source is no longer found.
			string[] bars = output.Split(new string[] { "Menu Bar\n" }, System.StringSplitOptions.None);
			Assert.Contains("VB Seven [", bars[1]);
			Assert.DoesNotContain("VB Seven [", bars[2]);
			Assert.Contains("deep=\"false\"", run.ReadUnicode("Office2007.PluginsFW.config"));
		}

		/// <summary>
		/// VB source of a plugin named "VB Seven" built on the 2007 OfficePlugin.
		/// </summary>
		private const string Vb7 = "Imports GalsaVio.Office2007.PluginsFW\n<PlugName(\"VB Seven\")> Public Class Vb7\n  Inherits OfficePlugin\n  Public Overrides Sub DoAction()\n    ShowMsg(\"VB in \" & appName, Name)\n  End Sub\nEnd Class\n";

		/// <summary>A plugin that asks a yes/no question and tells the answer that ShowMsg gave it.</summary>
		private const string Ask = "Imports GalsaVio.Office2007.PluginsFW\nImports Microsoft.Office.Core\n<PlugName(\"Ask\")> Public Class Ask\n  Inherits OfficePlugin\n" +
			"  Public Overrides Sub DoAction()\n    ShowMsg(\"You pressed \" & ShowMsg(\"Sure?\", Name, MsoButtonSetType.msoButtonSetYesNo).ToString(), Name)\n  End Sub\nEnd Class\n";

		[Fact]
		public void VbSourcesFromDeepFoldersLoadInASeparateDomain()
		{
			HostRun run = AddIn();
			WriteConfig(run, false, "Bar", "Excel");
			run.Write("Plugins/deep/er/Vb7.vb", Vb7);
			run.Write("Plugins/Ask.vb", Ask);
			// press No answers the Ask question, so msoBalloonButtonNo is expected.
			string output = run.Run("Excel", "12.0", "click VB Seven", "click Hello, Any Programs", "click Ask", "press No");

			Assert.Contains("VB Seven: VB in Microsoft Excel", output);
			Assert.Contains("Hello, Any Programs: Hello! We are in Microsoft Excel", output);
			Assert.Contains("Ask: You pressed msoBalloonButtonNo", output);
			Assert.DoesNotContain("[window]", output);
		}

		[Fact]
		public void QuitSavesSettingsAndRemovesTheControl()
		{
			HostRun run = AddIn();
			WriteConfig(run, true, "Bar", "*");
			// With no commands the host only quits; nothing named Plugin may be left, and the
			// Hello settings file must exist.
			string output = run.Run("Excel", "12.0");

			Assert.DoesNotContain("Plugin", output.Substring(output.IndexOf("quit; bars left:")));
			Assert.True(File.Exists(Path.Combine(run.Plugins, "Hello, Any Programs.config")));
		}
	}
}
