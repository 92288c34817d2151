using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing.Design;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Drop-down check list over a string of the form "name1;name2;". Entries of the value that are not in the list
    /// stay offered (checked), so nothing is lost while the list is unavailable.
    /// </summary>
    public abstract class CheckListEditor : UITypeEditor
    {
        protected abstract IEnumerable<string> GetItems(ITypeDescriptorContext context);

        public static List<string> SplitList(string text)
        {
            if (String.IsNullOrEmpty(text)) return new List<string>();
            return text.Split(';').Where(item => item.Trim().Length > 0).ToList();
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
                return UITypeEditorEditStyle.DropDown;
            else
                return base.GetEditStyle(context);
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if (context == null || provider == null) return base.EditValue(context, provider, value);
            IWindowsFormsEditorService editorService = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
            if (editorService == null) return value;

            List<string> selected = SplitList(value as string);
            List<string> items = new List<string>();
            try
            {
                IEnumerable<string> source = GetItems(context);
                if (source != null) items.AddRange(source.Where(item => item != null && item.Trim().Length > 0));
            }
            catch (Exception ex)
            {
                JalreTia.Managers.Logger.RegisterMessage(GetType().Name, ex);
            }
            items.AddRange(selected.Where(item => !items.Contains(item)));
            items = items.Distinct().ToList();
            if (items.Count == 0) return value;

            using (CheckedListBox listBox = new CheckedListBox())
            {
                listBox.CheckOnClick = true;
                listBox.BorderStyle = BorderStyle.None;
                foreach (string item in items)
                {
                    listBox.Items.Add(item, selected.Contains(item));
                }
                listBox.Height = Math.Min(items.Count, 15) * listBox.ItemHeight + 6;

                editorService.DropDownControl(listBox);

                StringBuilder result = new StringBuilder();
                foreach (object item in listBox.CheckedItems)
                {
                    result.Append(item).Append(';');
                }
                return result.ToString();
            }
        }
    }

    /// <summary>
    /// Goods groups list: the group names of the warehouse database (GlobalData.WHGroups).
    /// </summary>
    public class GroupsEditor : CheckListEditor
    {
        protected override IEnumerable<string> GetItems(ITypeDescriptorContext context)
        {
            return GlobalData.WHGroups;
        }
    }

    /// <summary>
    /// Partner groups list: the partner group names of the warehouse database, in code order.
    /// </summary>
    public class PartnersGroupsEditor : CheckListEditor
    {
        protected override IEnumerable<string> GetItems(ITypeDescriptorContext context)
        {
            List<string> names = new List<string>();
            if (GlobalData.WHPro == null || GlobalData.WHPro.dbApp == null) return names;
            DataSet groups = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM partnersgroups ORDER BY Code", "partnersgroups");
            if (groups != null && groups.Tables.Count > 0)
            {
                foreach (DataRow row in groups.Tables[0].Rows)
                {
                    names.Add(row["Name"].ToString());
                }
            }
            return names;
        }
    }

    /// <summary>
    /// Document types list: the plug-in's DocumentTypes, translated (plug-in's dictionary first), as the server
    /// type setter writes them.
    /// </summary>
    public class DocumentTypesEditor : CheckListEditor
    {
        protected override IEnumerable<string> GetItems(ITypeDescriptorContext context)
        {
            DeviceServer server = GridText.CurrentServer(context);
            if (server == null || server.DocumentTypes == null) return null;
            return server.DocumentTypes.Select(type => GridText.Localize(server, type.ToString()));
        }
    }
}
