using System;

namespace Rebex.Net
{
	/// <summary>
	/// Builds the exceptions that the library throws.
	/// </summary>
	internal static class Messages
	{
		/// <summary>
		/// Gives the exception to throw for an argument that is out of range.
		/// </summary>
		public static ArgumentOutOfRangeException CreateArgumentOutOfRangeException(string paramName, object actualValue, string message)
		{
			return new ArgumentOutOfRangeException(paramName, actualValue, message);
		}
	}
}
