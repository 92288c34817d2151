/*
 * Drop-down PropertyGrid editor that edits a string as a set of checked list items. The property
 * name selects one of three ListViews held in GlobalData; items whose text appears in the current
 * value are checked, the list is shown, and the checked texts are joined as "A;B;". A list without
 * MultiSelect keeps only the first checked text.
 */
using System;
using System.Windows.Forms.Design;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.Drawing.Design;
using Telbebex.CommonLibrary;

namespace JalreTia.PropertyGridExt
{
    public class StringListEditor : UITypeEditor
    {
        private string LocaleString(string stringToLocalize)
        {
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if (context != null && provider != null)
            {
                IWindowsFormsEditorService editorService = null;
                editorService = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));

                // For any other property name this empty list is shown, so the result is an empty
                // string.
                ListView listView = new ListView();

                switch (context.PropertyDescriptor.Name)
                {
                    case "OptionList":
                        listView = GlobalData.ListViewOption;
                        break;
                    case "OptionList1":
                        listView = GlobalData.ListViewOption1;
                        break;
                    case "OptionList2":
                        listView = GlobalData.ListViewOption2;
                        break;
                    default:
                        break;
                }

                string strOptions = "";

                foreach (ListViewItem li in listView.Items)
                {
                    // Contains is a substring test, so a value of "AB;" also checks an item named
                    // "A".
                    li.Checked = value != null && value.ToString().Contains(li.Text);
                }
 

                // DropDownControl returns only after the drop-down closes, so the checked items
                // below reflect the user's choice.
                editorService.DropDownControl(listView);

                foreach (ListViewItem li in listView.CheckedItems)
                {
                    if (!String.IsNullOrEmpty(li.Text)) strOptions += li.Text + ";";
                }

                // Example: "A;B;" splits into A, B and an empty part, leaving "A;"; with nothing
                // checked the empty string would become ";" and is reset to "".
                if (!listView.MultiSelect)
                {
                    string[] ses = strOptions.Split(';');
                    strOptions = ses.Length > 0 ? ses[0] + ";" : "";

                    if (strOptions == ";") strOptions = "";
                }

                value = strOptions;
            }

            // Without a context or provider the incoming value reaches the base editor unchanged.
            return base.EditValue(context, provider, value);
        }

        public override UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            if (context != null)
                return UITypeEditorEditStyle.DropDown;
            else
                return base.GetEditStyle(context);
        }
    }
}
