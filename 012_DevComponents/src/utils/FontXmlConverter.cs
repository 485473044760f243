using System;
using System.ComponentModel;
using System.Drawing;
using System.ComponentModel.Design.Serialization;

namespace utils
{
    /// <summary>
    /// 
    /// This class is used for serlizing a Font object to a String and deserializing a String back to
    /// a Font object.
    /// 
    /// </summary>
    public static class FontXmlConverter
    {

        /// <summary>
        /// This method will convert the font into meaningful text string
        /// </summary>
        public static string ConvertToString(Font font)
        {
            if (font == null)
                return null;
            try
            {
                TypeConverter TC = TypeDescriptor.GetConverter(typeof(Font));
                return TC.ConvertToString(font);
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Error, "Exception converToString error={0}", e.ToString());
            }
            return null;
        }

        /// <summary>
        /// This method will convert the string into a font.
        /// </summary>
        public static Font ConvertToFont(string fontString)
        {
            try
            {
                TypeConverter TC = TypeDescriptor.GetConverter(typeof(Font));
                return (Font)(TC.ConvertFromString(fontString));
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Error, "Exception ConvertToFont error={0}", e.ToString());
            }
            return null;
        }

    }
}
