/*
 * Holds a table's name, description, schema name and property map, which the schema operations
 * write out as one row each.
 */
using EvdeFen.Sql;

namespace GoogleSheets {
	internal class TableDescriptor {
		private string tableName;
		private string description;
		private string schemaName;
		private ObjectMap properties;
		public string TableName() {
			return tableName;
		}

		public string Description() {
			return description;
		}

		public string SchemaName() {
			return schemaName;
		}

		public ObjectMap Properties() {
			return properties;
		}
	}
}
