using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using EvtaLor;
using EvtaLor.Tests;
using Xunit;
using Utility = USBMDDNETSUSNUTIL.USBMDDNETSUSNUTIL;

namespace USBMDDNETSUSNUTIL.Tests
{
   public class USBMDDNETSUSNUTILTests : IDisposable
   {
      const string Binding12 = "<HIDID UPort=\"USB1\" ID=\"5\"/><HIDID UPort=\"USB2\" ID=\"9\"/>";

      readonly Drawers drawers = new Drawers();
      readonly MessageBoxes messageBoxes = new MessageBoxes();
      Utility form;

      void Start()
      {
         form = new Utility();
         form.Show();
         Application.DoEvents();
      }

      T Get<T>(string name) => (T)typeof(Utility).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);

      ListBox DeviceList => Get<ListBox>("DeviceListBox");

      string[] Listed => DeviceList.Items.Cast<string>().ToArray();

      void Click(string button)
      {
         Get<Button>(button).PerformClick();
         Application.DoEvents();
      }

      public void Dispose()
      {
         if (form != null)
         {
            for (int port = 1; port <= 4; port++) Get<USBMDDNETSUSN>("mCashDrawer").CloseDevice(port);
            form.Dispose();
         }
         messageBoxes.Dispose();
         drawers.Dispose();
      }

      [Fact]
      public void U1_Start_OnANewMachine_ShowsAnEmptyListWithAddEnabled()
      {
         Start();

         Assert.Empty(Listed);
         Assert.True(Get<Button>("AddButton").Enabled);
         Assert.False(Get<Button>("RemoveButton").Enabled);
         Assert.Equal(Drawers.Bindings(""), drawers.Config);
      }

      [Fact]
      public void U1_Start_ListsTheBoundPortsAndOpensTheFirst()
      {
         drawers.Config = Drawers.Bindings(Binding12);
         drawers.Plug(5);
         drawers.Plug(9);
         Start();

         Assert.Equal(new[] { "USB1\t\t005", "USB2\t\t009" }, Listed);
         Assert.Equal(0, DeviceList.SelectedIndex);
         Click("OpenDrawerButton");
         Assert.Equal("open", drawers.State(5));
         Assert.Equal("closed", drawers.State(9));
      }

      [Fact]
      public void U2_Add_BindsTheNextDrawerToTheFirstFreePort()
      {
         drawers.Plug(5);
         Start();

         Click("AddButton");
         Assert.Equal(new[] { "USB1\t\t005" }, Listed);

         Click("AddButton");
         Assert.Equal(new[] { "No other RENLAVIO 554 USB Cash Drawer device found.   " }, messageBoxes.Texts);

         drawers.Plug(9);
         Click("AddButton");
         Assert.Equal(new[] { "USB1\t\t005", "USB2\t\t009" }, Listed);
         Assert.Equal(Drawers.Bindings(Binding12), drawers.Config);
      }

      [Fact]
      public void U2_Add_SaysWhyNoDrawerWasAdded()
      {
         Start();
         Click("AddButton");
         Assert.Equal("No RENLAVIO 554 USB Cash Drawer device found..", messageBoxes.Texts.Last());
         form.Dispose();

         drawers.Config = Drawers.Bindings(Binding12 + "<HIDID UPort=\"USB3\" ID=\"3\"/><HIDID UPort=\"USB4\" ID=\"4\"/>");
         Start();
         Click("AddButton");
         Assert.StartsWith("Max index limit reached! [4]", messageBoxes.Texts.Last());
      }

      [Fact]
      public void U3_Remove_AsksThenUnbindsTheSelectedPort()
      {
         drawers.Config = Drawers.Bindings(Binding12);
         drawers.Plug(5);
         drawers.Plug(9);
         Start();
         DeviceList.SelectedIndex = 1;

         messageBoxes.Answer = DialogResult.No;
         Click("RemoveButton");
         Assert.Equal(new[] { "Are you sure you want to remove device USB2?" }, messageBoxes.Texts);
         Assert.Equal(2, Listed.Length);

         messageBoxes.Answer = DialogResult.Yes;
         Click("RemoveButton");
         Assert.Equal(new[] { "USB1\t\t005" }, Listed);
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/>"), drawers.Config);
      }

      [Fact]
      public void U4_SelectingADevice_OpensItOrSaysItCannotBeFound()
      {
         drawers.Config = Drawers.Bindings(Binding12);
         drawers.Plug(5);
         Start();
         Assert.True(Get<Button>("OpenDrawerButton").Enabled);

         DeviceList.SelectedIndex = 1;
         Assert.Equal(new[] { "The 554 USB Device for DeviceID USB2 cannot be found. " }, messageBoxes.Texts);
         Assert.False(Get<Button>("OpenDrawerButton").Enabled);
         Assert.False(Get<Button>("DrawerStatusButton").Enabled);

         DeviceList.SelectedIndex = 0;
         Assert.True(Get<Button>("OpenDrawerButton").Enabled);
         Assert.True(Get<Button>("DrawerStatusButton").Enabled);
      }

      [Fact]
      public void U5_OpenDrawer_OpensQuietlyAndWarnsWithoutHardware()
      {
         drawers.Config = Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/>");
         drawers.Plug(5);
         Start();

         Click("OpenDrawerButton");
         Assert.Equal("open", drawers.State(5));
         Assert.Empty(messageBoxes.Texts);

         USBMDDNETSUSN cashDrawer = Get<USBMDDNETSUSN>("mCashDrawer");
         drawers.Unplug(5);
         Assert.True(Drawers.WaitFor(() => cashDrawer.DrawerStatus(1) == -1));
         Click("OpenDrawerButton");
         Assert.Equal(new[] { "Communication Failure - No Hardware: Device USB1 " }, messageBoxes.Texts);

         drawers.Plug(5);
         Assert.True(Drawers.WaitFor(() => cashDrawer.DrawerStatus(1) == 0));
      }

      [Fact]
      public void U6_DrawerStatus_ShowsTheDrawersState()
      {
         drawers.Config = Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/>");
         drawers.Plug(5, "open");
         Start();
         TextBox status = Get<TextBox>("DrawerStatusTextBox");

         Click("DrawerStatusButton");
         Assert.Equal("Open", status.Text);

         drawers.Plug(5, "closed");
         Assert.True(Drawers.WaitFor(() => { Click("DrawerStatusButton"); return status.Text == "Closed"; }));
      }

      [Fact]
      public void U7_StatusDelegate_TextFollowsTheDrawer()
      {
         drawers.Config = Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/>");
         drawers.Plug(5);
         Start();
         TextBox status = Get<TextBox>("DrawerStatusTextBox");

         Get<CheckBox>("StatusDelegateCheckBox").Checked = true;
         Assert.Equal("Closed", status.Text);

         drawers.Plug(5, "open");
         Assert.True(Drawers.WaitFor(() => status.Text == "Open"));
         drawers.Plug(5, "closed");
         Assert.True(Drawers.WaitFor(() => status.Text == "Closed"));
      }
   }
}
