using System;
using System.Collections.Generic;
using System.Threading;
using Xunit;

namespace EvtaLor.Tests
{
   public class USBMDDNETSUSNTests : IDisposable
   {
      readonly Drawers drawers = new Drawers();
      readonly USBMDDNETSUSN cashDrawer = new USBMDDNETSUSN();
      readonly List<string> reports = new List<string>();

      public USBMDDNETSUSNTests()
      {
         cashDrawer.AssignCallback((port, status) => { lock (reports) reports.Add(port + ":" + status); }, true);
      }

      public void Dispose()
      {
         for (int port = 1; port <= 4; port++) cashDrawer.CloseDevice(port);
         drawers.Dispose();
      }

      bool Reported(string report) => Drawers.WaitFor(() => { lock (reports) return reports.Contains(report); });

      [Fact]
      public void L1_OpenDevice_BindsAFreeDrawerToThePortAndSavesTheBinding()
      {
         drawers.Plug(5);

         Assert.Equal(1, cashDrawer.OpenDevice(2));
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB2\" ID=\"5\"/>"), drawers.Config);
      }

      [Fact]
      public void L1_OpenDevice_TakesOnlyTheDrawerBoundToThePort()
      {
         drawers.Config = Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"9\"/>");
         drawers.Plug(5);
         Assert.Equal(0, cashDrawer.OpenDevice(1));

         drawers.Plug(9);
         Assert.Equal(1, cashDrawer.OpenDevice(1));
         Assert.Equal(1, cashDrawer.OpenDevice(2));
         Assert.Equal(1, cashDrawer.OpenDevice(1));		// drawer 5, listed first, is port 2's now
         Assert.Equal(1, cashDrawer.OpenDrawer(1));
         Assert.Equal("open", drawers.State(9));
         Assert.Equal("closed", drawers.State(5));
      }

      [Fact]
      public void L1_OpenDevice_FindsTheDrawersAmongOtherHidDevices()
      {
         drawers.Plug(5);
         for (int id = 6; id <= 8; id++) drawers.PlugOther(id);
         drawers.Plug(9);

         Assert.Equal(1, cashDrawer.OpenDevice(1));
         Assert.Equal(1, cashDrawer.OpenDevice(2));
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/><HIDID UPort=\"USB2\" ID=\"9\"/>"), drawers.Config);
      }

      [Fact]
      public void L1_OpenDevice_FindsNoDrawerWhenNoneIsPluggedIn()
      {
         Assert.Equal(0, cashDrawer.OpenDevice(1));
         Assert.Equal(Drawers.Bindings(""), drawers.Config);
      }

      [Fact]
      public void L1_OpenDevice_LeavesADrawerBoundToAnotherPortToThatPort()
      {
         drawers.Plug(9);
         Assert.Equal(1, cashDrawer.OpenDevice(2));
         cashDrawer.CloseDevice(2);

         Assert.Equal(0, cashDrawer.OpenDevice(1));
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB2\" ID=\"9\"/>"), drawers.Config);
      }

      [Fact]
      public void L2_OpenDrawer_OpensTheDrawerAndReportsItOpen()
      {
         drawers.Plug(5);
         cashDrawer.OpenDevice(1);

         Assert.Equal(1, cashDrawer.OpenDrawer(1));
         Assert.Equal("open", drawers.State(5));
      }

      [Fact]
      public void L3_DrawerStatus_FollowsTheDrawer()
      {
         drawers.Plug(5, "open");
         cashDrawer.OpenDevice(1);
         Assert.Equal(1, cashDrawer.DrawerStatus(1));

         drawers.Plug(5, "closed");
         Assert.True(Drawers.WaitFor(() => cashDrawer.DrawerStatus(1) == 0));
      }

      [Fact]
      public void L4_CloseDevice_ReleasesTheDrawerForTheNextOpenDevice()
      {
         drawers.Plug(5);
         cashDrawer.OpenDevice(1);

         cashDrawer.CloseDevice(1);
         drawers.Plug(5, "open");
         drawers.Unplug(5);
         Thread.Sleep(300);
         Assert.Empty(reports.FindAll(r => r != "1:0"));
         Assert.Equal(0, cashDrawer.DrawerStatus(1));

         drawers.Plug(5);
         Assert.Equal(1, cashDrawer.OpenDevice(1));
      }

      [Fact]
      public void L5_AssignCallback_ReportsEveryStateWhileNotifyIsOn()
      {
         drawers.Plug(7);
         cashDrawer.OpenDevice(3);
         Assert.True(Reported("3:0"));

         cashDrawer.OpenDrawer(3);
         Assert.True(Reported("3:1"));

         cashDrawer.AssignCallback((port, status) => reports.Add("off"), false);
         drawers.Plug(7, "closed");
         Assert.True(Drawers.WaitFor(() => cashDrawer.DrawerStatus(3) == 0));
         Assert.DoesNotContain("off", reports);
      }

      [Fact]
      public void L6_Reconnect_AnswersMinusOneUntilTheSameDrawerIsBack()
      {
         drawers.Plug(5);
         drawers.Plug(6);
         cashDrawer.OpenDevice(1);
         reports.Clear();

         drawers.Unplug(5);
         Assert.True(Reported("1:1"));
         Assert.Equal(-1, cashDrawer.DrawerStatus(1));
         Assert.Equal(-1, cashDrawer.OpenDrawer(1));
         Thread.Sleep(1500);
         Assert.Equal(-1, cashDrawer.DrawerStatus(1));

         drawers.Plug(5);
         Assert.True(Drawers.WaitFor(() => cashDrawer.DrawerStatus(1) == 0));
         Assert.Equal(1, cashDrawer.OpenDrawer(1));
         Assert.Equal("open", drawers.State(5));
         Assert.Equal("closed", drawers.State(6));
      }

      [Fact]
      public void L7_ConfigurationFile_ThatDoesNotParse_BindsNothing()
      {
         drawers.Config = "<Other Version=\"1.0\"><HIDID UPort=\"USB1\" ID=\"9\"/></Other>";
         drawers.Plug(5);

         Assert.Equal(1, cashDrawer.OpenDevice(1));
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/>"), drawers.Config);
      }

      [Fact]
      public void L7_ConfigurationFile_KeepsEachPortsBinding()
      {
         drawers.Config = Drawers.Bindings("<HIDID UPort=\"USB4\" ID=\"9\"/>");
         drawers.Plug(5);
         drawers.Plug(9);

         Assert.Equal(1, cashDrawer.OpenDevice(1));
         Assert.Equal(1, cashDrawer.OpenDevice(4));
         Assert.Equal(Drawers.Bindings("<HIDID UPort=\"USB1\" ID=\"5\"/><HIDID UPort=\"USB4\" ID=\"9\"/>"), drawers.Config);
      }
   }
}
