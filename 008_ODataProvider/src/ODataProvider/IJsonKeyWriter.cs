/*
 * Declares six void writes: five take one string, and WriteSlot takes an int index and a string.
 */
namespace ODataProvider {
    internal interface IJsonKeyWriter {
        void WriteSlot(int index, string value);
        void WriteLiteral(string value);
        void WriteAlias(string alias);
        void WriteComment(string comment);
        void WriteIdentifier(string identifier);
        void WriteHeading(string heading);
    }
}
