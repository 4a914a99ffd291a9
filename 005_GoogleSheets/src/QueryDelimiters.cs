/*
 * Keeps two private strings, an equals sign and an empty string, each built through a
 * StringBuilder, behind an internal constructor.
 */
using System;
using System.Text;
namespace GoogleSheets
{
internal class QueryDelimiters
{
    private String separator = new StringBuilder().Append("=").ToString();
    private String empty = new StringBuilder().Append("").ToString();
    internal QueryDelimiters()
    {
    }
}
}
