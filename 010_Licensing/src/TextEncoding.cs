/*
 * Resolves an encoding from a name: ExpressionUtil.qq's result goes to GetEncoding(int) first; if
 * that throws, ExpressionUtil.qf's result (with "UTF-8" as its second argument) goes to
 * GetEncoding(string), and UTF-8 is used if that also throws.
 */
using System;
using System.Text;

namespace Licensing
{
internal class TextEncoding
{
    Encoding encoding;
    public TextEncoding(string name)
    {
        try
        {
            try
            {
                int codePage = ExpressionUtil.qq(name, -1);
                encoding = Encoding.GetEncoding(codePage);
            }
            catch (Exception)
            {
                encoding = Encoding.GetEncoding(ExpressionUtil.qf(name, "UTF-8"));
            }
        }
        catch (Exception)
        {
            encoding = Encoding.UTF8;
        }
    }
    public static TextEncoding Utf8 = new TextEncoding("UTF-8");
    public static TextEncoding Utf8Backup = new TextEncoding("UTF-8");
    public static TextEncoding Utf8Shared = new TextEncoding("UTF-8");
    public static TextEncoding Ascii = new TextEncoding("ASCII");
    public static TextEncoding ShiftJis = new TextEncoding("932");
}
}
