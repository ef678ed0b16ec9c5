#region Using directives

using System;

using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;

#endregion


namespace EvtaLor
{
   /// <summary>
   /// The kernel32.dll file functions that reach a HID device through its path.
   /// </summary>
   internal sealed class FileIO
   {
      [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
      internal static extern SafeFileHandle CreateFile(String lpFileName, UInt32 dwDesiredAccess, UInt32 dwShareMode, IntPtr lpSecurityAttributes, UInt32 dwCreationDisposition, Int32 dwFlagsAndAttributes, Int32 hTemplateFile);

      [DllImport("kernel32.dll", SetLastError = true)]
      internal static extern Boolean ReadFile(SafeFileHandle hFile, Byte[] lpBuffer, Int32 nNumberOfBytesToRead, ref Int32 lpNumberOfBytesRead, IntPtr lpOverlapped);

      [DllImport("kernel32.dll", SetLastError = true)]
      internal static extern Boolean WriteFile(SafeFileHandle hFile, Byte[] lpBuffer, Int32 nNumberOfBytesToWrite, ref Int32 lpNumberOfBytesWritten, IntPtr lpOverlapped);

      [DllImport("kernel32.dll", SetLastError = true)]
      internal static extern Boolean CancelIoEx(SafeFileHandle hFile, IntPtr lpOverlapped);
   }
}
