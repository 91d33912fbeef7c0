/*
 * Completes a partly typed word at the Word caret. On the hotkey, DoAction takes the characters
 * back to the nearest separator as a prefix. GetReplacement then gathers distinct, longer words
 * that start with that prefix, case-insensitively, from a window of the document and optionally
 * from AutoText entry names. The fragment is replaced by the single match or by the one picked
 * from a menu. Settings live in a WordCWConfig: the Config setter and RestoreConfig copy its
 * values into plugin fields, which the search then reads.
 */
using System;
using System.Collections;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel;
using System.Diagnostics;
using Microsoft.Office.Core;
using Office = Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Word = Microsoft.Office.Interop.Word;

namespace GalsaVio.Office2003
{
	[ShortKey("^ "),ContextMenu(13),PlugName("Complete Word 200&3")]
    public class Word2003CW : wordPlugin
	{

        /// <summary>
        /// Characters that end a word, used both to find the start of the typed fragment and to
        /// split text into candidate words.
        /// </summary>
        string Separators = " \t\r\n\a,.-+*/|\\:&^%$#@!?<>[]{}()";
        /// <summary>
        /// Minimum fragment length before any search runs; candidates must be strictly longer than
        /// the fragment.
        /// </summary>
        int WordPartLen = 4;
        int MaxCounter = 13;
        /// <summary>
        /// Number of characters searched around the caret; zero or less means the whole document.
        /// </summary>
        int SearchRegionSize = 10000;
        bool SearchAutoTextFirst = false;
        bool SearchAutoText = false;
        Object omissing = System.Reflection.Missing.Value;
        /// <summary>
        /// Holds the menu result between the menu call and the return in GetReplacement.
        /// </summary>
        string ChoicedWord = "";
        WordCWConfig config = new WordCWConfig();


        #region Implementation of methods


        /// <summary>
        /// Escapes regex metacharacters so the typed fragment is matched literally, for example
        /// "a.b" becomes "a\.b". The lookup table is built on the first call and kept in the static
        /// PatternCache, so later calls and other instances reuse it.
        /// </summary>
        private string Str2pattern(string str)
        {
            // The table stores an index per character, and the switch below maps each index to its
            // escaped form.
            if (PatternCache.EscapeMap == null)
            {
                Hashtable symbols = new Hashtable(20, 0.5f);
                symbols.Add(".", 0);
                symbols.Add("+", 1);
                symbols.Add("*", 2);
                symbols.Add("|", 3);
                symbols.Add("\\", 4);
                symbols.Add("[", 5);
                symbols.Add("]", 6);
                symbols.Add("(", 7);
                symbols.Add(")", 8);
                symbols.Add("?", 9);
                PatternCache.EscapeMap = symbols;
            }

            string res = "";
            // Each character is looked up in the table; characters not in the table are copied
            // unchanged.
            for (int i = 0; i < str.Length; i++)
            {
                string ch = str.Substring(i, 1);
                object index = PatternCache.EscapeMap[ch];
                if (index != null)
                switch ((int)index)
                {
                    case 0: ch = @"\."; break;
                    case 1: ch = @"\+"; break;
                    case 2: ch = @"\*"; break;
                    case 3: ch = @"\|"; break;
                    case 4: ch = @"\\"; break;
                    case 5: ch = @"\["; break;
                    case 6: ch = @"\]"; break;
                    case 7: ch = @"\("; break;
                    case 8: ch = @"\)"; break;
                    case 9: ch = @"\?"; break;
                    default: break;
                };
                res += ch;
            }
            return res;
        }


        /// <summary>
        /// Action do on press hotkeys
        /// </summary>
        public override void DoAction()
        {
            Word.Selection sel = word.Selection;
            string autText = "";
            
            object oWhat = WdConstants.wdBackward;
            object oWhere = Separators;
            object oDirection = Word.WdCollapseDirection.wdCollapseEnd; // wdCollapseStart wdCollapseEnd

            // Only an insertion point is completed; when text is selected, the method does
            // nothing.
            if (sel.Type == Word.WdSelectionType.wdSelectionIP)
            {
                long cursor = word.Selection.End;
                // At the end of a line the start is stepped back one character so that the
                // backward scan begins inside the last word rather than at the line break.
                if (word.Selection.IPAtEndOfLine && cursor > 0) word.Selection.Start--;
                // Moves the selection start backward until it reaches any character in Separators,
                // so the selection covers the fragment just typed.
                word.Selection.MoveStartUntil(ref oWhere, ref oWhat);
                Word.Characters characters = word.Selection.Characters;
                string fragment = "";
                foreach (Word.Range r in characters) fragment = fragment + r.Text;
                // Trimming removes whitespace that may be picked up at the edges, so a bare space
                // does not count toward WordPartLen.
                fragment = fragment.Trim();
            
                if (fragment.Length >= WordPartLen)
                {
                    autText = GetReplacement(fragment, MaxCounter, SearchRegionSize);
                    if (autText.Trim().Length > 0)
                    {
                        // The returned candidate already begins with the fragment, so the whole
                        // fragment is deleted and replaced; the candidate's own casing replaces
                        // what was typed.
                        word.Selection.Delete(ref omissing, ref omissing);
                        word.Selection.InsertBefore(autText);
                    }
                }
                // Collapsing to the end places the caret after the inserted text; if nothing was
                // inserted it stays after the fragment.
                word.Selection.Collapse(ref oDirection);
            }
        }

        /// <summary>
        /// Collects up to MaxCounter distinct candidates that start with str, ignoring case, and
        /// are longer than it. The list is sorted; two or more candidates go to the menu, one is
        /// returned directly, and none gives an empty string.
        /// </summary>
        private string GetReplacement(string str, int MaxCounter, int RegionSize)
        {
            ArrayList alist = new ArrayList();
            int alistCount = 0;
            int lenStr = str.Length;
            string strLow = str.ToLower();
            string pattern = Str2pattern(strLow);
            int cursor = word.Selection.End;
            

            int start = 0;
            int end = 0;

            // The window ends at the caret unless it would start before the document. With a
            // cursor at 25000 and a size of 10000, the range is 15000–25000; with a cursor at 3000
            // it is 0–10000, capped at the character count.
            if (RegionSize > 0)
            {
                start = cursor - RegionSize;
                start = start < 0 ? 0 : start;
                end = start + RegionSize;
                end = end > word.ActiveDocument.Characters.Count ? word.ActiveDocument.Characters.Count : end;
            }
            else
            {
                start = 0;
                end = word.ActiveDocument.Characters.Count;
            }

            Object rangeStart = start;
            Object rangeEnd = end;
            Word.Range range = word.ActiveDocument.Range(ref rangeStart, ref rangeEnd);

            // Search in Autotext
            if (SearchAutoTextFirst)
                if (SearchAutoText)
                    foreach (Word.AutoTextEntry at in word.NormalTemplate.AutoTextEntries)
                    {
                        string atName = at.Name;
                        // A name is kept when it is longer than the fragment and its first lenStr
                        // characters equal the lowered fragment. Contains is case-sensitive, so
                        // names differing only in case are both kept.
                        if (atName.Length > lenStr && atName.ToLower().Substring(0, lenStr) == strLow && !alist.Contains(atName))
                        {
                            alist.Add(atName);
                            alistCount++;
                            if (alistCount >= MaxCounter) break;
                        }
                    }
                    

            int counter = 0;

            // Search value
            if (word.Version.Split(", .".ToCharArray())[0] == "11") // Word version 2003
            {
                // Through XML
                XmlDocument doc = new XmlDocument();  
                try
                {
                    // The range's WordprocessingML is parsed so that text runs can be read in bulk
                    // instead of word by word through COM.
                    doc.LoadXml(range.get_XML(false));
                    XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                    ns.AddNamespace("w", "http://schemas.microsoft.com/office/word/2003/wordml");

                    // Keeps only w:t text runs whose length exceeds the fragment length; shorter
                    // runs cannot contain a longer matching word.
                    XmlNodeList nodelist = doc.SelectNodes("//w:t[string-length(text()) > '" + lenStr.ToString() + "']", ns);

                    foreach (XmlNode node in nodelist)
                    {
                        string words = node.InnerText;
                        // The escaped pattern is a quick filter for runs that contain the fragment
                        // anywhere; the real prefix test is applied per word below.
                        if (Regex.IsMatch(words, pattern, RegexOptions.IgnoreCase))
                        {
                            string[] wordlist = words.Split(Separators.ToCharArray());
                            foreach (string w in wordlist)
                            {
                                // Once the cap is reached this leaves the inner loop, and every
                                // later run leaves it at once, so no more words are added.
                                if (alistCount >= MaxCounter) break;

                                // The counter only drives the status bar progress display and does
                                // not limit the search.
                                counter++;
                                if (word.DisplayStatusBar) word.StatusBar = counter.ToString();

                                if (w.Length > lenStr && w.ToLower().Substring(0, lenStr) == strLow && !alist.Contains(w)) 
                                {
                                    alist.Add(w);
                                    alistCount ++;
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    ShowMsg(e.Message,"Error",Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK,Microsoft.Office.Core.MsoIconType.msoIconAlertCritical);
                }
            }
            else
            {
                // But old way for compatible with Word 2000
                try
                {
                    foreach (Word.Range w in range.Words)
                    {
                        if (alistCount >= MaxCounter) break;
                        counter++;
                        if (word.DisplayStatusBar) word.StatusBar = counter.ToString();
                        // Word ranges often carry trailing spaces, so the text is trimmed before
                        // the length and prefix checks.
                        string s = w.Text.Trim();
                        if (s.Length > lenStr && s.ToLower().Substring(0, lenStr) == strLow && !alist.Contains(s))
                        {
                            alist.Add(s);
                            alistCount++;
                            if (alistCount >= MaxCounter) break;
                        }
                    }
                }
                catch (Exception e)
                {
                    ShowMsg(e.ToString(),"Error",Microsoft.Office.Core.MsoButtonSetType.msoButtonSetOK,Microsoft.Office.Core.MsoIconType.msoIconAlertCritical);
                }
            }


            // Search in Autotext                
            if (!SearchAutoTextFirst)
                if (SearchAutoText)
                    if (alist.Count < MaxCounter)
                        foreach (Word.AutoTextEntry at in word.NormalTemplate.AutoTextEntries)
                        {
                            if (alistCount >= MaxCounter) break;
                            string atName = at.Name;
                            if (atName.Length > lenStr && atName.ToLower().Substring(0, lenStr) == strLow && !alist.Contains(atName))
                            {
                                alist.Add(atName);
                                alistCount ++;
                            }
                        }

            // Sorting happens before the choice, so the menu lists candidates alphabetically, and
            // the single-candidate case returns the only entry.
            alist.Sort();
            if (alist.Count > 1)
            {
                ChoicedWord = "";
                try
                {
                    // The menu receives the whole sorted list and returns the chosen text.
                    ChoicedWord = menu.GetValue(alist);
                }
                catch (Exception e)
                { ShowMsg(e.ToString()); }


                // ChoicedWord is a field; it is cleared first, so if the menu throws nothing is
                // inserted.
                return ChoicedWord;
            }
            else 
                if (alist.Count == 0) 
                    if (word.DisplayStatusBar) word.StatusBar = "Suitable words are not found";

            // Reached with zero or one candidate: an empty string leaves the document unchanged in
            // DoAction.
            return alist.Count > 0 ? (string)alist[0] : "";
        }
        #endregion

        
        protected override void SaveConfig()
        {
            // Writes the current config object to ConfigFileName.
            config.SaveTo(ConfigFileName);
        }
        public override object Config
        {
            get
            {
                return config;
            }

            // Assigning a config copies all settings into the plugin fields and saves them at
            // once; a null value is ignored.
            set 
            {
                if (value != null)
                {
                config = (WordCWConfig)value;
                // A null or empty separator string in the incoming config keeps the plugin's
                // current separators and writes them back, so the saved config is complete.
                if (config.Separators != null & config.Separators != "") Separators = config.Separators;
                else config.Separators = Separators; 
                MaxCounter = config.MaxCounter;
                SearchAutoText = config.SearchAutoText;
                SearchAutoTextFirst = config.SearchAutoTextFirst;
                WordPartLen = config.WordPartLen;
                SearchRegionSize = config.SearchRegionSize;
                SaveConfig();
                }
            }
        }
        /// <summary>
        /// Loads the saved config. If nothing is returned, a new config is filled from the plugin's
        /// current field values; otherwise the stored values overwrite the fields.
        /// </summary>
        protected override void RestoreConfig()
        {
            try
            {
                config = (WordCWConfig)config.RestoreFrom(ConfigFileName);
                if (config == null)
                {
                    // The new config takes its values from the plugin fields, so the WordCWConfig
                    // defaults (5, 7, 13, AutoText on) are not used in this case.
                    config = new WordCWConfig();
                    config.Separators = Separators;
                    config.MaxCounter = MaxCounter;
                    config.SearchAutoText = SearchAutoText;
                    config.SearchAutoTextFirst = SearchAutoTextFirst;
                    config.WordPartLen = WordPartLen;
                    config.SearchRegionSize = SearchRegionSize;
                }
                else
                {
                    Separators = config.Separators;
                    MaxCounter = config.MaxCounter;
                    SearchAutoText = config.SearchAutoText;
                    SearchAutoTextFirst = config.SearchAutoTextFirst;
                    WordPartLen = config.WordPartLen;
                    SearchRegionSize = config.SearchRegionSize;
                }
            }
            catch (Exception e)
            {
                // Any failure while restoring is reported, and the fields keep their values from
                // before the call.
                ShowMsg(e.Message + "\n" + e.StackTrace, Name);
            }
        }





    }

    /// <summary>
    /// Serializable settings, each stored as an XML attribute. Its Description text is the label
    /// shown for each property.
    /// </summary>
    [Serializable]
    public class WordCWConfig : Config
    {
        /// <summary>
        /// Empty by default; the plugin's Config setter replaces an empty value with its own
        /// separators.
        /// </summary>
        private string separators = "";
        [Description("Words separators")]
        [XmlAttribute("separators")]
        public string Separators
        {
            get
            {
                return separators;
            }
            set
            {
                separators = value;
            }
        }

        private int wordPartLen = 5;
        [Description("Length of part of word")]
        [XmlAttribute("partlen")]
        public int WordPartLen
        {
            get
            {
                return wordPartLen;
            }
            set
            {
                wordPartLen = value;
            }
        }

        private int maxCounter = 7;
        [Description("Number of words to choice")]
        [XmlAttribute("choicelen")]
        public int MaxCounter
        {
            get
            {
                return maxCounter;
            }
            set
            {
                maxCounter = value;
            }
        }

        /// <summary>
        /// Used as a character count for the search window, where zero or less means the whole
        /// document.
        /// </summary>
        private int searchRegionSize = 13;
        [Description("Size of search region")]
        [XmlAttribute("searchregion")]
        public int SearchRegionSize
        {
            get
            {
                return searchRegionSize;
            }
            set
            {
                searchRegionSize = value;
            }
        }

        private bool searchAutoText = true;
        [Description("To search in list \"Autotext\"")]
        [XmlAttribute("searchautotext")]
        public bool SearchAutoText
        {
            get
            {
                return searchAutoText;
            }
            set
            {
                searchAutoText = value;
            }
        }

        /// <summary>
        /// Has an effect only when SearchAutoText is also true; it then decides whether AutoText
        /// names are gathered before or after the document words.
        /// </summary>
        private bool searchAutoTextFirst = false;
        [Description("First search in list \"Autotext\"")]
        [XmlAttribute("searchautotext1st")]
        public bool SearchAutoTextFirst
        {
            get
            {
                return searchAutoTextFirst;
            }
            set
            {
                searchAutoTextFirst = value;
            }
        }
    }
}

/// <summary>
/// Holds the escape table shared by all plugin instances; Str2pattern builds it on its first call.
/// </summary>
internal class PatternCache
{
    internal static Hashtable EscapeMap;
}
