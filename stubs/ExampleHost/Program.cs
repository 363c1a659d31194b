// An example host: it does the host program's part and no more. It creates the plug-in
// MeasureToXM.Mylugin through bpmPlugin.IPlugIn and calls it as the argument says:
//   load          PerformAction(Load, "") and prints the customer XML that comes back
//   save FILE     PerformAction(Save, the XML in FILE)
//   configure     Configure("")
//   hello         SimpleModule.sayHello() and prints its result
using System;
using System.IO;

static class Program
{
	static void Main(string[] args)
	{
		bpmPlugin.IPlugIn plugIn = new MeasureToXM.Mylugin();
		switch (args.Length > 0 ? args[0] : "")
		{
			case "load":
				Console.WriteLine(plugIn.PerformAction(bpmPlugin.IPlugIn.PlugInAction.Load, ""));
				break;
			case "save":
				plugIn.PerformAction(bpmPlugin.IPlugIn.PlugInAction.Save, File.ReadAllText(args[1]));
				break;
			case "configure":
				plugIn.Configure("");
				break;
			case "hello":
				Console.WriteLine(MeasureToXM.SimpleModule.sayHello());
				break;
			default:
				Console.Error.WriteLine("usage: ExampleHost load|save FILE|configure|hello");
				Environment.ExitCode = 2;
				break;
		}
	}
}
