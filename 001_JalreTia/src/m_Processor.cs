/*
 * Plain holder of processor identification fields, defaulting to an unknown model, AMD and zeros.
 */
namespace JalreTia
{
    public class m_Processor
    {
        public ProcessorModel Processor = ProcessorModel.UNKNOWN;
        public Manufacturer Manufacturer = Manufacturer.AMD;
        public byte Family = 0;
        /// <summary>
        /// Unlike the byte fields, int allows values above 255.
        /// </summary>
        public int ExFamily = 0;
        public byte Model = 0;
        public byte ExModel = 0;
        public byte Stepping = 0;
    }
}
