/*
 * Range copies the lines outside a window unchanged and rebuilds the window. Each line in it is
 * trimmed, blank lines are dropped, known keywords get a two-character tag, and the result is
 * joined into one string. SplitSemicolons cuts that string into statements, and FormatDsl gives
 * each an indent level from a stack of open blocks. WrapLine then splits each statement to fit the
 * width limit. The methods are static and share no state.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using System.Text.RegularExpressions;

// Normalises a FFEINRE+ DSL fragment: applies DSL-keyword prefix mapping and
// re-formats it into indented, wrapped output.

namespace API_Interface.FunctionalityLayer
{
    internal class NormalizeAndFormatFFEIN
    {
        private const string INDENT = "  ";
        /// <summary>
        /// Limit in string characters for every emitted line, indent included.
        /// </summary>
        private const int WRAP_BYTES = 80;

        /// <summary>
        /// Normalises and formats lines[startIndex..endIndex].
        /// The returned list is ready to splice back into the original lines list.
        /// </summary>
        public static List<string> Range(List<string> lines, int startIndex, int endIndex)
        {
            startIndex = Math.Max(0, startIndex);
            endIndex = Math.Min(lines.Count, endIndex);

            var result = new List<string>();

            // Everything before the range passes through unchanged.
            for (int idx = 0; idx < startIndex; idx++)
                result.Add(lines[idx].TrimEnd('\n'));

            // Strip newlines, accumulate non-empty lines.
            var rangeLines = new List<string>();
            for (int idx = startIndex; idx < endIndex; idx++)
            {
                string l = lines[idx].Trim();
                if (string.IsNullOrEmpty(l))
                    continue;

                // The lookbehind skips a keyword glued to a preceding letter, so 'EBENE:' becomes
                // '%aEBENE:' but 'XEBENE:' stays as it is. Every tag ends in a letter, so an
                // already tagged keyword no longer matches and a second pass adds no second tag.
                // The same rule leaves the 'Cst:' inside 'FreeCst:' or 'WriteCst:' untagged.
                l = Regex.Replace(l, @"(?<![A-Za-z])EBENE:", "%aEBENE:");
                l = Regex.Replace(l, @"(?<![A-Za-z])FreeCst:", "%aFreeCst:");
                l = Regex.Replace(l, @"(?<![A-Za-z])ImportInt:", "%aImportInt:");
                l = Regex.Replace(l, @"(?<![A-Za-z])MITZ;", "%aMITZ;");
                l = Regex.Replace(l, @"(?<![A-Za-z])NOVAR;", "%aNOVAR;");
                l = Regex.Replace(l, @"(?<![A-Za-z])NULLZ;", "%aNULLZ;");
                l = Regex.Replace(l, @"(?<![A-Za-z])Open:", "%aOpen:");
                l = Regex.Replace(l, @"(?<![A-Za-z])PUNKTE:", "%aPUNKTE:");
                l = Regex.Replace(l, @"(?<![A-Za-z])SetUserId:", "%aSetUserId:");
                l = Regex.Replace(l, @"(?<![A-Za-z])Transactions:", "%aTransactions:");
                l = Regex.Replace(l, @"(?<![A-Za-z])VAR;", "%aVAR;");
                l = Regex.Replace(l, @"(?<![A-Za-z])WriteCst:", "%aWriteCst:");
                l = Regex.Replace(l, @"(?<![A-Za-z])Cst:", "%sCst:");
                l = Regex.Replace(l, @"(?<![A-Za-z])ENDE;", "%sENDE;");
                l = Regex.Replace(l, @"(?<![A-Za-z])FEHLERAUSGABE:", "%sFEHLERAUSGABE:");
                // 'LIST:' needs its colon straight after the name, so 'LISTNUM:' is left for its
                // own pattern, and the 'O' before 'NOLIST;' blocks the lookbehind.
                l = Regex.Replace(l, @"(?<![A-Za-z])LIST:", "%sLIST:");
                l = Regex.Replace(l, @"(?<![A-Za-z])LIST;", "%sLIST;");
                l = Regex.Replace(l, @"(?<![A-Za-z])LISTNUM:", "%sLISTNUM:");
                l = Regex.Replace(l, @"(?<![A-Za-z])LISTNUM;", "%sLISTNUM;");
                l = Regex.Replace(l, @"(?<![A-Za-z])NOLIST;", "%sNOLIST;");
                l = Regex.Replace(l, @"(?<![A-Za-z])NOTRACE;", "%sNOTRACE;");
                l = Regex.Replace(l, @"(?<![A-Za-z])ON_ERROR:", "%sON_ERROR:");
                l = Regex.Replace(l, @"(?<![A-Za-z])TRACE:", "%sTRACE:");
                l = Regex.Replace(l, @"(?<![A-Za-z])TRACE;", "%sTRACE;");
                l = Regex.Replace(l, @"(?<![A-Za-z])WERTEFELD:", "%sWERTEFELD:");
                l = Regex.Replace(l, @"(?<![A-Za-z])BELVAR\(", "%fBELVAR(");
                l = Regex.Replace(l, @"(?<![A-Za-z])EXTZL\(", "%fEXTZL(");
                l = Regex.Replace(l, @"(?<![A-Za-z])LCUT\(", "%fLCUT(");
                l = Regex.Replace(l, @"(?<![A-Za-z])NANW\(", "%fNANW(");
                l = Regex.Replace(l, @"(?<![A-Za-z])NUTZ\(", "%fNUTZ(");
                l = Regex.Replace(l, @"(?<![A-Za-z])RCUT\(", "%fRCUT(");
                l = Regex.Replace(l, @"(?<![A-Za-z])ACREKO\(", "%mACREKO(");
                l = Regex.Replace(l, @"(?<![A-Za-z])AKOPF\(", "%mAKOPF(");
                l = Regex.Replace(l, @"(?<![A-Za-z])BEF_LADALL", "%mBEF_LADALL");
                l = Regex.Replace(l, @"(?<![A-Za-z])BEF_LADLI\(", "%mBEF_LADLI(");
                l = Regex.Replace(l, @"(?<![A-Za-z])CSTSETKEY\(", "%mCSTSETKEY(");
                l = Regex.Replace(l, @"(?<![A-Za-z])CSTSUCHKEY\(", "%mCSTSUCHKEY(");
                l = Regex.Replace(l, @"(?<![A-Za-z])DET_ANPA\(", "%mDET_ANPA(");
                l = Regex.Replace(l, @"(?<![A-Za-z])DET_ANPTEIL\(", "%mDET_ANPTEIL(");
                l = Regex.Replace(l, @"(?<![A-Za-z])DET_SCHN\(", "%mDET_SCHN(");
                l = Regex.Replace(l, @"(?<![A-Za-z])DET_VERS\(", "%mDET_VERS(");
                l = Regex.Replace(l, @"(?<![A-Za-z])DRAUSCR\(", "%mDRAUSCR(");
                l = Regex.Replace(l, @"(?<![A-Za-z])EDITELMIDNR\(", "%mEDITELMIDNR(");
                l = Regex.Replace(l, @"(?<![A-Za-z])ELEMELI\(", "%mELEMELI(");
                l = Regex.Replace(l, @"(?<![A-Za-z])GLO_EBE\(", "%mGLO_EBE(");
                // Matching the '(' keeps this pattern off 'MOCOMI_G3(', which gets its own tag
                // below.
                l = Regex.Replace(l, @"(?<![A-Za-z])MOCOMI\(", "%mMOCOMI(");
                l = Regex.Replace(l, @"(?<![A-Za-z])MOCOMI_G3\(", "%mMOCOMI_G3(");
                l = Regex.Replace(l, @"(?<![A-Za-z])PTWREL\(", "%mPTWREL(");
                l = Regex.Replace(l, @"(?<![A-Za-z])SCHWNA\(", "%mSCHWNA(");
                l = Regex.Replace(l, @"(?<![A-Za-z])SCHWNA_NPV\(", "%mSCHWNA_NPV(");
                l = Regex.Replace(l, @"(?<![A-Za-z])SETKOMT\(", "%mSETKOMT(");
                l = Regex.Replace(l, @"(?<![A-Za-z])SETTSEBE\(", "%mSETTSEBE(");
                l = Regex.Replace(l, @"(?<![A-Za-z])SHOWTLHP\(", "%mSHOWTLHP(");
                l = Regex.Replace(l, @"(?<![A-Za-z])TS\(", "%mTS(");
                rangeLines.Add(l);
            }

            // Lines are joined with no separator, so the end of one line abuts the start of the
            // next and only ';' decides statement boundaries.
            var flatLines = string.Join("", rangeLines);
            var statements = SplitSemicolons(flatLines);
            var formatted = FormatDsl(statements);
            result.AddRange(formatted);

            // Tail passes through unchanged.
            for (int idx = endIndex; idx < lines.Count; idx++)
                result.Add(lines[idx].TrimEnd('\n'));

            // Head and tail lines lose only a trailing '\n'; the window can come back with a
            // different line count.
            return result;
        }

        // ---------------------------------------------------------------
        // SplitSemicolons — tokenizer
        // ---------------------------------------------------------------

        private static List<string> SplitSemicolons(string line)
        {
            var items = new List<string>();
            var cur = new StringBuilder();
            // depth counts unclosed (), {} or [] so an inner ';' does not end a statement; the
            // floor at zero stops a stray closer from making later semicolons look nested.
            int depth = 0;
            int i = 0;

            while (i < line.Length)
            {
                char ch = line[i];
                if ("({[".IndexOf(ch) >= 0) depth++;
                else if (")}]".IndexOf(ch) >= 0) depth = Math.Max(depth - 1, 0);

                // These are cut out wherever they appear, even inside brackets; '#WENN,' is not
                // among them, so its condition stays in cur until the next keyword or ';'.
                var keywords = new[] { "#DANN,", "#ODER,", "#SCHLEIFE," };
                bool emittedComboKeyword = false;
                foreach (var kw in keywords)
                {
                    if (line.Substring(i).StartsWith(kw))
                    {
                        // Pending text is flushed first, e.g. '#WENN,X=1#DANN,Y;##;' yields
                        // '#WENN,X=1', '#DANN,', 'Y;', '##;'.
                        if (!string.IsNullOrWhiteSpace(cur.ToString())) items.Add(cur.ToString().Trim());

                        if (kw == "#SCHLEIFE,")
                        {
                            // The loop header through the next ';' becomes one item, and Math.Min
                            // covers a missing ';'. Brackets skipped here are not counted in
                            // depth.
                            int end = i;
                            while (end < line.Length && line[end] != ';') end++;
                            items.Add(line.Substring(i, Math.Min(end - i + 1, line.Length - i)).Trim());
                            i = end;
                        }
                        else
                        {
                            items.Add(kw);
                            i += kw.Length - 1;
                        }

                        cur.Clear();
                        emittedComboKeyword = true;
                        break;
                    }
                }
                if (emittedComboKeyword) { i++; continue; }

                if (line.Substring(i).StartsWith("Cst:") && (i == 0 || line[i - 1] == ';'))
                {
                    if (!string.IsNullOrWhiteSpace(cur.ToString())) items.Add(cur.ToString().Trim());
                    int end = i;
                    while (end < line.Length && line[end] != ';') end++;
                    items.Add(line.Substring(i, (end - i) + 1).Trim());
                    i = end;
                    cur.Clear();
                }
                else if ((line.Substring(i).StartsWith("PUNKTE:") ||
                          line.Substring(i).StartsWith("%aPUNKTE:")) &&
                         (i == 0 || line[i - 1] == ';'))
                {
                    if (!string.IsNullOrWhiteSpace(cur.ToString())) items.Add(cur.ToString().Trim());
                    int end = i;
                    while (end < line.Length && line[end] != ';') end++;
                    items.Add(line.Substring(i, Math.Min((end - i) + 1, line.Length - i)).Trim());
                    i = end;
                    cur.Clear();
                }
                else if (ch == ';' && depth == 0)
                {
                    // The ';' stays on the item so FormatDsl can recognise '##;' and 'ENDE;'
                    // closers.
                    cur.Append(';');
                    if (cur.Length > 0) items.Add(cur.ToString().Trim());
                    cur.Clear();
                }
                else
                {
                    cur.Append(ch);
                }

                i++;
            }

            // Trailing text with no ';' is still kept as a last item.
            if (!string.IsNullOrWhiteSpace(cur.ToString())) items.Add(cur.ToString().Trim());
            return items;
        }

        // ---------------------------------------------------------------
        // FormatDsl — indent-aware formatter
        // ---------------------------------------------------------------

        private static List<string> FormatDsl(List<string> statements)
        {
            var result = new List<string>();
            // The top entry is the indent level for the next statement. The base 0 is never
            // popped, so an unmatched closer prints at column 0.
            var stack = new Stack<int>();
            stack.Push(0);

            foreach (var stmt in statements)
            {
                var s = stmt.Trim();
                if (string.IsNullOrEmpty(s)) continue;

                int level = stack.Peek();

                bool opensBlock =
                    s.StartsWith("#DANN,") ||
                    s.StartsWith("#ODER,") ||
                    s.StartsWith("#SCHLEIFE,") ||
                    s.StartsWith("%sCst:") ||
                    s.StartsWith("%aPUNKTE:");

                if (opensBlock)
                {
                    result.AddRange(WrapLine(s, level));
                    stack.Push(level + 1);
                }
                else if (s.StartsWith("#WENN,"))
                {
                    result.AddRange(WrapLine(s, level));
                }
                else if (s == "##;")
                {
                    // Popping first aligns the closer with its opener. Closers bypass WrapLine, so
                    // they are never split.
                    if (stack.Count > 1) stack.Pop();
                    result.Add(new string(' ', stack.Peek() * 2) + s);
                }
                else if (s.EndsWith("ENDE;"))
                {
                    // Also matches tagged '%sENDE;' and closes a block like '##;'.
                    if (stack.Count > 1) stack.Pop();
                    result.Add(new string(' ', stack.Peek() * 2) + s);
                }
                else
                {
                    result.AddRange(WrapLine(s, level));
                }
            }

            return result;
        }

        // ---------------------------------------------------------------
        // WrapLine — <=80-byte line splitter
        // ---------------------------------------------------------------

        private static List<string> WrapLine(string line, int indentLevel)
        {
            var lines = new List<string>();
            // Continuation chunks sit one level (two spaces) deeper than the first.
            string curIndent = new string(' ', indentLevel * 2);
            string contIndent = new string(' ', (indentLevel + 1) * 2);
            int i = 0;

            while (i < line.Length)
            {
                int availableBytes = WRAP_BYTES - curIndent.Length;
                int segmentEnd = Math.Min(i + availableBytes, line.Length);
                // Breaks after the last ',' or ';' in [i, segmentEnd-1], keeping the delimiter on
                // the chunk.
                int breakAt = line.LastIndexOfAny(new[] { ',', ';' }, segmentEnd - 1, segmentEnd - i);
                // If there is no delimiter, the line is cut hard at the budget. For a
                // 100-character line at level 0 with commas at 30 and 70, the first chunk is 0-70.
                // The next budget is then 78, and no delimiter lies in 71-99, so the rest ends at
                // 99.
                if (breakAt < i) breakAt = segmentEnd - 1;

                string chunk = line.Substring(i, breakAt - i + 1).Trim();
                lines.Add(curIndent + chunk);
                i = breakAt + 1;
                curIndent = contIndent;
            }

            return lines;
        }
    }
}
