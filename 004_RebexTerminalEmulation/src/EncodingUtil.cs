using System.Text;

namespace Rebex.TerminalEmulation
{
	internal static class EncodingUtil
	{
		/// <summary>
		/// Tells whether each character takes exactly one byte in the encoding.
		/// </summary>
		public static bool IsEncodingSingleByte(Encoding encoding)
		{
			return encoding.IsSingleByte;
		}
	}
}
