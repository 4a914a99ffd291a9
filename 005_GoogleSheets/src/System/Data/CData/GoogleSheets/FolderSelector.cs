/*
 * Lets a property grid edit a folder path through a modal folder-browser dialog, returning the
 * chosen path.
 */
using System;
using System.Windows.Forms;
using System.Security.Permissions;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;

namespace System.Data.CData.GoogleSheets {
	public class FolderSelector : System.Drawing.Design.UITypeEditor {
		
		/*
		 * This is for folder select
		 */
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
			return UITypeEditorEditStyle.Modal;
		}
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
			FolderBrowserDialog  folderBrowserDialog1=new FolderBrowserDialog();
			// Any result other than OK, such as cancelling, leaves the incoming value unchanged.
			DialogResult ret = folderBrowserDialog1.ShowDialog();
			if (ret==DialogResult.OK){
				return folderBrowserDialog1.SelectedPath;
			}else{
				return value;
			}
		}
	}
}
