using System;
using System.Windows.Forms;
using System.Resources;

using ListViewItem = System.Windows.Forms.ListViewItem;
using ComboBox = System.Windows.Forms.ComboBox;
using Keys = System.Windows.Forms.Keys;
using Control = System.Windows.Forms.Control;

using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Devices.MS115;
using Lanvarel.alpha400Net.Editors;

namespace alpha400NetSO
{
    /// <summary>
    /// Служебный обьект ККМ alpha400, в полном объеме (с ФЗ54).
    /// </summary>
    [ServiceObject("Alpha-400K Service Object", "1.0.061")]
    [HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
    public class alpha400Net_1_0_61 : alpha400Net_1_0_60
    {
        /// <summary>
        /// Тест написания описательного класса. Отображает информационное сообщение.
        /// </summary>
        public override void Test()
        {
            MessageBox.Show("1.0.61");
        }
    }
}
