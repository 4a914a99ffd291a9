/*
 * Lets a property grid edit a file path through a modal open-file dialog.
 */
using System;
using System.Windows.Forms;
using System.Security.Permissions;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;

namespace System.Data.CData.GoogleSheets {
	public class FileSelector : System.Drawing.Design.UITypeEditor {

		/*
		 * This is for file open
		 */
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
			return UITypeEditorEditStyle.Modal;
		}
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
			OpenFileDialog  openFileDialog1=new OpenFileDialog();
			// Existence is not checked, so a new file name can be typed.
			openFileDialog1.CheckFileExists=false;
			DialogResult ret = openFileDialog1.ShowDialog();
			// Cancelling or closing the dialog returns the incoming value unchanged.
			if (ret==DialogResult.OK){
				return openFileDialog1.FileName;
			}else{
				return value;
			}
		}
	}
}
