// Stand-in for the host program's plug-in interface (bpmPlugin.IPlugIn), which ships with the
// host and can't be had here. It holds only the members that MeasureToXM's Mylugin implements.
namespace bpmPlugin
{
	public interface IPlugIn
	{
		enum PlugInAction
		{
			Load,
			Save
		}

		string FullName { get; }

		string DisplayName { get; }

		void Configure(string xml);

		string PerformAction(PlugInAction action, string xml);

		bool SupportsAction(PlugInAction action);
	}
}
