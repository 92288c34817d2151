/*
 * Adds device class 1.0.51 on top of 1.0.49, so it also lacks the 1.0.48 DeviceName override; only
 * version texts change.
 */
using System;

using Lanvarel.alpha400Net;

namespace alpha400NetSO
{
    #region alpha400Net v1.0.51
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100")]
    [ServiceObject("Alpha-400K Service Object", "1.0.051")]
    public class alpha400Net_1_0_51 : alpha400Net_1_0_49
    {
        public override void Test()
        {
            System.Windows.Forms.MessageBox.Show("1.0.51");
        }
    }
    #endregion
}
