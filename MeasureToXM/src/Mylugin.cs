/*
 * Exchanges XML with the external program XeroCustList.exe, which lives in a fixed folder. For
 * Load it deletes the old Customer.xml and starts the helper with "list". It then polls until that
 * file exists and IsFileLocked shows it can be opened exclusively, reads it, and returns its text.
 * It returns null if the helper exits without writing the file, or if the text contains "Nothing".
 * For any other action it asks for confirmation, writes the given XML to MyXML.xml, starts the
 * helper with "quote" and returns null. Errors are shown in a message box, not thrown.
 */
using Microsoft.VisualBasic;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace MeasureToXM
{
	public class Mylugin : bpmPlugin.IPlugIn
	{
		public string FullName => "Xero Application";

		public string DisplayName => "XERO";

		public void Configure(string xml)
		{
			Interaction.MsgBox("Hello from inside the plug-in And again Verion 1.0.1");
		}

		public string PerformAction(bpmPlugin.IPlugIn.PlugInAction action, string xml)
		{
			string result = null;
			bool ExitLoop = false;
			// The path ends in a backslash, so the file names below are appended directly.
			string FilePath = @"c:\MeasureToXero\";
			try
			{
				if (action == bpmPlugin.IPlugIn.PlugInAction.Load)
				{
					Cursor.Current = Cursors.WaitCursor;
					// A Customer.xml left over from an earlier run would otherwise end the wait
					// below at once, with stale data.
					File.Delete(FilePath + "Customer.xml");
					Process helper = Process.Start(FilePath + "XeroCustList.exe", "list");
					FileInfo myFile = new FileInfo(FilePath + "Customer.xml");
					// This spins with no pause until the file is ready or the helper has exited
					// without writing it.
					while (!ExitLoop)
					{
						if (File.Exists(FilePath + "Customer.xml") & IsFileLocked(file: myFile) == false)
						{
							Interaction.MsgBox("Customer is ready", MsgBoxStyle.Information);
							ExitLoop = true;
						}
						else if (helper.HasExited && !File.Exists(FilePath + "Customer.xml"))
						{
							// XeroCustList ended without writing a customer: there is none to return.
							Cursor.Current = Cursors.Default;
							return result;
						}
					}
					Cursor.Current = Cursors.Default;
					SupportsAction(action);
					StreamReader sr = Microsoft.VisualBasic.FileIO.FileSystem.OpenTextFileReader(FilePath + "Customer.xml");
					xml = sr.ReadToEnd();
					sr.Close();
					// InStr gives a 1-based position, or 0 when the text is absent, so any
					// occurrence of "Nothing" counts as empty data and result stays null.
					if (Strings.InStr(xml, "Nothing") != 0)
					{
						Interaction.MsgBox("Customer data is empty", MsgBoxStyle.Information);
					}
					else
					{
						// The file is removed only on success; an "empty" file stays until the
						// next Load deletes it.
						File.Delete(FilePath + "Customer.xml");
						result = xml;
					}
				}
				else
				{
					MsgBoxResult vbAnswer = Interaction.MsgBox("Are you sure you want to load the quote to Xero", MsgBoxStyle.YesNo, "Load Quote");
					if (vbAnswer == MsgBoxResult.Yes)
					{
						StreamWriter sw = new StreamWriter(FilePath + "MyXML.xml");
						sw.Write(xml);
						sw.Close();
						try
						{
							// The helper is not waited for, so a quote action always returns null.
							Process.Start(FilePath + "XeroCustList.exe", "quote");
						}
						catch (Exception exc)
						{
							Interaction.MsgBox(exc.Message);
						}
					}
				}
			}
			catch (Exception exc)
			{
				Interaction.MsgBox(exc.Message);
			}
			return result;
		}

		public bool SupportsAction(bpmPlugin.IPlugIn.PlugInAction action)
		{
			switch (action)
			{
				case bpmPlugin.IPlugIn.PlugInAction.Load:
					return true;
				default:
					return true;
			}
		}
		public bool IsFileLocked(FileInfo file)
		{
			FileStream stream = null;
			try
			{
				// An exclusive read-write open fails while any other handle holds the file, and
				// also when the file is missing, because FileNotFoundException is an IOException.
				stream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None);
			}
			catch (IOException)
			{
				// The file is unavailable because it is:
				// still being written to
				// or being processed by another thread
				// or does not exist (has already been processed)
				return true;
			}
			finally
			{
				if (stream != null)
					stream.Close();
			}

			// file is not locked
			return false;
		}
	}
}
