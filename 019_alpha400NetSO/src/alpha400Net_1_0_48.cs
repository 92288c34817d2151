/*
 * Adds device class 1.0.48 on top of 1.0.47 under the name "Alpha-400 Service Object", with its
 * own Test text and a device name override.
 */
using System;

using Lanvarel.alpha400Net;

namespace alpha400NetSO
{
    #region alpha400Net v1.0.48
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100")]
    [ServiceObject("Alpha-400 Service Object", "1.0.048")]
    public class alpha400Net_1_0_48 : alpha400Net_1_0_47
    {
        public override void Test()
        {
            System.Windows.Forms.MessageBox.Show("1.0.48");
        }

        public override string DeviceName
        {
            get
            {
                // Builds the name from a resource format string filled with the serial number and
                // firmware version.
                return String.Format(Resources.IDS_ENVD_DEVICE_NAME, SerialNum, FwVersion);
            }
        }
    }
    #endregion
}
