using System;
using System.Collections;
using System.Windows.Forms;

using Office = Microsoft.Office.Core;
using Microsoft.Office.Interop;

namespace GalsaVio.Office2003
{
  /// <summary>
  /// Damn Word object model doesn't provide programable PopUp menu, so create it...
  /// </summary>
  public class WordCtxMenu
  {
		wordPlugin owner = null;
    private string m_ModuleName="";
    private string m_ProjName="";

    private string ChoicedWord="";
    private int MaxMenuCount = 13;

    object omissing = System.Reflection.Missing.Value;

    #region Module functions
    public WordCtxMenu(Microsoft.Office.Interop.Word.Application word, int MaxMenuCount, wordPlugin Owner)
    {
      this.MaxMenuCount = MaxMenuCount;
      owner = Owner;
      CreateModule();
    }

    public int MaxLen
    {
      get{return MaxMenuCount;}
    }
    private void CreateModule()
    {
      // OK, try to create temporary module, that will accept user's choice from context menu
      string ActiveTemplateName = owner.word.NormalTemplate.Name;
      
      int dotPos = ActiveTemplateName.ToLower().LastIndexOf(".dot");
      if (dotPos >= 0)
        ActiveTemplateName = ActiveTemplateName.Substring(0, dotPos);
      Microsoft.Vbe.Interop.VBProject vbproject;
      try
      {
        vbproject = owner.word.VBE.VBProjects.Item(ActiveTemplateName);
      }
      catch( Exception e )
      {
        owner.ShowMsg(e.ToString(),"VBE project");
        return;
      }

      m_ProjName = ActiveTemplateName;

      string ModName = "WordCtxMenuModule";
      string ModDescr = "\r\n'*** TTT\r\n'*** Do not edit this module ***\r\n'*** generated for plugin ### ***\r\n'"
        .Replace("###", owner.Name).Replace("TTT", DateTime.Now.ToString());

      Microsoft.Vbe.Interop.VBComponent vbcomp=null;
      try
      {
        vbcomp = vbproject.VBComponents.Item(ModName);
      }
      catch{}
      
      if (vbcomp==null)
			{
				try
				{
					vbcomp = vbproject.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule);
					vbcomp.Name = ModName;
				}
				catch( Exception e )
				{
					owner.ShowMsg(e.Message,"Error",Office.MsoButtonSetType.msoButtonSetOK,Office.MsoIconType.msoIconAlertCritical);
					return;
				}
			}
      
      m_ModuleName = ModName;

      Microsoft.Vbe.Interop.CodeModule cm=vbcomp.CodeModule;
      cm.DeleteLines(1,cm.CountOfLines);
      cm.AddFromString(ModDescr);

      #region code generation
			cm.AddFromString( CodeText(25) );
      #endregion
    }

    private string CodeText(int MenuPosCount)
    {
      string ss = "Dim NChoice As Integer";
      ss = ss + "\r\nSub miMinusOne()";
      ss = ss + "\r\nNChoice = -1";	
      ss = ss + "\r\nEnd Sub";
      ss = ss + "\r\nFunction GetChoiceVal() As Integer";
      ss = ss + "\r\nGetChoiceVal = NChoice";	
      ss = ss + "\r\nEnd Function";


      for(int iLoop=0;iLoop < MenuPosCount;iLoop++)
      {
        ss += "\r\nSub mi" + iLoop.ToString() + "()";	
        ss += "\r\nNChoice = " + iLoop.ToString();	
        ss += "\r\nEnd Sub";
      }
      return ss;
    }


    private string GetUniqueModuleName(Microsoft.Vbe.Interop.VBProject Project, string prefix)
    {
			string s = prefix;
			int i=0;
			string genStr = "generated for plugin ***".Replace("***",owner.Name);
			try
			{
				while (true)
				{
					Microsoft.Vbe.Interop.VBComponent vbcomp = Project.VBComponents.Item(s);
					Microsoft.Vbe.Interop.CodeModule cm=vbcomp.CodeModule;
					string comments = cm.get_Lines(1,cm.CountOfLines);
					if (comments.IndexOf(genStr)!=-1)
					{
						return s;
					}
					i++;
					s = prefix+i.ToString();
				}
			}
			catch{}
			return s;
    }
    #endregion

    public string GetValue(ArrayList WordsList)
    {
      Microsoft.Office.Core.CommandBars cb=owner.word.CommandBars;
      // Temporary, and deleted once the choice is read, so the next call can add it again.
      Microsoft.Office.Core.CommandBar PopUpMenu=cb.Add("ChoiceMenu",Microsoft.Office.Core.MsoBarPosition.msoBarPopup,omissing,true);
      Microsoft.Office.Core.CommandBarButton tempButton;
			
      int Count=0;
      for(Count=0;Count<MaxMenuCount && Count<WordsList.Count;Count++)
      {
        tempButton=(Microsoft.Office.Core.CommandBarButton)PopUpMenu.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton,omissing,omissing,omissing,omissing);
        tempButton.Caption = (string)WordsList[Count];
        tempButton.Tag = (string)WordsList[Count];
        tempButton.OnAction = "mi"+Count.ToString();
      }

      ChoicedWord = "";

      owner.word.Run("miMinusOne", ref omissing, ref omissing ,ref omissing,
          ref omissing,ref omissing,ref omissing ,ref omissing,ref omissing ,
          ref omissing,ref omissing ,ref omissing,ref omissing,ref omissing ,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing);

      owner.word.Selection.get_Information(Microsoft.Office.Interop.Word.WdInformation.wdActiveEndPageNumber);
      int Left=0;
      int Top=0;
      int Width=0;
      int Height=0;
      owner.word.Selection.Document.ActiveWindow.GetPoint(out Left,out Top,out Width,out Height, owner.word.Selection.Range);
      PopUpMenu.ShowPopup(Left+Width,Top+Height);

      object oRes=owner.word.Run("GetChoiceVal", ref omissing, ref omissing ,ref omissing,
          ref omissing,ref omissing,ref omissing ,ref omissing,ref omissing ,
          ref omissing,ref omissing ,ref omissing,ref omissing,ref omissing ,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing ,ref omissing,ref omissing ,ref omissing,
          ref omissing,ref omissing);
      PopUpMenu.Delete();
      
      int Choice=-1;
      if (oRes!=null)
      {
        try
          {Choice=Convert.ToInt32(oRes);}
        catch(Exception e)
        {
          owner.ShowMsg(e.Message,"Choice");
        }
      }

      if (Choice>-1)
      {
        ChoicedWord = (string)WordsList[Choice];
      }
      
      return ChoicedWord;
    }
  }
}
