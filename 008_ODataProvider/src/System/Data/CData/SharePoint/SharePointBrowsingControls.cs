/*
 * Design-time helpers for property grids: two modal editors that put a chosen file path or folder
 * path into a property, and two property attributes. CandidateValueAttribute holds a
 * comma-separated list that the connection-string converter turns into drop-down values.
 */
namespace System.Data.CData.SharePoint
{
    using System;
    using System.ComponentModel;
    using System.Drawing.Design;
    using System.Windows.Forms.Design;
    using System.Windows.Forms;

    public class FileSelector : UITypeEditor {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return UITypeEditorEditStyle.Modal; }
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
            OpenFileDialog fd = new OpenFileDialog();
            // CheckFileExists is off, so the dialog accepts a path to a file that does not exist
            // yet.
            fd.CheckFileExists = false;
            if (fd.ShowDialog() == DialogResult.OK) { return fd.FileName; }
            // Cancelling either dialog returns the original value unchanged.
            return value;
        }
    }
    public class FolderSelector : UITypeEditor {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return UITypeEditorEditStyle.Modal; }
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
            FolderBrowserDialog fd = new FolderBrowserDialog();
            if (fd.ShowDialog() == DialogResult.OK) { return fd.SelectedPath; }
            return value;
        }
    }

    [AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
    public sealed class CandidateValueAttribute : Attribute {
        /// <summary>
        /// Comma-separated candidate list, split by the converter without trimming.
        /// </summary>
        private string _value;
        public string Value { get { return _value; } }
        public CandidateValueAttribute(string value) { _value = value; }
    }

    [AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
    public sealed class MyBrowsableAttribute : Attribute {
        /// <summary>
        /// Stored and returned only; nothing shown here reads it.
        /// </summary>
        private int namedInt;
        public MyBrowsableAttribute() : base() { }
        public int NamedInt {
            set { namedInt = value; }
            get { return namedInt; }
        }
    }
}
