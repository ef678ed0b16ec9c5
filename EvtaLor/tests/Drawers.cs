using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace EvtaLor.Tests
{
   /// <summary>
   /// A test's own working directory, where the programs keep their configuration file, and its
   /// own drawer folder for the stand-in in stubs/: one file per plugged-in drawer, named by its
   /// ID and holding "open" or "closed".
   /// </summary>
   public sealed class Drawers : IDisposable
   {
      public const string ConfigFile = "C:\\RENLAVIO\\USBMDDNETCONFIG.xml";

      readonly string previousDirectory = Directory.GetCurrentDirectory();
      readonly string root = Path.Combine(Path.GetTempPath(), "drawers-" + Guid.NewGuid().ToString("N"));

      public Drawers()
      {
         Directory.CreateDirectory(Folder);
         Environment.SetEnvironmentVariable("HIDSTUB_DRAWERS", Folder);
         Directory.SetCurrentDirectory(root);
      }

      string Folder => Path.Combine(root, "drawers");

      public void Plug(int id, string state = "closed") => File.WriteAllText(Path.Combine(Folder, id.ToString()), state + "\n");

      /// <summary>Another HID device, not a drawer, listed in the ID's place.</summary>
      public void PlugOther(int id) => File.WriteAllText(Path.Combine(Folder, id + ".other"), "");

      public void Unplug(int id) => File.Delete(Path.Combine(Folder, id.ToString()));

      public string State(int id) => File.ReadAllText(Path.Combine(Folder, id.ToString())).Trim();

      public string Config
      {
         get => File.ReadAllText(ConfigFile);
         set { Directory.CreateDirectory("C:\\RENLAVIO"); File.WriteAllText(ConfigFile, value); }
      }

      /// <summary>The file the library writes, with these HIDID records.</summary>
      public static string Bindings(string records) => "<APGUSB554Config Version=\"1.0\">" + records + "</APGUSB554Config>";

      /// <summary>Pumps the forms' messages until the condition holds, for 5 s at most.</summary>
      public static bool WaitFor(Func<bool> condition)
      {
         DateTime end = DateTime.Now.AddSeconds(5);
         while (DateTime.Now < end)
         {
            Application.DoEvents();
            if (condition()) return true;
            Thread.Sleep(10);
         }
         return condition();
      }

      public void Dispose()
      {
         Directory.SetCurrentDirectory(previousDirectory);
         Directory.Delete(root, true);
      }
   }

   /// <summary>
   /// While it lives, answers each message box that the thread's message loop shows, and keeps
   /// their texts.
   /// </summary>
   public sealed class MessageBoxes : IDisposable
   {
      static readonly Type boxType = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);

      readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };

      public readonly List<string> Texts = new List<string>();
      public DialogResult Answer = DialogResult.OK;

      public MessageBoxes()
      {
         timer.Tick += delegate
         {
            foreach (Form form in new ArrayList(Application.OpenForms))
            {
               if (form.GetType() == boxType && form.DialogResult == DialogResult.None)
               {
                  Texts.Add((string)boxType.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                  form.DialogResult = Answer;
               }
            }
         };
         timer.Start();
      }

      public void Dispose() => timer.Dispose();
   }
}
