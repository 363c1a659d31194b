/*
 * Runs xUnit tests for three things. IsFileLocked is checked on a temp file while it is held open,
 * after it is released, and after it is deleted. Load is checked against a helper script that
 * exits at once. sayHello is driven by a WinForms timer that answers its dialogs.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;

namespace MeasureToXM.Tests
{
	public class MyluginTests
	{
		[Fact]
		public void IsFileLockedWhileTheFileIsHeldOpenOrMissing()
		{
			string path = Path.GetTempFileName();
			var plugIn = new Mylugin();
			using (new FileStream(path, FileMode.Open, FileAccess.Write, FileShare.None))
			{
				Assert.True(plugIn.IsFileLocked(new FileInfo(path)));
			}
			// Once the exclusive stream is disposed, the plug-in's own exclusive open succeeds, so
			// the file reads as unlocked.
			Assert.False(plugIn.IsFileLocked(new FileInfo(path)));
			File.Delete(path);
			Assert.True(plugIn.IsFileLocked(new FileInfo(path)));
		}

		[Fact]
		public void LoadReturnsNothingWhenXeroCustListEndsWithoutACustomer()
		{
			// Mono runs c:\MeasureToXero\XeroCustList.exe as /MeasureToXero/XeroCustList.exe: here one
			// that fails at once.
			string helper = "/MeasureToXero/XeroCustList.exe";
			// Any existing helper is saved here so that the finally block can restore it.
			string saved = File.Exists(helper) ? File.ReadAllText(helper) : null;
			Directory.CreateDirectory("/MeasureToXero");
			File.WriteAllText(helper, "#!/bin/sh\nexit 1\n");
			// Process.Start can only run the script if it is executable.
			System.Diagnostics.Process.Start("chmod", "+x " + helper).WaitForExit();
			try
			{
				var load = Task.Run(() => new Mylugin().PerformAction(bpmPlugin.IPlugIn.PlugInAction.Load, ""));
				// The 10-second timeout makes a wait loop that never ends fail the test instead of
				// blocking it.
				Assert.True(load.Wait(10000));
				Assert.Null(load.Result);
			}
			finally
			{
				if (saved == null) File.Delete(helper); else File.WriteAllText(helper, saved);
			}
		}

		// Answers each dialog that opens: an input box with the next entry (null cancels it),
		// a message box with OK.
		private static Timer Answer(params string[] entries)
		{
			var left = new Queue<string>(entries);
			var timer = new Timer { Interval = 200, Enabled = true };
			timer.Tick += (s, e) =>
			{
				// The last visible open form is taken to be the dialog now waiting for an answer.
				Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
				if (dialog == null) return;
				TextBox box = dialog.Controls.OfType<TextBox>().FirstOrDefault();
				// A message box has no TextBox, so it takes no entry from the queue.
				string entry = box == null ? "" : left.Dequeue();
				if (box != null) box.Text = entry ?? "";
				// A null entry cancels the box, which makes InputBox return "".
				dialog.DialogResult = entry == null ? DialogResult.Cancel : DialogResult.OK;
			};
			return timer;
		}

		[Fact]
		public void SayHelloMultipliesTheTwoValuesAndStopsOnACancel()
		{
			// 3 times 4 gives 12, and the result message box is then answered with OK.
			using (Answer("3", "4"))
				Assert.Equal(12.0, SimpleModule.sayHello());
			// Cancelling the first box gives "", which TryParse rejects, so sayHello returns null.
			using (Answer((string)null))
				Assert.Null(SimpleModule.sayHello());
		}
	}
}
