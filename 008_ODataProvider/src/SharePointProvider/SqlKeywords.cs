/*
 * Holds four static string-to-int dictionaries; none is created here, so each is null until
 * assigned. The class is sealed.
 */
using System.Collections.Generic;
namespace SharePointProvider

{
    internal sealed class SqlKeywords

    {

        internal static Dictionary<string, int> Keywords;

        internal static Dictionary<string, int> Operators;

        internal static Dictionary<string, int> Functions;

        internal static Dictionary<string, int> TypeNames;


    }
}
