using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace TaltetraCommon
{
    /// <summary>
    /// Converts rich text (as a RichTextBox writes it) to an HTML fragment: the text with bold,
    /// italic and underline, \par and \line as line breaks. Font, colour and other destination
    /// groups are dropped.
    /// </summary>
    public class clsRtfToHTML
    {
        private static readonly HashSet<string> SkippedDestinations = new HashSet<string>
        {
            "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "object", "listtable",
            "listoverridetable", "rsidtbl", "generator", "themedata", "colorschememapping", "latentstyles"
        };

        private class State
        {
            public bool Bold;
            public bool Italic;
            public bool Underline;
            public bool Skip;
            public int UnicodeSkip = 1;

            public State Copy()
            {
                return (State)MemberwiseClone();
            }
        }

        public string rtf { get; set; }

        public string html
        {
            get { return Convert(rtf ?? ""); }
        }

        private static string Convert(string source)
        {
            StringBuilder output = new StringBuilder();
            Stack<State> stack = new Stack<State>();
            State state = new State();
            State open = new State();
            int skipChars = 0;
            int i = 0;

            while (i < source.Length)
            {
                char c = source[i];
                if (c == '{')
                {
                    stack.Push(state.Copy());
                    i++;
                }
                else if (c == '}')
                {
                    if (stack.Count > 0)
                    {
                        state = stack.Pop();
                    }
                    i++;
                }
                else if (c == '\\')
                {
                    i++;
                    if (i >= source.Length)
                    {
                        break;
                    }
                    char next = source[i];
                    if (next == '\\' || next == '{' || next == '}')
                    {
                        Emit(output, state, open, next.ToString(), ref skipChars);
                        i++;
                    }
                    else if (next == '\'')
                    {
                        string hex = source.Length >= i + 3 ? source.Substring(i + 1, 2) : "";
                        int code;
                        if (int.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out code))
                        {
                            Emit(output, state, open, Encoding.Default.GetString(new[] { (byte)code }), ref skipChars);
                        }
                        i += 3;
                    }
                    else if (next == '*')
                    {
                        state.Skip = true;
                        i++;
                    }
                    else if (char.IsLetter(next))
                    {
                        int start = i;
                        while (i < source.Length && char.IsLetter(source[i]))
                        {
                            i++;
                        }
                        string word = source.Substring(start, i - start);
                        int paramStart = i;
                        if (i < source.Length && source[i] == '-')
                        {
                            i++;
                        }
                        while (i < source.Length && char.IsDigit(source[i]))
                        {
                            i++;
                        }
                        string param = source.Substring(paramStart, i - paramStart);
                        if (i < source.Length && source[i] == ' ')
                        {
                            i++;
                        }
                        ControlWord(output, state, open, word, param, ref skipChars);
                    }
                    else
                    {
                        // Control symbols such as \~ (non-breaking space) or \- (optional hyphen).
                        if (next == '~')
                        {
                            Emit(output, state, open, "\u00A0", ref skipChars);
                        }
                        i++;
                    }
                }
                else if (c == '\r' || c == '\n')
                {
                    i++;
                }
                else
                {
                    Emit(output, state, open, c.ToString(), ref skipChars);
                    i++;
                }
            }

            CloseTags(output, open);
            return output.ToString();
        }

        private static void ControlWord(StringBuilder output, State state, State open, string word, string param, ref int skipChars)
        {
            bool on = param != "0";
            switch (word)
            {
                case "b":
                    state.Bold = on;
                    break;
                case "i":
                    state.Italic = on;
                    break;
                case "ul":
                    state.Underline = on;
                    break;
                case "ulnone":
                    state.Underline = false;
                    break;
                case "plain":
                    state.Bold = state.Italic = state.Underline = false;
                    break;
                case "par":
                case "line":
                    if (!state.Skip)
                    {
                        CloseTags(output, open);
                        output.Append("<br>");
                    }
                    break;
                case "tab":
                    Emit(output, state, open, "\t", ref skipChars);
                    break;
                case "uc":
                    int.TryParse(param, out state.UnicodeSkip);
                    break;
                case "u":
                    int code;
                    if (int.TryParse(param, out code))
                    {
                        Emit(output, state, open, ((char)(code < 0 ? code + 65536 : code)).ToString(), ref skipChars);
                        skipChars = state.UnicodeSkip;
                    }
                    break;
                default:
                    if (SkippedDestinations.Contains(word))
                    {
                        state.Skip = true;
                    }
                    break;
            }
        }

        private static void Emit(StringBuilder output, State state, State open, string text, ref int skipChars)
        {
            if (skipChars > 0)
            {
                // The ANSI stand-in that follows a \u character.
                skipChars--;
                return;
            }
            if (state.Skip)
            {
                return;
            }
            if (open.Bold != state.Bold || open.Italic != state.Italic || open.Underline != state.Underline)
            {
                CloseTags(output, open);
                if (state.Bold) output.Append("<b>");
                if (state.Italic) output.Append("<i>");
                if (state.Underline) output.Append("<u>");
                open.Bold = state.Bold;
                open.Italic = state.Italic;
                open.Underline = state.Underline;
            }
            output.Append(text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;"));
        }

        private static void CloseTags(StringBuilder output, State open)
        {
            if (open.Underline) output.Append("</u>");
            if (open.Italic) output.Append("</i>");
            if (open.Bold) output.Append("</b>");
            open.Bold = open.Italic = open.Underline = false;
        }
    }
}
