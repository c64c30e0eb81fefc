/*
 * Tells whether a string holds text: false for null or empty.
 */
namespace Solrivex.Common
{
	public class CheckValue
	{
		public static bool CheckIfValueFilled(string value)
		{
			if (value!=null && value.Length!=0 && value!="") {
				return true;
			}
			return false;
		}
	}
}
