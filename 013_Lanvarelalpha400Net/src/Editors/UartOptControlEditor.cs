/*
 * Supplies a drop-down property-grid editor for UART_TYPE values. GetEditStyle reports DropDown
 * whenever a context exists. EditValue shows a UartOptControl seeded with the current value and
 * returns the control's Value, passed through the base EditValue.
 */
using System;
using System.Drawing.Design;
using System.ComponentModel;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Lanvarel.alpha400Net.Editors
{
    public class UartOptControlEditor : UITypeEditor
    {
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            if ((context != null) && (provider != null))
            {
                IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
                if (edSvc != null)
                {
                    UartOptControl ctrl = new UartOptControl((UART_TYPE)value);
                    ctrl.Tag = edSvc;
                    // DropDownControl returns only after the drop-down closes, so ctrl.Value is
                    // read once the user has finished.
                    edSvc.DropDownControl(ctrl);

                    // Extract return value.
                    value = ctrl.Value;
                }
            }
            return (base.EditValue(context, provider, value));
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
            {
                return (UITypeEditorEditStyle.DropDown);
            }
            return (base.GetEditStyle(context));
        }
    }
}
