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

			val1 = Conversions.ToDouble(Interaction.InputBox("Please Enter the first value"));
			val2 = Conversions.ToDouble(Interaction.InputBox("Please Enter the second value"));
			result = val1 * val2;
			Interaction.MsgBox("Result is " + Conversions.ToString(result));
			return result;
		}
	}
}
