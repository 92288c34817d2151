using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Windows.Forms;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Folder path chosen with the folder browser ("..." button); Cancel keeps the old path.
    /// </summary>
    public class DirectoryNameEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
                return UITypeEditorEditStyle.Modal;
            else
                return base.GetEditStyle(context);
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if (context == null || provider == null) return base.EditValue(context, provider, value);

            using (FolderBrowserDialog dialog = new FolderBrowserDialog())
            {
                dialog.Description = GridText.Localize("SelectFolderLocation");
                dialog.ShowNewFolderButton = true;
                string current = value as string;
                if (!String.IsNullOrEmpty(current) && Directory.Exists(current)) dialog.SelectedPath = current;
                if (dialog.ShowDialog() == DialogResult.OK) return dialog.SelectedPath;
            }
            return value;
        }
    }
}
