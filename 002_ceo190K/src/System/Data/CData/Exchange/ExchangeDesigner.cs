/*
 * Two modal property-grid editors that each open a standard dialog when the user edits the value.
 * On OK they return the chosen file path or folder path; otherwise they return the unchanged
 * value, so cancelling leaves the property as it was.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;

namespace System.Data.CData.Exchange
{
	public class FileSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			var fileDialog = new OpenFileDialog();
			// Turning off the existence check lets the user type a path to a file that does not
			// exist yet.
			fileDialog.CheckFileExists = false;
			DialogResult result = fileDialog.ShowDialog();
			if (result == DialogResult.OK)
			{
				return fileDialog.FileName;
			}
			else
			{
				return value;
			}
		}
	}

	public class FolderSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			var folderDialog = new FolderBrowserDialog();
			DialogResult result = folderDialog.ShowDialog();
			if (result == DialogResult.OK)
			{
				return folderDialog.SelectedPath;
			}
			else
			{
				return value;
			}
		}

	}
}
