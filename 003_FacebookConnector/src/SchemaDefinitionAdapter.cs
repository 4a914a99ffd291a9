/*
 * Wraps an ISchemaDefinition as a SchemaSource and forwards schema listing and lookup to it. A
 * null definition gives an empty list and a null schema instead of a call on null.
 */
using System;
using System.Data.CData.Facebook;

namespace FacebookConnector {
  internal class SchemaDefinitionAdapter : SchemaSource {
    private ISchemaDefinition schemaDefinition;
    public SchemaDefinitionAdapter(ISchemaDefinition schemaDefinition) {
      this.schemaDefinition = schemaDefinition;
    }

    public ResultList<string> ListSchemaNames() {
      if (schemaDefinition == null) {
        return new ResultList<String>();
      }
      // The cast requires ListSchemas to return a ResultList<String> at runtime.
      return (ResultList<String>)schemaDefinition.ListSchemas();
    }

    public string GetSchemaDefinition(string tables) {
      if (schemaDefinition == null) {
        return null;
      }
      return schemaDefinition.GetSchema(tables);
    }
  }
}
