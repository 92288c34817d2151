using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Editor of the server's device list (List&lt;Client&gt;). On OK the list becomes GlobalData.CurrentClientCollection
    /// and SectionManager.RefreshConfig writes it to the device sections of the current server.
    /// </summary>
    public class ExtendedPropertiesCollectionEditor : CollectionEditor
    {
        private bool _accepted;

        public ExtendedPropertiesCollectionEditor()
            : this(typeof(List<Client>))
        {
        }

        public ExtendedPropertiesCollectionEditor(Type type)
            : base(type)
        {
        }

        protected override Type CreateCollectionItemType()
        {
            return typeof(Client);
        }

        protected override CollectionForm CreateCollectionForm()
        {
            CollectionForm form = base.CreateCollectionForm();
            form.Text = GridText.Localize("DeviceCollection");
            form.FormClosed += delegate { _accepted = form.DialogResult == DialogResult.OK; };
            return form;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            _accepted = false;
            object result = base.EditValue(context, provider, value);
            IEnumerable<Client> clients = result as IEnumerable<Client>;
            if (_accepted && clients != null)
            {
                try
                {
                    GlobalData.CurrentClientCollection = new List<Client>(clients);
                    if (GlobalData.SectionManager != null) GlobalData.SectionManager.RefreshConfig();
                }
                catch (Exception ex)
                {
                    JalreTia.Managers.Logger.RegisterMessage("ExtendedPropertiesCollectionEditor", ex);
                }
            }
            return result;
        }
    }
}
