/*
 * Converts between Font objects and their string form using the Font type's TypeDescriptor
 * converter, so fonts can be stored as XML attribute text. Both directions log any conversion
 * exception at Backend level and return null instead of throwing, and a null font gives null.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace utils
{
    public static class FontXmlConverter
    {

        public static string ConvertToString(Font font)
        {
            try
            {
                if (font != null)
                    return TypeDescriptor.GetConverter(typeof(Font)).ConvertToString(font);
                else return null;
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Backend, "Exception converToString error={0}", e.ToString());
            }
            return null;
        }

        public static Font ConvertToFont(string fontString)
        {
            try
            {
                // A description the converter cannot parse ends in the catch below and gives null.
                return (Font)TypeDescriptor.GetConverter(typeof(Font)).ConvertFromString(fontString);
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Backend, "Exception ConvertToFont error={0}", e.ToString());
            }
            return null;
        }
    }
}
