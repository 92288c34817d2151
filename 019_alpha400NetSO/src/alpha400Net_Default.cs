/*
 * Registers a device class for the given HID hardware ID that offers no working service. Apart
 * from the DeviceName text, each overridden operation throws an Exception carrying the
 * IDS_NO_SERVICE resource message. Callers that read or write options, PLU data or the journal get
 * that failure instead of device traffic.
 */
using System;
using System.Windows.Forms;
using Lanvarel.HidLibrary;
using Lanvarel.alpha400Net;
using Lanvarel;

namespace alpha400NetSO
{
    [ServiceObject("Alpha-400K Service Object", "1.0.000")]
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100")]
    public class alpha400Net_Default : EcrDevice
    {
        /// <summary>
        /// This name is the only member that returns normally, so it can label the device while
        /// every operation fails.
        /// </summary>
        public override string DeviceName { get { return "Alpha400K No Service"; } }
        public override void ReadOptions()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }
        public override void WriteOptions()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }
        public override void ReadPLU()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }
        public override void WritePLU()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        public override void LoadPLU(string filename)
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        /// <summary>
        /// Allocation throws as well, so this class never produces a PluRecord.
        /// </summary>
        public override global::Lanvarel.alpha400Net.PluRecord AllocatePLURecord()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }
        public override void ZReportPLU(string filename)
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        public override void ReadJournal()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        /// <summary>
        /// The feature and output report getters throw too, so no HID report can be built through
        /// this class.
        /// </summary>
        protected override global::Lanvarel.HidLibrary.Report GetFeatureReport()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        protected override global::Lanvarel.HidLibrary.Report GetOutputReport()
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        public override void SavePLU(string filename)
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

        public override void DumpOptions(string filename)
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }
        public override void SaveJournal(string filename)
        {
            throw new Exception(Resources.IDS_NO_SERVICE);
        }

    }
}
