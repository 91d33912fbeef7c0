using System;
using Microsoft.Office.Core;
using Word = Microsoft.Office.Interop.Word;

namespace GalsaVio.Office2003
{
	/// <summary>
	/// Base for Word plugins: word is the host's application; a ContextMenu attribute gives the
	/// plugin a choice popup (menu), a ShortKey attribute binds the key to the plugin's action
	/// through a macro of the Normal template. Settings are restored when the host is handed in
	/// and saved when it is taken away.
	/// </summary>
	[PlugDescr("Specific plugin for MS Word")]
	[LoadIn("Word")]
	public abstract class wordPlugin : OfficePlugin
	{
		private const string KeysModuleName = "WordPluginsKeys";

		protected internal Word.Application word = null;
		protected WordCtxMenu menu = null;
		private int keyCode = 0;

		public override void InitializePlugin(object App, CommandBarControl Menu)
		{
			base.InitializePlugin(App, Menu);
			if (oApp != null)
			{
				word = (Word.Application)oApp;
				ContextMenuAttribute ctx = (ContextMenuAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ContextMenuAttribute));
				if (ctx != null)
					menu = new WordCtxMenu(word, ctx.MaxLen, this);
				ShortKeyAttribute key = (ShortKeyAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ShortKeyAttribute));
				if (key != null)
					BindKey(key.Value);
				RestoreConfig();
			}
			else
			{
				UnbindKey();
				SaveConfig();
			}
		}

		/// <summary>
		/// A macro in the Normal template executes the plugin's button (found by its tag), and the
		/// key is bound to that macro.
		/// </summary>
		private void BindKey(KbdKey key)
		{
			string macro = "Run" + GetType().Name;
			Microsoft.Vbe.Interop.VBComponents modules = word.VBE.VBProjects.Item("Normal").VBComponents;
			Microsoft.Vbe.Interop.VBComponent module;
			try
			{
				module = modules.Item(KeysModuleName);
			}
			catch
			{
				module = modules.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule);
				module.Name = KeysModuleName;
			}
			// A reload finds the macro written at the first start.
			if (module.CodeModule.get_Lines(1, module.CodeModule.CountOfLines).IndexOf("Sub " + macro + "()") == -1)
				module.CodeModule.AddFromString(string.Format("Sub {0}()\r\nCommandBars.FindControl(Tag:=\"{1}\").Execute\r\nEnd Sub", macro, Menu_Item.Tag));

			object shift = key.Shift ? Word.WdKey.wdKeyShift : (object)0;
			object ctrl = key.Ctrl ? Word.WdKey.wdKeyControl : (object)0;
			object alt = key.Alt ? Word.WdKey.wdKeyAlt : (object)0;
			Word.WdKey main = key.Key == " " ? Word.WdKey.wdKeySpacebar : (Word.WdKey)key.Key.ToUpper()[0];
			keyCode = word.BuildKeyCode(main, ref shift, ref ctrl, ref alt);

			object missing = System.Reflection.Missing.Value;
			word.CustomizationContext = word.NormalTemplate;
			word.KeyBindings.Add(Word.WdKeyCategory.wdKeyCategoryMacro, macro, keyCode, ref missing, ref missing);
		}

		private void UnbindKey()
		{
			if (word == null || keyCode == 0)
				return;
			foreach (Word.KeyBinding binding in word.KeyBindings)
				if (binding.KeyCode == keyCode)
					binding.Clear();
			keyCode = 0;
		}
	}
}
