/*
 * Converts rich text to HTML through clsRtfToHTML. It also turns plain text into rich text by
 * loading it into a WinForms RichTextBox set to the given font at 12 points and reading back its
 * Rtf.
 */
using System.Drawing;
using System.Windows.Forms;
using TaltetraCommon;

namespace Server
{
    public class RichTextConverter : IRichTextConverter
    {
        public string RichTextToHtml(string rtf)
        {
            var converter = new clsRtfToHTML { rtf = rtf };
            return converter.html;
        }

        public string StringToRichText(string font, string message)
        {
            var value = new RichTextBox
            {
                Font = new Font(font, 12, FontStyle.Regular),
                Text = message
            };
            return value.Rtf;
        }
    }
}
