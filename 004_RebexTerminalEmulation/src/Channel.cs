using System;
using System.Text;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Shell's way to its <see cref="ShellChannel"/>: turns characters into bytes and back with
	/// the options' encoding.
	/// </summary>
	internal class Channel
	{
		// How long Poll waits for data, so that the shell's read loops do not spin.
		private const int PollWait = 1000;

		private ShellChannel _channel;
		private TerminalOptions _options;
		private Encoding _encoding;
		// One decoder for normal and one for extended data, so that a character split across
		// two receives of one kind still decodes.
		private readonly Decoder[] _decoders = new Decoder[2];
		private readonly byte[] _buffer = new byte[4096];
		private char[] _chars;
		private bool _treatExtendedDataAsNormal;

		public void SetChannel(ShellChannel channel)
		{
			_channel = channel;
		}

		public void SetOptions(TerminalOptions options)
		{
			_options = options;
		}

		/// <summary>
		/// Gets or sets whether extended (stderr) data is received as normal data; when false it is dropped.
		/// </summary>
		public bool TreatExtendedDataAsNormal
		{
			get { return _treatExtendedDataAsNormal; }
			set { _treatExtendedDataAsNormal = value; }
		}

		public int TerminalWidth
		{
			get { return _channel.TerminalWidth; }
		}

		/// <summary>
		/// Returns &gt;0 when data is waiting, 0 when none has come yet, &lt;0 when the channel is closed.
		/// </summary>
		public int Poll()
		{
			return _channel.Poll(PollWait);
		}

		public void Send(string data)
		{
			byte[] bytes = _options.Encoding.GetBytes(data);
			_channel.Send(bytes, 0, bytes.Length);
		}

		/// <summary>
		/// Receives waiting data and appends it to <paramref name="received"/>.
		/// </summary>
		/// <returns>The number of characters appended.</returns>
		public int Receive(StringBuilder received)
		{
			bool extended;
			int n = _channel.Receive(_buffer, 0, _buffer.Length, out extended);
			if (n <= 0 || (extended && !_treatExtendedDataAsNormal))
				return 0;

			if (_encoding != _options.Encoding)
			{
				_encoding = _options.Encoding;
				_decoders[0] = _encoding.GetDecoder();
				_decoders[1] = _encoding.GetDecoder();
				_chars = new char[_encoding.GetMaxCharCount(_buffer.Length)];
			}

			int count = _decoders[extended ? 1 : 0].GetChars(_buffer, 0, n, _chars, 0);
			received.Append(_chars, 0, count);
			return count;
		}

		public void SendBreak(int breakLength)
		{
			_channel.SendBreak(breakLength);
		}

		public void Close()
		{
			_channel.Close();
		}

		/// <summary>
		/// Returns the channel's exit code where it has one, else <paramref name="fallback"/>.
		/// </summary>
		public int GetExitCode(int fallback)
		{
			int? code = _channel.ExitCode;
			return code.HasValue ? code.Value : fallback;
		}
	}
}
