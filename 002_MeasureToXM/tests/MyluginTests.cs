using System.IO;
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
			Assert.False(plugIn.IsFileLocked(new FileInfo(path)));
			File.Delete(path);
			Assert.True(plugIn.IsFileLocked(new FileInfo(path)));
		}
	}
}
