using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;

namespace System.Data.CData.MySQL
{
	/// <summary>Modal file picker for path-valued settings.</summary>
	public class FileSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			OpenFileDialog ofd = new OpenFileDialog();
			ofd.CheckFileExists = false;
			return ofd.ShowDialog() == DialogResult.OK ? ofd.FileName : value;
		}
	}

	/// <summary>Modal folder picker for directory-valued settings.</summary>
	public class FolderSelector : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			FolderBrowserDialog fbd = new FolderBrowserDialog();
			return fbd.ShowDialog() == DialogResult.OK ? fbd.SelectedPath : value;
		}
	}

	/// <summary>
	/// Editor of the About setting: EditValue shows the setting's text (the product's name and
	/// build) and keeps the value.
	/// </summary>
	public class ValueEditorBase : UITypeEditor
	{
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.Modal;
		}

		public object EditValue(int kind, ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			MessageBox.Show(Convert.ToString(value), "About");
			return value;
		}
	}
}
