/*
 * Writes an entity model and a service document into a ByteStream set on the context's aqn field,
 * then searches the UTF-8 text for expected fragments. Model sets up a one-column table item and
 * calls WriteSchema before Process on the same context, as the writer is driven in that order.
 */
using System.Text;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    /// <summary>The table's model file (an .ect) written from the table's schema item.</summary>
    public class OdataSchemaWriterTests
    {
        /// <summary>
        /// The column is both the primary key and the only column, so each test varies just its
        /// name and data type.
        /// </summary>
        private static string Model(string column, string dataType)
        {
            ExecutionContext context = new ExecutionContext();
            context.aqn = new ByteStream();
            ResultRow table = context.f();
            table.Set("odata:link", "http://localhost/api.rsc/Pages");
            table.Set("odata:appname", "Facebook");
            table.Set("odata:table", "Pages");
            table.Set("odata:cprimaryKey", column);
            table.Set("odata:cname", column);
            table.Set("odata:cdatatype", dataType);
            OdataSchemaWriter writer = new OdataSchemaWriter();
            writer.WriteSchema(context);
            writer.Process(context, table);
            return Encoding.UTF8.GetString(context.aqn.k());
        }

        [Fact]
        public void TheEntityIsNamedAfterTheTable()
        {
            Assert.Contains("<Entity Name=\"Pages\" DefaultDisplayName=\"Pages\" Namespace=\"Facebook OData Schema\"", Model("ID", "string"));
        }

        [Fact]
        public void AnIntColumnIsTypedAsANullableInt32()
        {
            // int maps to a nullable Int32, written as the CLR's generic type name.
            Assert.Contains("TypeName=\"System.Nullable`1[System.Int32]\"", Model("Likes", "int"));
        }

        [Fact]
        public void TheServiceDocumentNamesTheCollectionOfAnUnprefixedTitle()
        {
            ExecutionContext context = new ExecutionContext();
            context.aqn = new ByteStream();
            // A bare ResultRow holding only a title, whose value appears unchanged as the
            // collection href.
            ResultRow row = new ResultRow();
            row.Set("title", "Pages");
            new ServiceDocumentWriter().WriteCollections(context, row);
            Assert.Contains("<collection href=\"Pages\">", Encoding.UTF8.GetString(context.aqn.k()));
        }
    }
}
