/*
 * Converts RTF to HTML, and converts a message with a font to rich text.
 */
namespace Server
{
    public interface IRichTextConverter
    {
        string RichTextToHtml(string rtf);
        string StringToRichText(string font, string message);
    }
}
