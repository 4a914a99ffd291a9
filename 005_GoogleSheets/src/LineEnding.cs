/*
 * Exposes the platform newline, copied through a StringBuilder, as a public static assignable
 * string.
 */
using System;
using System.Text;
using System.Security.Cryptography;
namespace GoogleSheets
{
internal class LineEnding
{
    public static String LineSeparator = new StringBuilder().Append(System.Environment.NewLine).ToString();
}
}
