/*
 * Tracks up to four USB HID drawer devices, one per port number 1 to 4, and reports whether each
 * is open or closed. OpenDevice lists HID device paths and keeps those whose path carries the
 * target vendor and product IDs. It reloads a port-to-device-ID map from an XML file, then binds
 * the port's reader to the first listed path it can use. The readers call OnStatusChange1-4, which
 * update APGdeviceStatus and pass it to the callback set by AssignCallback. They also raise thread
 * faults, whose handlers mark the port in error and reopen it until its ID validates. All per-port
 * arrays are indexed by port number minus one, and OpenDrawer needs OpenDevice to have built the
 * port's reader first.
 */
#region Using directives

using System;

using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

using Microsoft.Win32.SafeHandles;
using System.IO;						 // FileStream

#endregion


namespace EvtaLor
{
   /// <summary>
   /// Four separate delegate types with the same signature, one per reader class, so each
   /// HidReaderN is typed to its own port's handler.
   /// </summary>
   public delegate void ThreadExceptionCallback1(Exception e);
   public delegate void ThreadExceptionCallback2(Exception e);
   public delegate void ThreadExceptionCallback3(Exception e);
   public delegate void ThreadExceptionCallback4(Exception e);

   /// <summary>
   /// Per-port data callbacks; OnStatusChangeN reads byte 1 of the array they deliver, so each
   /// report must hold at least two bytes.
   /// </summary>
   public delegate void DataReadCallback1(Byte[] data);
   public delegate void DataReadCallback2(Byte[] data);
   public delegate void DataReadCallback3(Byte[] data);
   public delegate void DataReadCallback4(Byte[] data);

   /// <summary>
   /// Keeps all port state in parallel fixed-size arrays whose slot k serves port k+1, so the port
   /// number 1 to 4 passed to the public methods selects the slot.
   /// </summary>
   public class USBMDDNETSUSN
   {
      /// <summary>
      /// index is the port number 1 to 4; status is the value held in APGdeviceStatus for that
      /// port, 1 or 0.
      /// </summary>
      public delegate void CallbackDelegate(int index, int status);

      /// <summary>
      /// Supplies the list of installed HID device paths that FindHIDDevices filters.
      /// </summary>
      DeviceManagement MyDeviceManagement = new DeviceManagement();
      Hid mHid = new Hid();

      /// <summary>
      /// Temporary handle opened and closed inside FindHIDDevices; it is shared with the catch
      /// block there so the handle is released when scanning throws.
      /// </summary>
      SafeFileHandle hidHandle;

      /// <summary>
      /// Filled through FindDeviceFromGuid; the scan in FindHIDDevices stops at the first null
      /// entry.
      /// </summary>
      private string[] devicePathName = new string[128];
      /// <summary>
      /// Only slots 0 to 3 are cleared and filled, holding the matching paths in the order they
      /// were listed.
      /// </summary>
      string[] APGdevicePathName = new string[128];							// max of 128 devices to be interrogated

      /// <summary>
      /// Number of matching paths stored in APGdevicePathName, from 0 to 4; OpenDevice loops only
      /// over this many.
      /// </summary>
      private int APGHIDdeviceCount;

      int[] APGHIDId = new int[16];
      /// <summary>
      /// Only slots 0 to 3 are read or written; 1 and 0 follow the drawer reports in
      /// OnStatusChangeN, and the fault handlers also set 1.
      /// </summary>
      int[] APGdeviceStatus = new int[16];									// Open(1)/Close(0) Status

      /// <summary>
      /// Device ID accepted on each port; 0 marks a port with no ID yet. Values are bytes, so a
      /// stored ID is cut to 0..255 when written here.
      /// </summary>
      byte[] DevIDList = new byte[4];
      /// <summary>
      /// sDevIDField holds a port tag such as "USB2" and sHIDIDValue the ID text at the same index;
      /// both are refilled by ParseXML and rebuilt by UpdateConfigurationHIDList.
      /// </summary>
      String[] sDevIDField = new string[4];
      String[] sHIDIDValue = new string[4];
      /// <summary>
      /// Path currently claimed by each port; "" means none. OpenDevice checks every slot so two
      /// ports never open the same path, and CloseDevice clears the slot.
      /// </summary>
      String[] sHIDPathName = new string[4] { "", "", "", "" };

      /// <summary>
      /// Set to 1 while a fault handler is reopening that port; OpenDrawer and DrawerStatus return
      /// -1 during that time.
      /// </summary>
      byte[] HIDDeviceError = new byte[4] { 0, 0, 0, 0 };

      /// <summary>
      /// One reader per port; each is replaced, not reused, whenever its port is reopened.
      /// </summary>
      HidReader1 hidReader1;

      HidReader2 hidReader2;

      HidReader3 hidReader3;

      HidReader4 hidReader4;

      /// <summary>
      /// Standard Win32 CreateFile share, access and creation flags.
      /// </summary>
      const uint FILE_SHARE_READ = 0x00000001;
      const uint FILE_SHARE_WRITE = 0x00000002;
      const uint GENERIC_READ = 0x80000000;
      const uint GENERIC_WRITE = 0x40000000;
      const uint OPEN_EXISTING = 3;

      /// <summary>
      /// Called only when bStatusNotify is true, so a null callback must not be paired with notify
      /// set.
      /// </summary>
      CallbackDelegate StatusNotify;
      bool bStatusNotify;

      public USBMDDNETSUSN()
      {
          APGdeviceStatus[0] = 0;	// no update to APGdeviceStatus[] until first
          APGdeviceStatus[1] = 0;	// USB drawer open operation
          APGdeviceStatus[2] = 0;
          APGdeviceStatus[3] = 0;
      }

      ~USBMDDNETSUSN()
      {

      }

      private void Application_ApplicationExit(object sender, EventArgs e)
      {

      }

      /// <summary>
      /// Rebuilds APGdevicePathName and APGHIDdeviceCount from the installed HID paths, keeping up
      /// to four whose vendor and product IDs match. Returns true if any path matched, even one
      /// past the fourth. Any exception closes the temporary handle and is rethrown to OpenDevice.
      /// </summary>
      private bool FindHIDDevices()
      {
         Guid HIDGuid = Guid.Empty;
         int MemberIndex;
         int RENLAVIO_index = 0;
         int RENLAVIO_VID, RENLAVIO_PID;
         bool GotRENLAVIODevice;
         bool bFound;
         int i, j;
         char c;
         int strEnd;

         String vidField, pidField;
         String devicePath, vidPrefix, pidPrefix;
         int VID_Found;
         int PID_Found;

         vidField = "";
         devicePath = "";
         pidField = "";

         try
         {
            GotRENLAVIODevice = false;
            RENLAVIO_VID = 0x07c9;		// USBMDD NETS
            RENLAVIO_PID = 0x0500;		// USBMDD NETS

            VID_Found = 0;
            PID_Found = 0;

            // Only four slots are cleared because at most four are filled below; without this,
            // paths from an earlier scan would stay in place.
            for (i = 0; i < 4; i++)		// clear out device pathname list
            {
               APGdevicePathName[i] = "";
            }


            Hid.HidD_GetHidGuid(ref HIDGuid);								// look for all devices
            MyDeviceManagement.FindDeviceFromGuid(HIDGuid, ref devicePathName);	// returns pathnames list of all installed HID class devices

            GotRENLAVIODevice = false;
            // now start interrogating the devicePathName list
            // to get the info we need...

            MemberIndex = 0;

            // attempt to open the first device in list for temporary use...

            hidHandle = FileIO.CreateFile(devicePathName[MemberIndex], 0u, FILE_SHARE_READ | FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0);

            // for every entry in returned list - check for expected attributes
            strEnd = devicePathName.Length;

            // strEnd is the array length, but the loop normally ends earlier at the first null
            // path.
            for (i = 0; i < strEnd; i++)
            {
               // declare a local variable string, and assign to it the total
               // device instance name in the list at index MemberIndex (a zero-based index)
               devicePath = devicePathName[i];

               // Paths are packed at the front of the list, so the first null ends the useful
               // entries.
               if (devicePath == null) break;
               j = 0;
               vidField = "";
               pidField = "";
               VID_Found = 0;
               PID_Found = 0;

               // after the first '#' the VID_ and PID_ fields follow,
               // each one terminated by a character '&'
               while (j < devicePath.Length)
               {
                  c = devicePath[j];
                  j++;
                  // Characters before the first '#' are skipped. For a path containing
                  // "#vid_07c9&pid_0500&", vidField becomes "vid_07c9" and pidField "pid_0500";
                  // only the first '#' is used because of the break below.
                  if (c == '#')
                  {
                     bFound = false;
                     while (bFound == false)
                     {
                        c = devicePath[j];
                        j++;
                        if (c == '&')
                        {
                           bFound = true;
                        }
                        else
                        {
                           vidField = vidField + c;
                        }
                     }
                     // The PID field runs from the character after the first '&' up to the next
                     // '&'. A path with no '&' after the '#' runs past its end, and the exception
                     // goes to the catch block.
                     bFound = false;
                     while (bFound == false)
                     {
                        c = devicePath[j];
                        j++;
                        if (c == '&')
                        {
                           bFound = true;
                        }
                        else
                        {
                           pidField = pidField + c;
                        }
                     }
                     // Leaves the character loop once both fields are read, so later '#'
                     // characters in the same path are ignored.
                     break;
                  }
               }

               // A path with no '#' leaves both fields empty, so Substring throws here and the
               // catch block closes the handle and rethrows.
               vidPrefix = vidField.Substring(0, 4);
               pidPrefix = pidField.Substring(0, 4);
               // The comparison is case-sensitive, so upper-case "VID_" leaves VID_Found at 0 and
               // the path is not taken.
               if (vidPrefix == "vid_")
               {
                  if (pidPrefix == "pid_")
                  {
                     // The fields are read as hex. For example, "vid_07c9" gives 0x07c9, which
                     // equals RENLAVIO_VID.
                     VID_Found = int.Parse(vidField.Substring(4, 4), System.Globalization.NumberStyles.AllowHexSpecifier);
                     PID_Found = int.Parse(pidField.Substring(4, 4), System.Globalization.NumberStyles.AllowHexSpecifier);
                  }
               }


               // if we did not extract the VendorID and product ID numbers from this
               // device list item - this item is not a device that we are interested in 

               if (VID_Found == RENLAVIO_VID && PID_Found == RENLAVIO_PID)
               {
                  // Set on every match, so the return value reports a match even when all four
                  // slots were already full.
                  GotRENLAVIODevice = true;
                  if (RENLAVIO_index < 4)
                  {
                     // MemberIndex advances in step with i, so this is the same entry as devicePath.
                     // Devices past the fourth match still set GotRENLAVIODevice but get no slot.
                     APGdevicePathName[RENLAVIO_index] = devicePathName[MemberIndex];
                     RENLAVIO_index++;
                  }
               }
               MemberIndex = MemberIndex + 1;
            }	// end of for (i=0; i < strEnd;i++)


            // close the local Hid instance
            hidHandle.Close();
            // The count is capped at 4 because RENLAVIO_index stops rising once all four slots are
            // filled.
            APGHIDdeviceCount = RENLAVIO_index;

            // Callers can rely on APGHIDdeviceCount, not this result, to know how many paths were
            // kept.
            return GotRENLAVIODevice;

         }	// end of try
         catch (Exception)
         {
            // Closes the handle only if CreateFile has already run, then rethrows the original
            // exception unchanged.
            if (hidHandle != null)
            {
               hidHandle.Close();
            }
            throw;
         }

      }	// end of FindHIDDevices

      /// <summary>
      /// Decides whether a device reporting DevID may serve port HIdx (1 to 4). Example with
      /// DevIDList {5,0,0,0}: port 1 with ID 5 gives true; port 2 with ID 5 gives false because
      /// port 1 holds 5; port 2 with ID 7 stores 7 in slot 1, writes the file and gives true.
      /// </summary>
      private bool ValidateHIDID(int DevID, int HIdx)
      {
         int i;

         // Because DevID is compared as an int, an ID above 255 never equals a stored byte.
         if (DevIDList[HIdx - 1] == DevID)
         {
            return true;
         }

         // A zero entry means this port has no stored ID yet, so it can claim DevID. It can do so
         // only if no port already holds the same ID.
         if (DevIDList[HIdx - 1] == 0)
         {
            // The loop also checks this port's own slot, which is 0 here; an ID of 0 has already
            // matched that slot and returned true.
            for (i = 0; i < 4; i++)
            {
               if (DevID == DevIDList[i])
               {
                  return false;
               }
            }

            // The cast keeps the low byte, and the new map is written to the configuration file at
            // once so the claim survives restarts.
            DevIDList[HIdx - 1] = (byte)DevID;
            UpdateConfigurationHIDList();
            return true;
         }

         // A port that already holds a different nonzero ID rejects this device; both paths here
         // return false.
         if (DevIDList[HIdx - 1] != DevID)
         {
            return false;
         }

         return false;
      }

      /// <summary>
      /// Binds port HIdx (1 to 4) to a device and returns 1 on success, 0 otherwise. Example: port
      /// 1 already holds path A, and the list is [B, A] with B unclaimed. B is opened first; if its
      /// ID does not validate for port 1 it is closed, then A is reopened and 1 is returned.
      /// </summary>
      public int OpenDevice(int HIdx)
      {
         String pTag, pName;
         int DevID;
         int i;
         bool GotDevice;
         bool bExist;
         int iTag;

         GotDevice = false;
         bExist = false;

         // Must run first because it refills APGdevicePathName and APGHIDdeviceCount; its bool
         // result is not used, and its exceptions propagate to the caller.
         FindHIDDevices();

         // Replaces DevIDList with the file's contents on every call, so the file decides which ID
         // each port accepts.
         LoadConfigurationHIDList();

         switch (HIdx)
         {

            case 1:
               // All four cases follow these steps and differ only in reader type, tag and slot
               // index.
               for (i = 0; i < APGHIDdeviceCount; i++)
               {

                  pTag = "USB1";

                  pName = APGdevicePathName[i];

                  if (pName != null)
                  {
                     bExist = false;

                     // bExist becomes true if any port, this one included, currently holds the
                     // path.
                     for (iTag = 0; iTag < 4; iTag++)
                     {
                        if (pName == sHIDPathName[iTag])
                        {
                           bExist = true;
                           break;
                        }
                     }	// end of for (iTag=0; iTag < 4; iTag++)

                     // Only an unclaimed path can be tried as a new device for this port.
                     if (bExist == false)
                     {
                        // close this device
                        if (hidReader1 != null)
                        {
                           hidReader1.CloseDevice();
                           Thread.Sleep(250);
                        }

                        // The old reader was closed and given a 250 ms pause above before this one
                        // is built on the same or another path.
                        hidReader1 = new HidReader1(pTag, pName, new DataReadCallback1(OnStatusChange1));
                        hidReader1.ThreadExceptionEvent += new HidReader1.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent1);

                        // The reader's OpenDevice result is taken as the device ID checked against
                        // DevIDList.
                        DevID = hidReader1.OpenDevice();

                        // On a mismatch the reader is closed but stays in hidReader1, and the loop
                        // goes on to the next path.
                        if (ValidateHIDID(DevID, HIdx) == false)
                        {
                           hidReader1.CloseDevice();
                           continue;
                        }
                        GotDevice = true;

                        // Recording the path here makes the other ports skip it in their bExist
                        // check.
                        sHIDPathName[0] = pName;
                        break;
                     }
                     else
                     {
                        // The path is already claimed. When this port holds it, the port's reader
                        // is rebuilt on it and the method returns at once; a path held by another
                        // port is passed over.
                        if (sHIDPathName[0] == pName)
                        {
                           // close this device
                           if (hidReader1 != null)
                           {
                              hidReader1.CloseDevice();
                              Thread.Sleep(250);
                           }

                           hidReader1 = new HidReader1(pTag, pName, new DataReadCallback1(OnStatusChange1));
                           hidReader1.ThreadExceptionEvent += new HidReader1.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent1);
                           hidReader1.OpenDevice();
                           return 1;
                        }
                     }
                  }
               }

               break;

            // Same steps as case 1 for port 2, using slot index 1 and tag "USB2".
            case 2:

               for (i = 0; i < APGHIDdeviceCount; i++)
               {

                  pTag = "USB2";

                  pName = APGdevicePathName[i];

                  if (pName != null)
                  {
                     bExist = false;

                     for (iTag = 0; iTag < 4; iTag++)
                     {
                        if (pName == sHIDPathName[iTag])
                        {
                           bExist = true;
                           break;
                        }
                     }	// end of for (iTag=0; iTag < 4; iTag++)

                     if (bExist == false)
                     {
                        // close this device
                        if (hidReader2 != null)
                        {
                           hidReader2.CloseDevice();
                           Thread.Sleep(250);
                        }

                        hidReader2 = new HidReader2(pTag, pName, new DataReadCallback2(OnStatusChange2));
                        hidReader2.ThreadExceptionEvent += new HidReader2.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent2);

                        DevID = hidReader2.OpenDevice();

                        if (ValidateHIDID(DevID, HIdx) == false)
                        {
                           hidReader2.CloseDevice();
                           continue;
                        }
                        GotDevice = true;

                        sHIDPathName[1] = pName;
                        break;
                     }
                     else
                     {
                        if (sHIDPathName[1] == pName)
                        {
                           // close this device
                           if (hidReader2 != null)
                           {
                              hidReader2.CloseDevice();
                              Thread.Sleep(250);
                           }

                           hidReader2 = new HidReader2(pTag, pName, new DataReadCallback2(OnStatusChange2));
                           hidReader2.ThreadExceptionEvent += new HidReader2.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent2);
                           hidReader2.OpenDevice();
                           return 1;
                        }
                     }
                  }
               }

               break;

            // Same steps as case 1 for port 3, using slot index 2 and tag "USB3".
            case 3:

               for (i = 0; i < APGHIDdeviceCount; i++)
               {

                  pTag = "USB3";

                  pName = APGdevicePathName[i];

                  if (pName != null)
                  {
                     bExist = false;

                     for (iTag = 0; iTag < 4; iTag++)
                     {
                        if (pName == sHIDPathName[iTag])
                        {
                           bExist = true;
                           break;
                        }
                     }	// end of for (iTag=0; iTag < 4; iTag++)

                     if (bExist == false)
                     {
                        // close this device
                        if (hidReader3 != null)
                        {
                           hidReader3.CloseDevice();
                           Thread.Sleep(250);
                        }

                        hidReader3 = new HidReader3(pTag, pName, new DataReadCallback3(OnStatusChange3));
                        hidReader3.ThreadExceptionEvent += new HidReader3.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent3);

                        DevID = hidReader3.OpenDevice();

                        if (ValidateHIDID(DevID, HIdx) == false)
                        {
                           hidReader3.CloseDevice();
                           continue;
                        }
                        GotDevice = true;

                        sHIDPathName[2] = pName;
                        break;
                     }
                     else
                     {
                        if (sHIDPathName[2] == pName)
                        {
                           // close this device
                           if (hidReader3 != null)
                           {
                              hidReader3.CloseDevice();
                              Thread.Sleep(250);
                           }

                           hidReader3 = new HidReader3(pTag, pName, new DataReadCallback3(OnStatusChange3));
                           hidReader3.ThreadExceptionEvent += new HidReader3.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent3);
                           hidReader3.OpenDevice();
                           return 1;
                        }
                     }
                  }
               }

               break;

            // Same steps as case 1 for port 4, using slot index 3 and tag "USB4".
            case 4:

               for (i = 0; i < APGHIDdeviceCount; i++)
               {

                  pTag = "USB4";

                  pName = APGdevicePathName[i];

                  if (pName != null)
                  {
                     bExist = false;

                     for (iTag = 0; iTag < 4; iTag++)
                     {
                        if (pName == sHIDPathName[iTag])
                        {
                           bExist = true;
                           break;
                        }
                     }	// end of for (iTag=0; iTag < 4; iTag++)

                     if (bExist == false)
                     {
                        // close this device
                        if (hidReader4 != null)
                        {
                           hidReader4.CloseDevice();
                           Thread.Sleep(250);
                        }

                        hidReader4 = new HidReader4(pTag, pName, new DataReadCallback4(OnStatusChange4));
                        hidReader4.ThreadExceptionEvent += new HidReader4.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent4);

                        DevID = hidReader4.OpenDevice();

                        if (ValidateHIDID(DevID, HIdx) == false)
                        {
                           hidReader4.CloseDevice();
                           continue;
                        }
                        GotDevice = true;

                        sHIDPathName[3] = pName;
                        break;
                     }
                     else
                     {
                        if (sHIDPathName[3] == pName)
                        {
                           // close this device
                           if (hidReader4 != null)
                           {
                              hidReader4.CloseDevice();
                              Thread.Sleep(250);
                           }

                           hidReader4 = new HidReader4(pTag, pName, new DataReadCallback4(OnStatusChange4));
                           hidReader4.ThreadExceptionEvent += new HidReader4.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent4);
                           hidReader4.OpenDevice();
                           return 1;
                        }
                     }
                  }
               }

               break;

            // A port number outside 1 to 4 changes nothing and makes the method return 0.
            default:
               break;
         }

         if (GotDevice == true)
         {
            return 1;
         }

         return 0;

      }	// end of OpenDevice

      /// <summary>
      /// Asks port HIdx's reader to open the drawer and returns 1 if the port reads open 250 ms
      /// later, 0 if not, or -1 while the port is in fault recovery. A port number outside 1 to 4
      /// throws on the array index first.
      /// </summary>
      public int OpenDrawer(int HIdx)
      {
         int devStatus = 0;

         // Checked before the reader is used so no command goes to a reader that a fault handler
         // is replacing.
         if (HIDDeviceError[(HIdx - 1)] == 1)
         {
            return -1;
         }

         switch (HIdx)
         {

            case 1:
               // The reader must already exist from OpenDevice; a null reader throws here.
               hidReader1.OpenDrawer();
               break;
            case 2:
               hidReader2.OpenDrawer();
               break;
            case 3:
               hidReader3.OpenDrawer();
               break;
            case 4:
               hidReader4.OpenDrawer();
               break;

            default:
               break;
         }

         // The status only changes when the device's report reaches OnStatusChangeN, so this pause
         // gives it time; a later report still updates APGdeviceStatus for DrawerStatus.
         Thread.Sleep(250);

         devStatus = APGdeviceStatus[(HIdx - 1)];

         if (devStatus == 1)
         {
            return 1;
         }

         return 0;
      }

      /// <summary>
      /// Returns the cached state without touching the device: -1 during fault recovery, else the
      /// last value in APGdeviceStatus.
      /// </summary>
      public int DrawerStatus(int HIdx)
      {
         if (HIDDeviceError[(HIdx - 1)] == 1)
         {
            return -1;
         }

         return APGdeviceStatus[(HIdx - 1)];
      }

      /// <summary>
      /// Closes port HIdx's reader if there is one and releases its path claim so another port can
      /// take that path. DevIDList is kept, so the port still accepts only its stored ID next time.
      /// Always returns 1.
      /// </summary>
      public int CloseDevice(int HIdx)
      {
         switch (HIdx)
         {

            case 1:
               if (hidReader1 != null)
               {
                  hidReader1.CloseDevice();
               }
               sHIDPathName[0] = "";
               break;
            case 2:
               if (hidReader2 != null)
               {
                  hidReader2.CloseDevice();
               }
               sHIDPathName[1] = "";
               break;
            case 3:
               if (hidReader3 != null)
               {
                  hidReader3.CloseDevice();
               }
               sHIDPathName[2] = "";
               break;
            case 4:
               if (hidReader4 != null)
               {
                  hidReader4.CloseDevice();
               }
               sHIDPathName[3] = "";
               break;

            default:
               break;
         }

         return 1;

      }	// end of CloseDevice

      private void hidReader_ThreadExceptionEvent1(Object sender, Exception e)
      {
         int DevID;
         String pTag, pName;
         bool bSuccess;

         // Runs when reader 1 raises a thread exception. The status is set before the error flag,
         // so the callback sees 1 while DrawerStatus may still return it until the flag is set.
         APGdeviceStatus[0] = 1;		// upon error notification - inform external application of close condition

         if (bStatusNotify == true)
         {
            StatusNotify(1, APGdeviceStatus[0]);
         }

         DevID = DevIDList[0];
         pTag = "USB1";
         pName = sHIDPathName[0];

         // From here until a reopen validates, OpenDrawer and DrawerStatus return -1 for port 1.
         HIDDeviceError[0] = 1;

         bSuccess = false;

         // Retries with no limit on the same path as before, about every 1.25 s (250 ms after
         // closing plus 1000 ms), and the handler does not return until a device with a valid ID
         // opens.
         while (bSuccess == false)
         {
            // close this device
            if (hidReader1 != null)
            {
               hidReader1.CloseDevice();
               Thread.Sleep(250);
            }

            hidReader1 = new HidReader1(pTag, pName, new DataReadCallback1(OnStatusChange1));
            hidReader1.ThreadExceptionEvent += new HidReader1.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent1);
            // The new reader is subscribed to this same handler, so a later fault on it starts
            // another recovery loop.
            DevID = hidReader1.OpenDevice();

            if (ValidateHIDID(DevID, 1) == false)
            {
               hidReader1.CloseDevice();
            }
            else
            {
               bSuccess = true;
               HIDDeviceError[0] = 0;
            }
            // Also runs after success, so the handler returns one second after the port is
            // cleared.
            Thread.Sleep(1000);
         }
      }

      /// <summary>
      /// Same recovery as port 1, for port 2 and slot index 1.
      /// </summary>
      private void hidReader_ThreadExceptionEvent2(Object sender, Exception e)
      {
         int DevID;
         String pTag, pName;
         bool bSuccess;

         APGdeviceStatus[1] = 1;		// upon error notification - inform external application of close condition

         if (bStatusNotify == true)
         {
            StatusNotify(2, APGdeviceStatus[1]);
         }

         DevID = DevIDList[1];
         pTag = "USB2";
         pName = sHIDPathName[1];

         HIDDeviceError[1] = 1;

         bSuccess = false;

         while (bSuccess == false)
         {
            // close this device
            if (hidReader2 != null)
            {
               hidReader2.CloseDevice();
               Thread.Sleep(250);
            }

            hidReader2 = new HidReader2(pTag, pName, new DataReadCallback2(OnStatusChange2));
            hidReader2.ThreadExceptionEvent += new HidReader2.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent2);
            DevID = hidReader2.OpenDevice();

            if (ValidateHIDID(DevID, 2) == false)
            {
               hidReader2.CloseDevice();
            }
            else
            {
               bSuccess = true;
               HIDDeviceError[1] = 0;
            }
            Thread.Sleep(1000);
         }
      }

      /// <summary>
      /// Same recovery as port 1, for port 3 and slot index 2.
      /// </summary>
      private void hidReader_ThreadExceptionEvent3(Object sender, Exception e)
      {
         int DevID;
         String pTag, pName;
         bool bSuccess;

         APGdeviceStatus[2] = 1;		// upon error notification - inform external application of close condition

         if (bStatusNotify == true)
         {
            StatusNotify(3, APGdeviceStatus[2]);
         }

         DevID = DevIDList[2];
         pTag = "USB3";
         pName = sHIDPathName[2];

         HIDDeviceError[2] = 1;

         bSuccess = false;

         while (bSuccess == false)
         {
            // close this device
            if (hidReader3 != null)
            {
               hidReader3.CloseDevice();
               Thread.Sleep(250);
            }

            hidReader3 = new HidReader3(pTag, pName, new DataReadCallback3(OnStatusChange3));
            hidReader3.ThreadExceptionEvent += new HidReader3.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent3);
            DevID = hidReader3.OpenDevice();

            if (ValidateHIDID(DevID, 3) == false)
            {
               hidReader3.CloseDevice();
            }
            else
            {
               bSuccess = true;
               HIDDeviceError[2] = 0;
            }
            Thread.Sleep(1000);
         }
      }

      /// <summary>
      /// Same recovery as port 1, for port 4 and slot index 3.
      /// </summary>
      private void hidReader_ThreadExceptionEvent4(Object sender, Exception e)
      {
         int DevID;
         String pTag, pName;
         bool bSuccess;

         APGdeviceStatus[3] = 1;		// upon error notification - inform external application of close condition

         if (bStatusNotify == true)
         {
            StatusNotify(4, APGdeviceStatus[3]);
         }

         DevID = DevIDList[3];
         pTag = "USB4";
         pName = sHIDPathName[3];

         HIDDeviceError[3] = 1;

         bSuccess = false;

         while (bSuccess == false)
         {
            // close this device
            if (hidReader4 != null)
            {
               hidReader4.CloseDevice();
               Thread.Sleep(250);
            }

            hidReader4 = new HidReader4(pTag, pName, new DataReadCallback4(OnStatusChange4));
            hidReader4.ThreadExceptionEvent += new HidReader4.ThreadExceptionEventHandler(hidReader_ThreadExceptionEvent4);
            DevID = hidReader4.OpenDevice();

            if (ValidateHIDID(DevID, 4) == false)
            {
               hidReader4.CloseDevice();
            }
            else
            {
               bSuccess = true;
               HIDDeviceError[3] = 0;
            }
            Thread.Sleep(1000);
         }
      }

      /// <summary>
      /// Only 0x01 and 0x02 change the stored state; any other value in data[1] leaves it as it
      /// was, but the callback is still called with it.
      /// </summary>
      internal void OnStatusChange1(Byte[] data)
      {
         // data[1]: 1 = cash drawer OPEN, 2 = cash drawer CLOSE

         if (data[1] == 0x01)
         {
            APGdeviceStatus[0] = 1;
         }
         // Close reports clear the state to 0, which OpenDrawer then reads as not open.
         if (data[1] == 0x02)
         {
            APGdeviceStatus[0] = 0;
         }

         // Every report reaches the callback, even one that repeats the current state.
         if (bStatusNotify == true)
         {
            StatusNotify(1, APGdeviceStatus[0]);
         }
      }

      /// <summary>
      /// Same handling as OnStatusChange1, for port 2 and slot index 1.
      /// </summary>
      internal void OnStatusChange2(Byte[] data)
      {
         if (data[1] == 0x01)
         {
            APGdeviceStatus[1] = 1;
         }
         if (data[1] == 0x02)
         {
            APGdeviceStatus[1] = 0;
         }

         if (bStatusNotify == true)
         {
            StatusNotify(2, APGdeviceStatus[1]);
         }
      }

      internal void OnStatusChange3(Byte[] data)
      {
         if (data[1] == 0x01)
         {
            APGdeviceStatus[2] = 1;
         }
         if (data[1] == 0x02)
         {
            APGdeviceStatus[2] = 0;
         }

         if (bStatusNotify == true)
         {
            StatusNotify(3, APGdeviceStatus[2]);
         }
      }

      internal void OnStatusChange4(Byte[] data)
      {
         if (data[1] == 0x01)
         {
            APGdeviceStatus[3] = 1;
         }
         if (data[1] == 0x02)
         {
            APGdeviceStatus[3] = 0;
         }

         if (bStatusNotify == true)
         {
            StatusNotify(4, APGdeviceStatus[3]);
         }
      }


      /// <summary>
      /// Stores the callback even when notify is false; the flag alone decides whether
      /// OnStatusChangeN and the fault handlers call it.
      /// </summary>
      public void AssignCallback(CallbackDelegate callback, bool notify)
      {
         if (notify == true)
         {
            bStatusNotify = true;
         }
         else
         {
            bStatusNotify = false;
         }

         // Replaces any earlier callback; only one callback is kept for all four ports.
         StatusNotify = callback;
      }

      /// <summary>
      /// Rebuilds DevIDList from the configuration file. Example: a record UPort="USB2" ID="7"
      /// lands at index 1 of both string arrays, then the tag "USB2" puts 7 into DevIDList[1].
      /// Always returns 1, even when the file could not be parsed.
      /// </summary>
      private int LoadConfigurationHIDList()
      {
         int i;
         String pTag;
         byte idNum;
         int idValue;

         for (i = 0; i < 4; i++)
         {
            sDevIDField[i] = "";
            sHIDIDValue[i] = "";
         }

         // Fills sDevIDField and sHIDIDValue by position; its status result is not used, so a
         // parse error keeps whatever records came before it.
         LoadXMLHIDIDConfiguration();

         // Cleared after the file is read, so a port missing from the file gets 0 and can claim a
         // new ID.
         for (i = 0; i < 4; i++)
         {
            DevIDList[i] = 0;
         }

         for (i = 0; i < 4; i++)
         {

            if (sDevIDField[i] != "")
            {
               pTag = sDevIDField[i];
               // A missing or non-numeric ID skips the record and leaves the port at 0.
               if (!int.TryParse(sHIDIDValue[i], out idValue))
               {
                  continue;
               }
               // The cast keeps only the low byte: 300 becomes 44 (300 - 256).
               idNum = (byte)idValue;

               // Ports are chosen by tag text; any tag other than "USB1" to "USB4" is ignored.
               if (pTag == "USB1")
               {
                  DevIDList[0] = idNum;
               }
               if (pTag == "USB2")
               {
                  DevIDList[1] = idNum;
               }
               if (pTag == "USB3")
               {
                  DevIDList[2] = idNum;
               }
               if (pTag == "USB4")
               {
                  DevIDList[3] = idNum;
               }
            }
         }	// end of for (int i=0; i < 4; i++)

         return 1;

      }	// end of LoadConfigurationHIDList

      /// <summary>
      /// Writes the whole map back to the configuration file, overwriting it. Example: DevIDList
      /// {7,0,0,0} gives one line made of the opening root tag with Version="1.0", then HIDID
      /// UPort="USB1" ID="7" as a self-closed element, then the closing root tag. Always returns 1.
      /// </summary>
      private int UpdateConfigurationHIDList()
      {
         int i;
         String varStr;

         varStr = "";

         for (i = 0; i < 4; i++)
         {
            sDevIDField[i] = "";
            sHIDIDValue[i] = "";
         }

         // Zero slots are left out, so unassigned ports do not appear in the file.
         for (i = 0; i < 4; i++)
         {
            if (DevIDList[i] != 0)
            {
               sDevIDField[i] = "USB" + (i + 1);
               sHIDIDValue[i] = DevIDList[i].ToString();
            }
         }


         // The opening tag text must match what ParseXML compares against exactly, so the two must
         // change together.
         varStr = varStr + "<" + "APGUSB554Config Version=\"1.0\"";
         varStr += ">";

         for (i = 0; i < 4; i++)
         {
            if (sDevIDField[i].Length > 0)
            {
               varStr = varStr + "<HIDID UPort=\"" + sDevIDField[i];
               varStr += "\"";
               varStr = varStr + " ID=\"" + sHIDIDValue[i];
               varStr += "\"";
               varStr = varStr + "/>";	// close XML Def.
            }
         }

         // The slash is dropped by ParseXML, so the closing tag reads as the bare root name there.
         varStr += "</";
         varStr += "APGUSB554Config";
         varStr += ">";

         // Runs from ValidateHIDID, so every new ID claim rewrites the file right away.
         SaveXMLHIDIDConfiguration(varStr);
         return 1;

      }	// end of UpdateConfigurationHIDList



      /// <summary>
      /// Loads the port records into sDevIDField and sHIDIDValue. If the file is missing, it first
      /// creates the folder and a file holding only an empty root element. The result is 1 when
      /// parsing succeeds and 0 when ParseXML reports an error; file I/O exceptions propagate.
      /// </summary>
      private int LoadXMLHIDIDConfiguration()
      {
         int j;
         int iRslt;
         string xmlStr;          // contents of XML file
         string tagDef;

         xmlStr = "";

         // initialize for loading the port tag/ID number records

         for (j = 0; j < 4; j++)
         {
            sDevIDField[j] = "";
            sHIDIDValue[j] = "";
         }

         // is there a file in the folder?
         if (System.IO.File.Exists("C:\\RENLAVIO\\USBMDDNETCONFIG.xml") == false)
         {
            // if the file doesn't exist, create it

            // first, create an empty xml file
           if (System.IO.File.Exists("C:\\RENLAVIO\\USBMDDNETCONFIG.xml") == false)
            {
               System.IO.Directory.CreateDirectory("C:\\RENLAVIO");				// ensure Folder exists; force if needed (otherwise File.Create throws an exception)
               FileStream fs = System.IO.File.Create("C:\\RENLAVIO\\USBMDDNETCONFIG.xml");

               fs.Close();		// clean up, because we'll open it again below

               // then create the append first records

               xmlStr = "";

               // create the HIDID tag field 
               xmlStr = xmlStr + "<" + "APGUSB554Config Version=\"1.0\"";
               // The empty document has the same root shape that UpdateConfigurationHIDList
               // writes, so the later parse succeeds with no records.
               xmlStr += ">";
               tagDef = "APGUSB554Config";
               xmlStr = xmlStr + "<" + "/" + tagDef;
               xmlStr += ">";

               // create the document
               System.IO.File.WriteAllText("C:\\RENLAVIO\\USBMDDNETCONFIG.xml", xmlStr);


               // read the file we just created
               xmlStr = System.IO.File.ReadAllText("C:\\RENLAVIO\\USBMDDNETCONFIG.xml");

               // Gives the Everyone group Modify rights on the new file so later writes from other
               // accounts can update it. Where ACLs are not supported, the exception is ignored
               // and the file keeps its default rights.
               try
               {
                  // get the access control settings for this document
                  System.Security.AccessControl.FileSecurity addControl = System.IO.File.GetAccessControl("C:\\RENLAVIO\\USBMDDNETCONFIG.xml");

                  // grant everyone read/write (modify) permissions for access security
                  addControl.AddAccessRule(new System.Security.AccessControl.FileSystemAccessRule("Everyone", System.Security.AccessControl.FileSystemRights.Modify, System.Security.AccessControl.AccessControlType.Allow));

                  // change the configuration file with the new access permission
                  System.IO.File.SetAccessControl("C:\\RENLAVIO\\USBMDDNETCONFIG.xml", addControl);
               }
               catch (PlatformNotSupportedException)		// no Windows ACLs (Mono)
               {
               }
            }
         }
         else
         {
            // read the existing file
            xmlStr = System.IO.File.ReadAllText("C:\\RENLAVIO\\USBMDDNETCONFIG.xml");
         }

         // For a newly created file this parse finds no records, so all ports stay unassigned.
         iRslt = ParseXML(ref xmlStr);

         if (iRslt < 1)		// then we didn't get the HIDID record pairs from the existing configuration file...
         {
            return 0;
         }

         return 1;
      }	// end of LoadXMLHIDIDConfiguration


      /// <summary>
      /// Scans the one-line configuration format character by character and fills sDevIDField and
      /// sHIDIDValue. Returns 1 on success; -1 for a wrong first tag, -2 for a '&lt;' inside a tag,
      /// -3 for a '&gt;' outside one, -4 for a tag that is neither the closing root nor HIDID, and
      /// -5 for a tag over 510 characters or a bad UPort value. Empty input returns 1 with no
      /// records.
      /// </summary>
      private int ParseXML(ref string xmlStr)
      {
         int j, i, k, m, n;
         int keyLen;

         int gotStartTagBracket, gotEndTagBracket, key;
         int gotEscape;
         int Start_Tag, Start_Tag_Fnd;
         int count, gotVersion;

         int tagFld, strEnd;

         String sc, varStr;
         String varData, tmpStr;

         // auxStr holds the current tag's text without '<', '>' or '/'; auxStr2 collects one
         // attribute name or quoted value.
         char[] auxStr = new char[512];
         char[] auxStr2 = new char[512];

         tagFld = 0;

         varData = "";
         tmpStr = "";
         varStr = "";

         // initialize for loading the port tag/ID number records
         for (i = 0; i < 4; i++)
         {
            sDevIDField[i] = "";
            sHIDIDValue[i] = "";
         }


         // Start_Tag counts '<' and Start_Tag_Fnd counts '>'; they are equal between tags and
         // Start_Tag is one ahead inside a tag.
         Start_Tag = 0;
         Start_Tag_Fnd = 0;

         gotStartTagBracket = 0;
         gotEndTagBracket = 0;
         gotEscape = 0;

         count = 0;

         gotVersion = 0;
         k = 0;
         n = 0;
         m = 0;
         strEnd = xmlStr.Length;
         // Text between tags is stepped over without being stored; only tag contents are read.
         while (count < strEnd)
         {
            key = xmlStr[count];

            // A '<' while a tag is already open breaks the equal-count rule and returns -2.
            if (key == '<')
            {
               // if we have a current start we can't have another start now
               if (Start_Tag_Fnd != Start_Tag)
               {
                  return -2;
               }

               gotStartTagBracket = 1;
               Start_Tag = Start_Tag + 1;
            }

            // A '>' must close the tag opened last; one without an open tag returns -3.
            if (key == '>')
            {
               // if this is not the end tag for the current start
               // we've got corrupt tag sequences...
               if (Start_Tag_Fnd != (Start_Tag - 1))
               {
                  return -3;
               }

               gotEndTagBracket = 1;
               Start_Tag_Fnd = Start_Tag_Fnd + 1;
            }

            // Slashes are dropped everywhere inside a tag, including in attribute values.
            if (gotStartTagBracket != 0)
            {
               switch (key)
               {
                  case '<':
                  case '>':
                  case '/':
                     count = count + 1;
                     break;

                  default:

                     // One slot is kept free for the terminator written at the closing '>'.
                     if (m >= auxStr.Length - 1)
                     {
                        return -5;	// tag content longer than the record buffer
                     }
                     auxStr[m] = (char)key;
                     count = count + 1;
                     m = m + 1;
                     break;
               }
            }
            else
            {
               count = count + 1;
            }

            // The closing '>' ends the tag, so its text is ended with a zero character and
            // processed here.
            if (gotEndTagBracket != 0)
            {
               auxStr[m] = (char)0;

               m = 0;
               gotStartTagBracket = 0;
               gotEndTagBracket = 0;

               // The first tag must be the versioned root exactly as written; any other first tag
               // returns -1.
               if (gotVersion == 0)
               {
                  varData = "";

                  for (i = 0; i < 512; i++)
                  {
                     if (auxStr[i] == 0)
                     {
                        break;
                     }
                     varData = varData + auxStr[i];
                  }	// end of for (i=0; i < 512; i++)

                  // Matching is exact, including spaces and quotes, so extra whitespace in the
                  // file fails here.
                  if (varData.Equals("APGUSB554Config Version=\"1.0\""))
                  {
                     gotVersion = 1;
                  }
                  else
                  {
                     return -1;	// corrupted first preamble declaration of record
                  }


               }
               else
               {

                  // j becomes the tag length, bounding the attribute scan below.
                  j = 0;

                  varData = "";
                  for (i = 0; i < 512; i++)
                  {
                     if (auxStr[i] == 0)
                     {
                        break;
                     }
                     varData = varData + auxStr[i];
                  }	// end of for (i=0; i < 512; i++)

                  j = i;

                  // The closing root tag, with its slash dropped, is skipped; any other tag must
                  // begin with "HIDID".
                  if (!varData.Equals("APGUSB554Config"))
                  {
                     sc = "";
                     for (i = 0; i < 5; i++)
                     {
                        sc = sc + auxStr[i];
                     }

                     // Compares the first five characters regardless of what follows, so a tag
                     // such as "HIDIDX" also passes.
                     if (!sc.Equals("HIDID"))
                     {
                        return -4;
                     }

                     // Starts after "HIDID". Example for HIDID UPort="USB2" ID="7": " UPort"
                     // builds up and becomes the name "UPort" at '='; "USB2" between the quotes is
                     // stored in sDevIDField[1]; then " ID" becomes "ID" and "7" goes to
                     // sHIDIDValue[1].
                     m = 5;

                     while (m < j)
                     {
                        // Spaces are removed from the attribute name, so the space after "HIDID"
                        // and between attributes does not matter.
                        if (auxStr[m] == '=')
                        {
                           auxStr2[k] = (char)0;
                           keyLen = k;
                           k = 0;
                           varStr = "";
                           for (tagFld = 0; tagFld < keyLen; tagFld++)
                           {
                              if (auxStr2[tagFld] != ' ')
                              {
                                 varStr += auxStr2[tagFld];
                              }
                           }

                           m = m + 1;
                        }
                        else if (auxStr[m] == '\"')
                        {
                           // The first quote is skipped and the value characters are gathered by
                           // the last else branch; the second quote ends the value.
                           gotEscape = gotEscape + 1;

                           if (gotEscape == 2)
                           {
                              auxStr2[k] = (char)0;
                              k = 0;
                              tmpStr = "";
                              for (i = 0; i < 512; i++)
                              {
                                 if (auxStr2[i] == 0)
                                 {
                                    break;
                                 }
                                 tmpStr = tmpStr + auxStr2[i];
                              }

                              // parse the value now

                              if (varStr.Equals("UPort"))
                              {
                                 // The port digit is the fourth character of the value, so "USB2"
                                 // gives 2 and slot 1; a value under four characters or a
                                 // non-digit there returns -5.
                                 if (tmpStr.Length < 4 || !int.TryParse(tmpStr.Substring(3, 1), out n))
                                 {
                                    return -5;
                                 }
                                 n = n - 1;

                                 // Digits outside 1 to 4 (such as "USB0" or "USB9") parse but are
                                 // not stored.
                                 if ((n >= 0) && (n < 4))
                                 {
                                    sDevIDField[n] = tmpStr;
                                 }
                              }

                              // ID uses the slot from the latest UPort in the file, so UPort must
                              // come before ID for each record.
                              if (varStr.Equals("ID"))
                              {
                                 if ((n >= 0) && (n < 4))
                                 {
                                    sHIDIDValue[n] = tmpStr;
                                 }
                              }

                              // Resets the quote count and the value buffer so the next attribute
                              // starts clean.
                              gotEscape = 0;
                              m = m + 1;
                              k = 0;

                              for (i = 0; i < 512; i++)
                              {
                                 auxStr2[i] = (char)0;
                              }
                           }
                           else
                           {
                              if (auxStr[m] != '\"')
                              {
                                 auxStr2[k] = auxStr[m];
                                 k = k + 1;
                                 m = m + 1;
                              }
                              else
                              {
                                 m = m + 1;
                              }
                           }
                        }
                        else
                        {
                           // Name characters and value characters both go into auxStr2; whether
                           // they are used as a name or a value depends on whether '=' or a
                           // closing quote ends them.
                           auxStr2[k] = auxStr[m];
                           k = k + 1;
                           m = m + 1;
                        }
                     }	// end of while (m < j)

                     m = 0;
                     // The tag buffer is cleared after each HIDID record so no characters carry
                     // over into the next tag.
                     for (i = 0; i < 512; i++)
                     {
                        auxStr[i] = (char)0;
                     }

                  }	// end of if (!varData.Equals("APGUSB554Config"))
               }
            }	// end of if (gotEndTagBracket != 0)
         }	// end of while (count < strEnd)

         // Reaching the end of the text without an error counts as success, even if no HIDID
         // record was found.
         return 1;
      }	// end of ParseXML

      /// <summary>
      /// Replaces the configuration file's whole content with xmlStr, creating the folder and file
      /// if needed.
      /// </summary>
      private void SaveXMLHIDIDConfiguration(string xmlStr)
      {
         string pName = "C:\\RENLAVIO\\USBMDDNETCONFIG.xml";

         System.IO.Directory.CreateDirectory("C:\\RENLAVIO");		// ensure Folder exists; force if needed (otherwise File.Create throws an exception)
         // File.Create empties an existing file, so a write that fails after this point leaves the
         // file empty.
         FileStream fs = System.IO.File.Create(pName);

         fs.Close();                         // clean up, because we'll open it again below

         // Writes the complete document in one call; ParseXML expects this one-line form.
         System.IO.File.WriteAllText(pName, xmlStr);
      }	// end of SaveXMLHIDIDConfiguration


   }	// end of class USBMDDNETSUSN

}	// end of EvtaLor
