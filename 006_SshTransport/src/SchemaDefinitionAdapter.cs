/*
 * Wraps an optional public ISchemaDefinition so the connection's data layer can query schemas
 * through SchemaDefinitionBase. If nothing is wrapped, the schema list is empty and a name lookup
 * returns null.
 */
namespace SshTransport {
	internal class SchemaDefinitionAdapter : SchemaDefinitionBase {
		System.Data.CData.MySQL.ISchemaDefinition _schemaDefinition;

		public SchemaDefinitionAdapter(System.Data.CData.MySQL.ISchemaDefinition schemaDefinition) {
			_schemaDefinition = schemaDefinition;
		}

		public ParameterCollection<string> GetSchemaList() {
			if (_schemaDefinition == null)
				return new ParameterCollection<string>();
			return (ParameterCollection<string>)_schemaDefinition.ListSchemas();
		}


		public string GetSchemaByName(string tableName) {
			if (_schemaDefinition == null)
				return null;
			return _schemaDefinition.GetSchema(tableName);
		}

	}
}
