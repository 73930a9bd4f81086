namespace NorraTor.Comms.Messages
{
    internal static class KeyTranslator
    {
        // Character of a Windows virtual-key code (UK layout, no shift); letters come back upper case.
        public static string TranslateKey(uint keyCode)
        {
            if ((keyCode >= 0x30 && keyCode <= 0x39) || (keyCode >= 0x41 && keyCode <= 0x5A))
                return ((char)keyCode).ToString();

            if (keyCode >= 0x60 && keyCode <= 0x69)
                return ((char)('0' + keyCode - 0x60)).ToString();

            switch (keyCode)
            {
                case 0x09: return "\t";
                case 0x20: return " ";
                case 0x6A: return "*";
                case 0x6B: return "+";
                case 0x6D: return "-";
                case 0x6E: return ".";
                case 0x6F: return "/";
                case 0xBA: return ";";
                case 0xBB: return "=";
                case 0xBC: return ",";
                case 0xBD: return "-";
                case 0xBE: return ".";
                case 0xBF: return "/";
                case 0xC0: return "'";
                case 0xDB: return "[";
                case 0xDC: return "\\";
                case 0xDD: return "]";
                case 0xDE: return "#";
                case 0xDF: return "`";
                default: return "";
            }
        }
    }
}
