using System;
using System.Collections.Generic;
using System.Data.Common;

namespace System.Data.CData.Exchange {
	/// <summary>Handles the SyncTransformSchema and SyncTransformRow events of a connection.</summary>
	public delegate void SyncTransformEventHandler(object sender, EventArgs e);

	/// <summary>Handles the RowUpdating event of a data adapter.</summary>
	public delegate void RowUpdatingEventHandler(object sender, RowUpdatingEventArgs e);

	/// <summary>Handles the RowUpdated event of a data adapter.</summary>
	public delegate void RowUpdatedEventHandler(object sender, RowUpdatedEventArgs e);

	/// <summary>Supplies schema definitions to a connection (SetSchemaDefinition): the names, and the text of each.</summary>
	public interface ISchemaDefinition {
		List<string> ListSchemas();
		string GetSchema(string schemaName);
	}
}

namespace ceo190K {
	/// <summary>The schema definitions a data connection reads: Uz lists the names, Ua gives one.</summary>
	internal interface ISchemaDefinitionSource {
		SimpleList<string> Uz();
		string Ua(string schemaName);
	}

	/// <summary>
	/// The base of the provider's property editors. E shows the editor of the given kind; with no
	/// window service (as here) the value is returned unchanged.
	/// </summary>
	public class PropertyEditorBase : System.Drawing.Design.UITypeEditor {
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context) {
			return System.Drawing.Design.UITypeEditorEditStyle.Modal;
		}

		protected object E(int kind, System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value) {
			return value;
		}
	}
}
