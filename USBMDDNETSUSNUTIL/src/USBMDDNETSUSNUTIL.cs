/*
 * A Windows Forms window for managing up to NOD cash-drawer devices whose slot names and HID IDs
 * are kept in an XML file at a fixed path. LoadXMLHIDIDConfiguration reads or creates that file
 * and ParseXML fills the per-slot arrays. LoadConfigurationHIDList then derives DevIDList, and
 * UpdateDeviceList rebuilds the list box from the arrays, so those calls must run in that order.
 * Selecting an entry runs ActivateDevice, which closes the previously active device, opens the
 * chosen one through mCashDrawer and sets activeIndex; the Open Drawer and Drawer Status buttons
 * then act on that index. Status callbacks from mCashDrawer reach StatusUpdate, which updates the
 * text box only for the active device and marshals onto the UI thread when needed.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.Security.AccessControl;
using EvtaLor;

namespace USBMDDNETSUSNUTIL
{
    public partial class USBMDDNETSUSNUTIL : Form
    {
        // DRAW INTERFACE DECLARATION
        USBMDDNETSUSN mCashDrawer = new USBMDDNETSUSN();
        /// <summary>
        /// HID ID per slot, indexed by slot number minus one (USB1 is element 0); 0 marks the slot
        /// as free, which AddButton_Click relies on when it looks for the next slot to use.
        /// </summary>
        byte[] DevIDList = new byte[NOD];
        /// <summary>
        /// Slot name text such as "USB2" per slot, paired by index with sHIDIDValue; an empty
        /// string means the slot has no entry in the configuration file.
        /// </summary>
        String[] sDevIDField = new String[NOD];
        String[] sHIDIDValue = new String[NOD];
        int[] HIDIDList = new int[NOD];
        /// <summary>
        /// One-based slot number of the device passed to mCashDrawer calls; ActivateDevice sets it
        /// to 0 when opening fails, so the next activation skips CloseDevice.
        /// </summary>
        int activeIndex;
        /// <summary>
        /// First four characters of the selected list item, such as "USB3", used only in warning
        /// messages.
        /// </summary>
        String activeDevice = "";

        const int NOD = 4;
        const String USB_TITLE = "RENLAVIO USB554 MDNET Utility";
        const String USB_DEVICE = "RENLAVIO 554 USB Cash Drawer";
        const String OPEN = "Open";
        const String CLOSED = "Closed";
        /// <summary>
        /// The first tag in the configuration file must match this text exactly, after the angle
        /// brackets and any slashes are dropped, or ParseXML returns -1.
        /// </summary>
        const String XML_VERSION1 = "APGUSB554Config Version=\"1.0\"";

        public USBMDDNETSUSNUTIL()
        {
            // Initialize reads and writes the controls, so the designer setup must run first.
            InitializeComponent();
            Initialize();
        }
        private void Initialize()
        {
            // ID INITIALIZATION
            for (int i = 0; i < NOD; i++)
            {
                HIDIDList[i] = 0;
            }
            // Fills the slot arrays from the file before UpdateDeviceList reads them.
            LoadConfigurationHIDList();

            //delegate
            mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), true);

            UpdateDeviceList();
            if (DeviceListBox.Items.Count == 0)
            {
                RemoveButton.Enabled = false;
                OpenDrawerButton.Enabled = false;
                DrawerStatusButton.Enabled = false;
                DrawerStatusTextBox.Text = "";
            }
            else
            {
                // Setting the selection raises DeviceListBox_SelectedIndexChanged, which opens the
                // first listed device through ActivateDevice.
                DeviceListBox.SelectedIndex = 0;
                DrawerStatusTextBox.Text = "";
            }

            // Unregisters StatusUpdate from mCashDrawer when the application exits.
            Application.ApplicationExit += new EventHandler(Application_ApplicationExit);

        }
        private void AddButton_Click(object sender, EventArgs e)
        {
            String msg1;
            int last_device_index, avail_device_index, deviceFound;

            int oldActiveIndex = activeIndex;

            // Finds the first free one-based slot: an occupied slot i sets the candidate to i + 2,
            // a free one sets it to i + 1 and stops. With DevIDList {5, 0, 7, 0} the result is 2;
            // with all four slots nonzero it ends at 5, which exceeds NOD.
            avail_device_index = 1;
            for (int i = 0; i < NOD; i++)
            {
                if (DevIDList[i] > 0)
                {
                    avail_device_index = i + 1 + 1;
                }
                else
                {
                    avail_device_index = i + 1;
                    break;
                }
            }

            if (avail_device_index > NOD)
            {
                msg1 = "Max index limit reached! [" + NOD + "]" + "\n\nIf additonal 554 USB device is desired, please remove\na currently assigned device and add.";
                MessageBox.Show(this, msg1, USB_TITLE,
                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            // OpenDevice is called with the candidate slot, and activeIndex is set to it only so
            // CloseDevice can release that slot afterwards; it is put back to the old value on
            // every path.
            activeIndex = avail_device_index;

            // SEARCH FOR HID ID
            deviceFound = mCashDrawer.OpenDevice(avail_device_index);

            // OpenDevice results below 1 mean no device was found for the slot; the message
            // wording depends on whether this was the first slot.
            if (deviceFound < 1)
            {
                if (avail_device_index == 1)
                {
                    msg1 = "No " + USB_DEVICE + " device found..";
                }
                else
                {
                    msg1 = "No other " + USB_DEVICE + " device found.   ";
                }
                MessageBox.Show(this, msg1, USB_TITLE,
                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                activeIndex = oldActiveIndex;
                return;
            }
            mCashDrawer.CloseDevice(activeIndex);
            activeIndex = oldActiveIndex;
            // Reloads from the file rather than adding the entry here, so the new slot appears in
            // the list only if the file now holds it.
            LoadConfigurationHIDList();
            UpdateDeviceList();
            last_device_index = DeviceListBox.Items.Count;
            // The list shows occupied slots in slot order, so the new slot's list position is at
            // most its slot number minus one; for example, with USB1 and USB3 present and slot 2
            // added, the list has three items and position 1 is selected.
            int new_index = avail_device_index - 1;

            if (new_index > last_device_index - 1)
                new_index = last_device_index - 1;

            DeviceListBox.SelectedIndex = new_index;
            RemoveButton.Enabled = true;
        }
        private void RemoveButton_Click(object sender, EventArgs e)
        {
            if (DeviceListBox.Items.Count == 0)
            {
                return;
            }

            DialogResult result;
            string str;
            string str1;
            string o_msg;

            int deviceIndex = DeviceListBox.SelectedIndex;
            if (deviceIndex >= 0 && deviceIndex < NOD)
            {
                str = DeviceListBox.SelectedItem.ToString();
                // List items start with the four-character slot name, such as "USB3\t\t007"; the
                // character at position 3 is the slot digit, giving activeIndex 3.
                str1 = str.Substring(0, 4);
                activeIndex = int.Parse(str1.Substring(3, 1));
                o_msg = "Are you sure you want to remove device " + str1 + "?";
                result = MessageBox.Show(this, o_msg, USB_TITLE,
                   MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
                if (result == DialogResult.No)
                {
                    return;
                }
                mCashDrawer.CloseDevice(activeIndex);
                // Waits a quarter second after closing the device before the entry is removed from
                // the file.
                Thread.Sleep(250);
                RemoveConfigurationHIDEntry(str1);
                LoadConfigurationHIDList();
                UpdateDeviceList();

                // Selects the item at the removed item's old position, or the new last item if
                // that position is now past the end; an empty list gives -1, which clears the
                // selection.
                int l_items = DeviceListBox.Items.Count - 1;
                if (deviceIndex > l_items)
                    activeIndex = DeviceListBox.Items.Count - 1;
                else
                    activeIndex = deviceIndex;

                DeviceListBox.SelectedIndex = activeIndex;
            }
            if (DeviceListBox.Items.Count == 0)
            {
                RemoveButton.Enabled = false;
                OpenDrawerButton.Enabled = false;
                DrawerStatusButton.Enabled = false;
                DrawerStatusTextBox.Text = "";
                DrawerStatusTextBox.Enabled = false;
            }
        }
        private void OpenDrawerButton_Click(object sender, EventArgs e)
        {
            string str;

            // OpenDrawer returns -1 when no hardware answers, 0 on a failed command and 1 on
            // success; any other value is ignored without a message.
            int Status = mCashDrawer.OpenDrawer(activeIndex);
            switch (Status)
            {
                case -1:       // device not found
                    str = "Communication Failure - No Hardware: Device " + activeDevice + " ";
                    MessageBox.Show(this, str, USB_TITLE,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
                case 0:        // failure
                    str = "Open Drawer error: Device " + activeDevice + " ";
                    MessageBox.Show(this, str, USB_TITLE,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
                case 1:        // command success
                    break;
                default:
                    break;
            }
        }
        private void DrawerStatusButton_Click(object sender, EventArgs e)
        {
            string str;

            // DrawerStatus returns 1 for open, 0 for closed and -1 when no hardware answers; on -1
            // the box shows the OPEN text as well as the warning.
            int Status = mCashDrawer.DrawerStatus(activeIndex);
            switch (Status)
            {
                case -1:       // device not found
                    DrawerStatusTextBox.Text = OPEN;
                    str = "Communication Failure - No Hardware: Device " + activeDevice + " ";
                    MessageBox.Show(this, str, USB_TITLE,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
                case 0:        // drawer close
                    DrawerStatusTextBox.Text = CLOSED;
                    break;
                case 1:        // drawer open               
                    DrawerStatusTextBox.Text = OPEN;
                    break;
                default:
                    break;
            }
        }
        private void StatusDelegateCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            if (StatusDelegateCheckBox.Checked)
            {
                // Assign delegates
                mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), true);
                // Reads the status once so the box shows a value right away; any result other than
                // 1 or -1 is shown as Closed.
                int Status = mCashDrawer.DrawerStatus(activeIndex);
                if (Status == 1)
                {
                    DrawerStatusTextBox.Text = OPEN;
                }
                else if (Status == -1)
                {
                    MessageBox.Show(this, "Communication Failure - No Hardware: Device " + activeDevice + " ", USB_TITLE,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                {
                    DrawerStatusTextBox.Text = CLOSED;
                }
            }
            else
            {
                mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
            }
        }
        private void DeviceListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // ActivateDevice returns 1 when the selected device opened or when no item is
            // selected, and 0 only when OpenDevice failed for the selected slot.
            int Result = ActivateDevice();
            if (Result == 1)
            {
                OpenDrawerButton.Enabled = true;
                DrawerStatusButton.Enabled = true;
                DrawerStatusTextBox.Enabled = true;
                if (StatusDelegateCheckBox.Checked)
                {
                    // Assign delegates
                    mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), true);
                    // Here every result other than 1, including -1, is shown as Closed.
                    Result = mCashDrawer.DrawerStatus(activeIndex);
                    if (Result == 1)
                    {
                        DrawerStatusTextBox.Text = OPEN;
                    }
                    else
                    {
                        DrawerStatusTextBox.Text = CLOSED;
                    }
                }
                else
                {
                    mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
                }
            }
            else
            {
                OpenDrawerButton.Enabled = false;
                DrawerStatusButton.Enabled = false;
                DrawerStatusTextBox.Text = "";
                DrawerStatusTextBox.Enabled = false;
            }
        }
        private int ActivateDevice()
        {
            if (DeviceListBox.Items.Count == 0)
            {
                RemoveButton.Enabled = false;
                DrawerStatusButton.Enabled = false;
                DrawerStatusButton.Enabled = false;
                DrawerStatusTextBox.Text = "";
            }

            // Before switching devices the previous one is released, with its callback turned off
            // first when callbacks are enabled; activeIndex 0 means nothing is open.
            if (activeIndex >= 1)
            {
                if (StatusDelegateCheckBox.Checked)
                {
                    mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
                }

                mCashDrawer.CloseDevice(activeIndex);
            }

            String msg1;

            int deviceIndex = DeviceListBox.SelectedIndex;
            // A selection index of -1, or one of NOD or more, skips the open step and still
            // returns 1.
            if (deviceIndex >= 0 && deviceIndex < NOD)
            {
                String str = DeviceListBox.SelectedItem.ToString();
                activeDevice = str.Substring(0, 4);
                // Takes the slot digit from the item text; for "USB2\t\t005" this gives
                // activeDevice "USB2" and activeIndex 2.
                activeIndex = int.Parse(activeDevice.Substring(3, 1));

                int iResult = mCashDrawer.OpenDevice(activeIndex);
                if (iResult < 1)
                {
                    // Zero keeps the next ActivateDevice call from closing a device that never
                    // opened.
                    activeIndex = 0;
                    msg1 = "The 554 USB Device for DeviceID " + activeDevice + " cannot be found. ";
                    MessageBox.Show(this, msg1, USB_TITLE,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    if (StatusDelegateCheckBox.Checked)
                    {
                        mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
                    }
                    return (0);
                }
                if (StatusDelegateCheckBox.Checked)
                {
                    mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), true);
                }
                else
                {
                    mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
                    DrawerStatusTextBox.Text = "";
                }
            }

            return (1);
        }
        private void UpdateDeviceList()
        {
            DeviceListBox.Items.Clear();
            string idText;
            string displayString;
            int id;
            // Items are added in slot order, skipping empty slots, so list positions match slot
            // numbers only when no lower slot is empty. A slot that has a name but an empty or
            // non-numeric ID makes int.Parse throw.
            for (int j = 0; j < NOD; j++)
            {
                if (sDevIDField[j] != "")
                {
                    id = int.Parse(sHIDIDValue[j]);
                    // Pads the ID to three digits, so 7 shows as "USB1\t\t007".
                    idText = id.ToString("000");
                    displayString = sDevIDField[j] + "\t\t" + idText;
                    DeviceListBox.Items.Add(displayString);
                }
            }
        }
        private int LoadConfigurationHIDList()
        {
            string s_devID;
            byte hidID;

            // LoadXMLHIDIDConfiguration and ParseXML clear these arrays again, so a slot that is
            // missing from the file always ends up empty.
            for (int i = 0; i < NOD; i++)
            {
                sDevIDField[i] = "";
                sHIDIDValue[i] = "";
            }
            LoadXMLHIDIDConfiguration();

            // Load Array
            for (int i = 0; i < NOD; i++)
            {
                DevIDList[i] = 0;
            }
            for (int i = 0; i < NOD; i++)
            {
                if (sDevIDField[i] != "")
                {
                    s_devID = sDevIDField[i];
                    // The cast keeps only the low eight bits in the default unchecked context: an
                    // ID of 300 stores 44, and an ID of 0 or 256 stores 0, which marks the slot as
                    // free for AddButton_Click.
                    hidID = (byte)int.Parse(sHIDIDValue[i]);
                    // Only the names USB1 through USB4 are mapped; any other name leaves every
                    // DevIDList element unchanged.
                    if (s_devID == "USB1")
                    {
                        DevIDList[0] = hidID;
                    }
                    if (s_devID == "USB2")
                    {
                        DevIDList[1] = hidID;
                    }
                    if (s_devID == "USB3")
                    {
                        DevIDList[2] = hidID;
                    }
                    if (s_devID == "USB4")
                    {
                        DevIDList[3] = hidID;
                    }
                }
            }
            return (1);
        }
        private int RemoveConfigurationHIDEntry(String sDevice)
        {
            string fileEntry = "";
            if (activeIndex < 1 && activeIndex > NOD)
            {
                return (0);
            }

            // Clears every slot whose name equals sDevice, then writes all remaining slots back to
            // the file in slot order.
            for (int i = 0; i < NOD; i++)
            {
                if (sDevIDField[i].Equals(sDevice))
                {
                    sDevIDField[i] = "";
                    sHIDIDValue[i] = "";
                }
            }

            // Builds the whole file as one line, for example <APGUSB554Config Version="1.0"><HIDID
            // UPort="USB1" ID="5"/></APGUSB554Config>, in the form ParseXML reads.
            fileEntry += "<APGUSB554Config Version=\"1.0\">";
            for (int i = 0; i < NOD; i++)
            {
                if (sDevIDField[i].Length > 0)
                {
                    fileEntry += "<HIDID UPort=" + "\"" + sDevIDField[i];
                    fileEntry += "\"";
                    fileEntry += " ID=" + "\"" + sHIDIDValue[i];
                    fileEntry += "\"" + "/>";
                }
            }
            fileEntry += "</APGUSB554Config>";
            SaveXMLHIDIDConfiguration(fileEntry);
            return (1);
        }
        private int LoadXMLHIDIDConfiguration()
        {
            string cashConfig = "";
            int Result;

            for (int i = 0; i < NOD; i++)
            {
                sDevIDField[i] = "";
                sHIDIDValue[i] = "";
            }

            String fileName = "C:\\RENLAVIO\\USBMDDNETCONFIG.xml";

            // A missing file is replaced by a root element with no entries, so the first run
            // starts with an empty device list.
            if (File.Exists(fileName) == false)
            {
                if (File.Exists(fileName) == false)
                {
                    System.IO.Directory.CreateDirectory("C:\\RENLAVIO");
                    using (FileStream fs = File.Create(fileName)) { fs.Close(); }
                    cashConfig += "<APGUSB554Config Version=\"1.0\">";
                    cashConfig += "</APGUSB554Config>";
                    File.WriteAllText(fileName, cashConfig);
                    cashConfig = System.IO.File.ReadAllText(fileName);
                    try
                    {
                        FileSecurity fileSecurity = File.GetAccessControl(fileName);
                        // Grants the Everyone group full control of the new file; on platforms
                        // without Windows access control lists the exception is caught and the
                        // file keeps its default permissions.
                        fileSecurity.AddAccessRule(new FileSystemAccessRule("Everyone", FileSystemRights.FullControl, AccessControlType.Allow));
                        File.SetAccessControl(fileName, fileSecurity);
                    }
                    catch (PlatformNotSupportedException) { }   // no Windows ACLs (Mono)
                }
            }
            else
            {
                cashConfig = System.IO.File.ReadAllText(fileName);
            }
            // A parse error stops filling the arrays partway, so slots read before the error keep
            // their values; the caller ignores the 0 returned here.
            Result = ParseXML(ref cashConfig);
            if (Result < 1)
            {
                return (0);
            }

            return (1);
        }
        /// <summary>
        /// Returns 1 on success, -1 if the first tag is not the version tag, -2 for a '&lt;' while
        /// a tag is still open, -3 for a '&gt;' with no open tag, and -4 for a later tag that is
        /// neither the root closing tag nor an HIDID tag. Text outside tags is skipped. A tag
        /// longer than 512 characters overruns lineBuffer and throws.
        /// </summary>
        private int ParseXML(ref string xmlStr)
        {
            const int MAX_BUFFER = 512;
            string XMLkey = "";
            string section;
            string fileData;
            Char[] lineBuffer = new Char[MAX_BUFFER];
            Char[] sectionBuffer = new Char[MAX_BUFFER];

            int xmlPos = 0;
            int linePos = 0;
            int i = 0;
            int j = 0;
            int k, sectStrLen, lineLength = 0;

            int inTag = 0;
            int sectionPos = 0;
            int openCount = 0;
            int closeCount = 0;
            int gotVersion = 0;
            int closeFlag = 0;
            int quoteCount = 0;

            for (i = 0; i < NOD; i++)
            {
                sDevIDField[i] = "";
                sHIDIDValue[i] = "";
            }

            int xmlStrLen = xmlStr.Length;

            while (xmlPos < xmlStrLen)
            {
                Char c1 = xmlStr[xmlPos];  // read next character
                //Check Delimiters
                if (c1 == '<')
                {
                    // openCount and closeCount may differ by at most one, so tags cannot nest or
                    // be left open.
                    if (closeCount != openCount)
                    {
                        return (-2);
                    }
                    inTag = 1;
                    openCount++;
                    //Start of data
                }
                if (c1 == '>')
                {
                    if (closeCount != (openCount - 1))
                    {
                        return (-3);
                    }
                    closeFlag = 1;
                    closeCount++;
                }
                if (inTag != 0)
                {
                    // Copies the tag text without angle brackets or slashes, so
                    // "</APGUSB554Config>" becomes "APGUSB554Config" and a self-closing HIDID tag
                    // loses its final slash. A slash inside an attribute value is dropped as well.
                    switch (c1)
                    {
                        case '<':
                            xmlPos++;
                            break;
                        case '>':
                            xmlPos++;
                            break;
                        case '/':
                            xmlPos++;
                            break;
                        default:
                            lineBuffer[linePos++] = c1;
                            xmlPos++;
                            break;
                    }
                }
                else
                {
                    xmlPos++;
                }

                if (closeFlag != 0)
                {
                    lineBuffer[linePos] = (char)0;
                    linePos = 0;
                    inTag = 0;
                    closeFlag = 0;
                    // Only the first tag in the file is checked against XML_VERSION1; a leading
                    // XML declaration such as <?xml ...?> fails here with -1.
                    if (gotVersion == 0)
                    {
                        fileData = "";
                        for (k = 0; k < MAX_BUFFER; k++)
                        {
                            if (lineBuffer[k] == (char)0)
                            {
                                break;
                            }
                            fileData += lineBuffer[k];
                        }
                        if (fileData.Equals(XML_VERSION1))
                        {
                            gotVersion = 1;
                        }
                        else
                        {
                            return (-1);
                        }
                    }
                    else
                    {
                        lineLength = 0;
                        fileData = "";
                        for (k = 0; k < MAX_BUFFER; k++)
                        {
                            if (lineBuffer[k] == (char)0)
                            {
                                break;
                            }
                            fileData += lineBuffer[k];
                        }
                        lineLength = k;
                        // The root closing tag is ignored; every other tag must start with the
                        // five characters HIDID.
                        if (!fileData.Equals("APGUSB554Config"))
                        {
                            section = "";
                            for (k = 0; k < 5; k++)
                            {
                                section += lineBuffer[k];
                            }
                            if (!section.Equals("HIDID"))
                            {
                                return (-4);
                            }
                            linePos = 5;
                            // Scans the attributes: characters gather in sectionBuffer until '=',
                            // which turns them into the key with spaces removed. The first quote
                            // is skipped, and the second ends the value. For HIDID UPort="USB2"
                            // ID="7" this gives key UPort with value USB2, then key ID with value
                            // 7.
                            while (linePos < lineLength)
                            {
                                if (lineBuffer[linePos] == '=')
                                {
                                    sectionBuffer[sectionPos] = (char)0;
                                    sectStrLen = sectionPos;
                                    sectionPos = 0;
                                    XMLkey = "";
                                    for (k = 0; k < sectStrLen; k++)
                                    {
                                        if (sectionBuffer[k] != ' ')
                                        {
                                            XMLkey += sectionBuffer[k];
                                        }
                                    }
                                    linePos++;
                                }
                                else if (lineBuffer[linePos] == '"')    // process till second double quote
                                {
                                    quoteCount++;
                                    if (quoteCount == 2)      // found whole XMLKey=Data - now process data
                                    {
                                        sectionBuffer[sectionPos] = (char)0;
                                        sectionPos = 0;
                                        section = "";
                                        for (k = 0; k < MAX_BUFFER; k++)
                                        {
                                            if (sectionBuffer[k] == (char)0)
                                            {
                                                break;
                                            }
                                            section += sectionBuffer[k];
                                        }
                                        if (XMLkey.Equals("UPort"))
                                        {
                                            // The slot comes from the fourth character of the
                                            // UPort value, so "USB2" gives j = 1; an ID value is
                                            // stored in the slot of the most recent UPort, so it
                                            // must follow UPort within the tag.
                                            j = int.Parse(section.Substring(3, 1)) - 1;
                                            if (j >= 0 && j < NOD)
                                            {
                                                sDevIDField[j] = section;
                                            }
                                        }
                                        if (XMLkey.Equals("ID"))
                                        {
                                            if (j >= 0 && j < NOD)
                                            {
                                                sHIDIDValue[j] = section;
                                            }
                                        }
                                        quoteCount = 0;
                                        linePos++;
                                        sectionPos = 0;
                                        for (k = 0; k < MAX_BUFFER; k++)
                                        {
                                            sectionBuffer[k] = (char)0;
                                        }
                                    }
                                    else if (lineBuffer[linePos] != '"')
                                    {
                                        sectionBuffer[sectionPos] = lineBuffer[linePos];
                                        sectionPos++;
                                        linePos++;
                                    }
                                    else
                                        linePos++;
                                }
                                else
                                {
                                    sectionBuffer[sectionPos] = lineBuffer[linePos];
                                    sectionPos++;
                                    linePos++;
                                }
                            }
                            linePos = 0;
                            for (k = 0; k < MAX_BUFFER; k++)
                            {
                                lineBuffer[k] = (char)0;
                            }
                        }
                    }
                }
            }
            return (1);
        }
        private void SaveXMLHIDIDConfiguration(string xmlStr)
        {
            string fileName = "C:\\RENLAVIO\\USBMDDNETCONFIG.xml";
            // Creates the folder if needed, empties the file, then writes the whole string over
            // it.
            System.IO.Directory.CreateDirectory("C:\\RENLAVIO");
            using (FileStream fs = File.Create(fileName)) { fs.Close(); }
            File.WriteAllText(fileName, xmlStr);
        }
        /// <summary>
        /// Called by mCashDrawer with a one-based device index and a status where 1 means open and
        /// any other value means closed; callbacks for devices other than the active one are
        /// ignored.
        /// </summary>
        public void StatusUpdate(int index, int status)
        {
            if (StatusDelegateCheckBox.Checked)
            {
                if (index == activeIndex)
                {
                    // When called from a thread other than the UI thread, the update runs through
                    // Invoke, which blocks the calling thread until DisplayStatus has run on the
                    // UI thread.
                    if (DrawerStatusTextBox.InvokeRequired)
                    {
                        SetCallback d = new SetCallback(DisplayStatus);
                        if (status == 1)
                        {
                            this.Invoke(d, new object[] { OPEN });
                        }
                        else
                        {
                            this.Invoke(d, new object[] { CLOSED });
                        }
                    }
                    else
                    {
                        if (status == 1)
                        {
                            DrawerStatusTextBox.Text = OPEN;
                        }
                        else
                        {
                            DrawerStatusTextBox.Text = CLOSED;
                        }
                    }
                }
            }
        }
        delegate void SetCallback(string status);
        private void DisplayStatus(string status)
        {
            DrawerStatusTextBox.Text = status;
        }
        private void Application_ApplicationExit(object sender, EventArgs e)
        {
            mCashDrawer.AssignCallback(new USBMDDNETSUSN.CallbackDelegate(StatusUpdate), false);
        }
    }
}
