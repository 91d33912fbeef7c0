using System.IO;
using Xunit;

namespace OfficePlugins.Tests
{
	/// <summary>Word completion (Word2003CW) in the Office 2003 add-in, started in the stand-in Word.</summary>
	public class Word2003CWTests
	{
		/// <summary>
		/// The last part "alph" fits the three earlier words alpha, alphabet and alphanumeric, but
		/// not beta.
		/// </summary>
		private const string Text = "type alpha alphabet alphanumeric beta alph";

		private static HostRun AddIn()
		{
			HostRun run = new HostRun("Office2003", "Office2003.Plugins.dll");
			// This config has only the path and flags, with no type list or source mask.
			run.Write("Office2003.Plugins.config", "<cfg LoadLocally=\"true\" LoadDeep=\"true\" DeployPluginsIn=\"Button\"><path>Plugins</path></cfg>");
			return run;
		}

		[Fact]
		public void CtrlSpaceOffersTheFittingWordsAndPutsTheChoiceIn()
		{
			HostRun run = AddIn();
			string output = run.Run("Word", "11.0", Text, "key Ctrl+Space", "click alphabet", "doc");

			Assert.Contains("[popup] ChoiceMenu\n  alpha [alpha]\n  alphabet [alphabet]\n  alphanumeric [alphanumeric]\n", output);
			// Choosing alphabet replaces "alph", and the insertion point stands after the word.
			Assert.Contains("[doc] alpha alphabet alphanumeric beta alphabet|\\r", output);

			output = run.Run("Word", "11.0", Text, "key Ctrl+Space", "escape", "doc");
			Assert.Contains("[doc] alpha alphabet alphanumeric beta alph|\\r", output);
			// The popup is Word's bar only while it is shown.
			Assert.DoesNotContain("ChoiceMenu", output.Substring(output.IndexOf("quit; bars left:")));
		}

		[Theory]
		[InlineData("type alpha beta alph", "[doc] alpha beta alpha|\\r", null)]
		[InlineData("type alpha beta gamm", "[doc] alpha beta gamm|\\r", "[status] Suitable words are not found")]
		[InlineData("type alpha beta alp", "[doc] alpha beta alp|\\r", null)]
		public void OneWordGoesInWithoutAskingAndNoneOrTooShortLeavesTheText(string type, string doc, string status)
		{
			string output = AddIn().Run("Word", "11.0", type, "key Ctrl+Space", "doc");

			Assert.DoesNotContain("[popup]", output);
			Assert.Contains(doc, output);
			if (status != null)
				Assert.Contains(status, output);
			else
				Assert.DoesNotContain("Suitable words", output);
		}

		[Fact]
		public void ThePluginsButtonDoesWhatTheKeyDoes()
		{
			string output = AddIn().Run("Word", "11.0", "type alpha beta alph", "click Complete Word 2003", "doc");
			Assert.Contains("[doc] alpha beta alpha|\\r", output);
		}

		[Fact]
		public void Word12FindsTheWordsThroughItsWords()
		{
			string output = AddIn().Run("Word", "12.0", Text, "key Ctrl+Space", "click alphanumeric", "doc");

			Assert.Contains("[popup] ChoiceMenu\n  alpha [alpha]\n  alphabet [alphabet]\n  alphanumeric [alphanumeric]\n", output);
			Assert.Contains("[doc] alpha alphabet alphanumeric beta alphanumeric|\\r", output);
		}

		[Fact]
		public void ConfigureChangesAreSavedUsedAndReadAtTheNextStart()
		{
			HostRun run = AddIn();
			string output = run.Run("Word", "11.0", "autotext alpaca", "type beta alp", "click Configure",
				"select Complete Word 200&3", "show", "set WordPartLen 3", "set SearchAutoText True", "press OK", "key Ctrl+Space", "doc");

			Assert.Contains("    SearchRegionSize = 10000\n", output);
			Assert.Contains("[doc] beta alpaca|\\r", output);
			Assert.Contains("partlen=\"3\"", run.ReadUnicode("Plugins/Complete Word 200&3.config"));

			output = run.Run("Word", "11.0", "autotext alpaca", "type beta alp", "key Ctrl+Space", "doc");
			Assert.Contains("[doc] beta alpaca|\\r", output);
		}

		[Fact]
		public void QuitSavesTheSettingsAndUnbindsTheKey()
		{
			HostRun run = AddIn();
			// Quitting must leave no key binding behind and must save the plugin's settings file.
			string output = run.Run("Word", "11.0", "bars");

			Assert.DoesNotContain("key binding left", output);
			Assert.True(File.Exists(Path.Combine(run.Plugins, "Complete Word 200&3.config")));
		}
	}
}
