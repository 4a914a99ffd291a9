using System.Drawing.Design;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.ComponentModel;

namespace System.Data.CData.Twitter {
  /// <summary>
  /// Modal file picker for path-valued settings.
  /// </summary>
  public class FileSelector : UITypeEditor {
    public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
      return UITypeEditorEditStyle.Modal;
    }
    public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
      OpenFileDialog ofd = new OpenFileDialog();
      // A path to a file that does not exist yet can be chosen.
      ofd.CheckFileExists = false;
      DialogResult dlgres = ofd.ShowDialog();
      if (dlgres==DialogResult.OK) {
        return ofd.FileName;
      }
      // Cancelling keeps the current value unchanged.
      return value; 
    }
  }
}
