using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Options of a <see cref="ShellChannel"/>.
	/// </summary>
	[Flags]
	public enum ShellChannelOptions
	{
		/// <summary>No options.</summary>
		None = 0,
		/// <summary>The server shows a prompt before the first command; reads wait for it.</summary>
		AwaitingPrompt = 1,
		/// <summary>The channel runs one remote command; its output ends when the channel closes.</summary>
		RemoteExecute = 2,
	}

	/// <summary>
	/// The channel that a <see cref="Shell"/> talks through, such as an SSH or telnet session.
	/// The caller of the library implements it and hands it to the shell's constructor.
	/// </summary>
	public abstract class ShellChannel
	{
		/// <summary>
		/// Gets the options of the channel.
		/// </summary>
		public abstract ShellChannelOptions Options { get; }

		/// <summary>
		/// Gets the width of the remote terminal in columns.
		/// </summary>
		public abstract int TerminalWidth { get; }

		/// <summary>
		/// Gets the exit code of the remote process, or <c>null</c> while there is none.
		/// </summary>
		public abstract int? ExitCode { get; }

		/// <summary>
		/// Waits up to <paramref name="microSeconds"/> for data.
		/// </summary>
		/// <returns>A positive value when data can be received, 0 when none has come yet,
		/// a negative value when the channel is closed and all its data has been received.</returns>
		public abstract int Poll(int microSeconds);

		/// <summary>
		/// Receives up to <paramref name="count"/> bytes of one kind of data.
		/// </summary>
		/// <param name="extended"><c>true</c> when the bytes are extended data (stderr).</param>
		/// <returns>The number of bytes received.</returns>
		public abstract int Receive(byte[] buffer, int offset, int count, out bool extended);

		/// <summary>
		/// Sends the bytes.
		/// </summary>
		public abstract void Send(byte[] buffer, int offset, int count);

		/// <summary>
		/// Sends a break signal of the given length in milliseconds.
		/// </summary>
		public abstract void SendBreak(int breakLength);

		/// <summary>
		/// Closes the channel.
		/// </summary>
		public abstract void Close();
	}
}
