/*
 * Lets a property grid edit a folder-valued setting. GetEditStyle asks the grid for a modal
 * editor, and EditValue opens a folder dialog. It returns the chosen path, or the incoming value
 * when the dialog is cancelled.
 */
using System.Drawing.Design;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.ComponentModel;

namespace System.Data.CData.Twitter {
  /// <summary>
  /// Modal folder picker for directory-valued settings.
  /// </summary>
  public class FolderSelector : UITypeEditor {
    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
      return UITypeEditorEditStyle.Modal;
    }
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      FolderBrowserDialog fbd = new FolderBrowserDialog();
      DialogResult dlgres = fbd.ShowDialog();
      if (dlgres==DialogResult.OK) {
        return fbd.SelectedPath;
      }
      // Cancelling keeps the current value unchanged.
      return value; 
    }
  }
}
