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
        private List<Client> _accepted;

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
            // Mono's OK button closes the form without a DialogResult (its Cancel button gives Cancel), and the grid's
            // repaint that follows refills the edited list from the settings: the list is taken as the form closes
            form.FormClosed += delegate
            {
                _accepted = form.DialogResult != DialogResult.Cancel && form.EditValue is IEnumerable<Client>
                    ? new List<Client>((IEnumerable<Client>)form.EditValue) : null;
            };
            return form;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            _accepted = null;
            object result = base.EditValue(context, provider, value);
            if (_accepted != null)
            {
                try
                {
                    GlobalData.CurrentClientCollection = _accepted;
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
