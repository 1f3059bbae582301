using System.Runtime.InteropServices;

namespace BraviVex
{
    /// <summary>
    /// The HID cache McHid.dll: it posts the form the panel's plug, unplug and read messages.
    /// </summary>
    static class HIDInterface
    {
        [DllImport("McHid.dll")]
        public static extern bool hidConnect(int hWnd);

        [DllImport("McHid.dll")]
        public static extern int hidGetVendorID(int DeviceHandle);

        [DllImport("McHid.dll")]
        public static extern int hidGetProductID(int DeviceHandle);

        [DllImport("McHid.dll")]
        public static extern void hidSetReadNotify(int DeviceHandle, bool Notify);

        [DllImport("McHid.dll")]
        public static extern bool hidRead(int DeviceHandle, ref byte Data);
    }
}
