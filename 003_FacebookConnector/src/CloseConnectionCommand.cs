/*
 * Operation whose description is an XML info block with one required connectionid input, and whose
 * Execute passes that input to HttpRequestClient.RemoveCachedConnections.
 */
namespace FacebookConnector {
    internal class CloseConnectionCommand : IOperation {
        public string GetDescription() { 
            string output = "<mirorel:info desc='Close the alive http connections.'>";
            output += "<input name='connectionid' desc='The connection id.' required='true' />";
            output += "</mirorel:info>";
            return output; 
        }
        public void Execute(ActionContext context) { 
            HttpRequestClient.RemoveCachedConnections(context.Bm("connectionid"));
        }
    }
}
