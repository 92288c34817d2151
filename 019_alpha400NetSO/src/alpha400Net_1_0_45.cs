/*
 * Adds device class 1.0.45 on top of 1.0.44, changing only the service object version and the
 * version text Test shows.
 */
using System;

using Lanvarel.alpha400Net;

namespace alpha400NetSO
{
    #region alpha400Net v1.0.45
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100")]
    [ServiceObject("Alpha-400K Service Object", "1.0.045")]
    public class alpha400Net_1_0_45 : alpha400Net_1_0_44
    {
        public override void Test()
        {
            System.Windows.Forms.MessageBox.Show("1.0.45");
        }
    }
    #endregion
}
