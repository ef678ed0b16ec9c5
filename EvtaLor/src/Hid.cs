#region Using directives

using System;

using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;

#endregion


namespace EvtaLor
{
   /// <summary>
   /// The hid.dll functions: the HID interface class and the device's input report.
   /// </summary>
   internal sealed class Hid
   {
      [DllImport("hid.dll", SetLastError = true)]
      internal static extern void HidD_GetHidGuid(ref Guid HidGuid);

      [DllImport("hid.dll", SetLastError = true)]
      internal static extern Boolean HidD_GetInputReport(SafeFileHandle HidDeviceObject, Byte[] lpReportBuffer, Int32 ReportBufferLength);
   }
}
