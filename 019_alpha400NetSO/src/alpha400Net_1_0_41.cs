/*
 * Registers a service-object class through HardwareId and ServiceObject attributes; it inherits
 * everything from alpha400Net_1_0_35 and overrides only Test, which shows fixed message text.
 */
using System;
using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Editors;
using System.Windows.Forms;

namespace alpha400NetSO
{
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100"), ServiceObject("Alpha-400K Service Object", "1.0.041")]
    public class alpha400Net_1_0_41 : alpha400Net_1_0_35
    {
        public alpha400Net_1_0_41()
        {
        }
        public override void Test()
        {
            MessageBox.Show("1.0.031");
        }
    }
}
