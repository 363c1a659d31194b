using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace MeasureToXM
{
	public static class SimpleModule
	{
		static public object sayHello()
		{
			double result;
			double val1;
			double val2;

			// A cancelled box gives "", which like any other text that is not a number ends it here.
			if (!double.TryParse(Interaction.InputBox("Please Enter the first value"), out val1)) return null;
			if (!double.TryParse(Interaction.InputBox("Please Enter the second value"), out val2)) return null;
			result = val1 * val2;
			Interaction.MsgBox("Result is " + Conversions.ToString(result));
			return result;
		}
	}
}
