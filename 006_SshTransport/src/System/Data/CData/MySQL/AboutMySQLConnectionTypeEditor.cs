/*
 * Supplies the design-time editor for the connection's About property. Editing passes straight to
 * the shared base editor with a fixed first argument of 0 and returns that result unchanged.
 */
#pragma warning disable 1591

using System.ComponentModel;
using System.Runtime.InteropServices;
using SshTransport;

namespace System.Data.CData.MySQL {
	[ComVisible(false)]
	public class AboutMySQLConnectionTypeEditor : ValueEditorBase {

		public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value) {
			object val = base.EditValue(0, context, provider, value);
			return val;
		}
	}
}

#pragma warning restore 1591
