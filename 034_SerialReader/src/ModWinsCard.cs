using System.Runtime.InteropServices;

namespace SerialReader
{
    /// <summary>
    /// The smart-card (PC/SC) functions of Windows (winscard.dll) that the card reader mode calls. Windows only.
    /// </summary>
    public static class ModWinsCard
    {
        public const int SCARD_S_SUCCESS = 0;
        public const int SCARD_SCOPE_USER = 0;
        public const int SCARD_SHARE_SHARED = 2;
        public const int SCARD_PROTOCOL_T0 = 1;
        public const int SCARD_PROTOCOL_T1 = 2;
        public const int SCARD_UNPOWER_CARD = 2;

        [StructLayout(LayoutKind.Sequential)]
        public struct SCARD_IO_REQUEST
        {
            public int dwProtocol;
            public int cbPciLength;
        }

        [DllImport("winscard.dll")]
        public static extern int SCardEstablishContext(int dwScope, int pvReserved1, int pvReserved2, ref int phContext);

        [DllImport("winscard.dll")]
        public static extern int SCardReleaseContext(int hContext);

        [DllImport("winscard.dll", EntryPoint = "SCardListReadersA", CharSet = CharSet.Ansi)]
        public static extern int SCardListReaders(int hContext, byte[] groups, byte[] readers, ref int pcchReaders);

        [DllImport("winscard.dll", EntryPoint = "SCardConnectA", CharSet = CharSet.Ansi)]
        public static extern int SCardConnect(int hContext, string szReaderName, int dwShareMode, int dwPrefProtocol, ref int phCard, ref int activeProtocol);

        [DllImport("winscard.dll")]
        public static extern int SCardDisconnect(int hCard, int disposition);

        [DllImport("winscard.dll", EntryPoint = "SCardStatusA", CharSet = CharSet.Ansi)]
        public static extern int SCardStatus(int hCard, string szReaderName, ref int pcchReaderLen, ref int state, ref int protocol, ref byte atr, ref int atrLen);

        [DllImport("winscard.dll")]
        public static extern int SCardTransmit(int hCard, ref SCARD_IO_REQUEST pioSendRequest, ref byte sendBuff, int sendBuffLen,
            ref SCARD_IO_REQUEST pioRecvRequest, ref byte recvBuff, ref int recvBuffLen);
    }
}
