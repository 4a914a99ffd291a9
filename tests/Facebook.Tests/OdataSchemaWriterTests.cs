using System.Text;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    /// <summary>The table's model file (an .ect) written from the table's schema item.</summary>
    public class OdataSchemaWriterTests
    {
        [Fact]
        public void TheEntityIsNamedAfterTheTable()
        {
            ExecutionContext context = new ExecutionContext();
            context.aqn = new ByteStream();
            ResultRow table = context.f();
            table.Set("odata:link", "http://localhost/api.rsc/Pages");
            table.Set("odata:appname", "Facebook");
            table.Set("odata:table", "Pages");
            table.Set("odata:cprimaryKey", "ID");
            table.Set("odata:cname", "ID");
            table.Set("odata:cdatatype", "string");
            OdataSchemaWriter writer = new OdataSchemaWriter();
            writer.WriteSchema(context);
            writer.Process(context, table);
            string model = Encoding.UTF8.GetString(context.aqn.k());
            Assert.Contains("<Entity Name=\"Pages\" DefaultDisplayName=\"Pages\" Namespace=\"Facebook OData Schema\"", model);
        }
    }
}
