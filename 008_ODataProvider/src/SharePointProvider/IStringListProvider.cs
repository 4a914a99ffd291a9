/*
 * Exposes a string array through GetNames and a separate boolean query, HasNames.
 */
namespace SharePointProvider

{
    internal interface IStringListProvider

    {


        string[] GetNames();


        bool HasNames();


    }
}
