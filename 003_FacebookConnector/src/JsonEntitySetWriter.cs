/*
 * Writes an OData service document in JSON form: a header opening an object with an "EntitySets"
 * array, then each non-null collection name as an escaped JSON string, then a footer. The count
 * field decides whether a name needs a leading comma, so header, collections and footer must be
 * called in that order on one instance.
 */
namespace FacebookConnector
{
    internal sealed class JsonEntitySetWriter : ServiceDocumentWriter
    {
        /// <summary>
        /// Names written so far. It starts at 0, so only the first name goes out without a ", "
        /// separator, and null names leave it unchanged.
        /// </summary>
        private int count;
        public JsonEntitySetWriter()
        {
            this.count = 0;
        }
        protected internal override void WriteServiceHeader(string serviceName, string serviceUrl)
        {
            Output.Append("{\r\n");
            Output.Append("");
            Output.Append("\"EntitySets\" : [\r\n");
        }
        protected internal override void WriteCollection(string name)
        {
            bool skip = name == null;
            if (!skip)
            {
                skip = this.count <= 0;
                if (!skip)
                {
                    Output.Append(", ");
                }
                Output.Append("\"").Append(JsonHelper.EscapeJson(name)).Append("\"");
                this.count++;
            }
        }
        protected internal override void WriteServiceFooter()
        {
            Output.Append("\r\n]");
            Output.Append("\r\n}");
            Output.Append("\r\n}");
        }
        protected internal override string GetContentType()
        {
            string contentType = "application/json;charset=utf-8";
            return contentType;
        }
        protected internal override string GetDataServiceVersion()
        {
            string version = "2.0";
            return version;
        }
    }
}
