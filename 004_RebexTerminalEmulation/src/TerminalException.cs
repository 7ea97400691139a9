using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Tells what kind of failure a <see cref="TerminalException"/> reports.
	/// </summary>
	public enum TerminalExceptionStatus
	{
		/// <summary>The operation cannot be done in the current state.</summary>
		OperationFailure,
		/// <summary>The received data cannot be processed.</summary>
		ProcessingError,
		/// <summary>The data cannot be received because the connection is gone.</summary>
		ReceivingError,
		/// <summary>No response came in time.</summary>
		Timeout,
	}

	/// <summary>
	/// The exception that is thrown when a terminal operation fails.
	/// </summary>
	[Serializable()]
	public class TerminalException : Exception
	{
		private readonly TerminalExceptionStatus _status;

		/// <summary>
		/// Initializes a new instance with the given status and message.
		/// </summary>
		public TerminalException(TerminalExceptionStatus status, string message)
			: base(message)
		{
			_status = status;
		}

		/// <summary>
		/// Gets the kind of failure.
		/// </summary>
		public TerminalExceptionStatus Status
		{
			get { return _status; }
		}
	}
}
