/*
 * Test doubles for ShellChannel. ScriptedChannel collects sent text into lines and calls the
 * responder on each CR or LF. The responder answers with Queue and can end the session with
 * CloseWith. EchoingChannel wraps another channel and returns whatever was sent, split after each
 * ':', ahead of the inner channel's data. TestShell is a Shell over such a channel that optionally
 * runs DetectKnownShell.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace Rebex.TerminalEmulation.Tests
{
	/// <summary>
	/// A channel whose far end is a script: each line sent is handed to the responder, which
	/// queues the answer.
	/// </summary>
	internal class ScriptedChannel : ShellChannel
	{
		private readonly ShellChannelOptions _options;
		private readonly Action<ScriptedChannel, string> _responder;
		private readonly Queue<KeyValuePair<byte[], bool>> _chunks = new Queue<KeyValuePair<byte[], bool>>();
		/// <summary>
		/// Sent characters collect here until a line end; sending CRLF calls the responder twice,
		/// the second time with an empty string.
		/// </summary>
		private readonly StringBuilder _line = new StringBuilder();
		private bool _closed;
		private int? _exitCode;

		public ScriptedChannel(ShellChannelOptions options, Action<ScriptedChannel, string> responder, string greeting)
		{
			_options = options;
			_responder = responder;
			// A null greeting queues nothing.
			if (greeting != null) Queue(greeting);
		}

		public void Queue(string text, bool extended = false)
		{
			Queue(Encoding.UTF8.GetBytes(text), extended);
		}

		public void Queue(byte[] data, bool extended = false)
		{
			lock (_chunks) _chunks.Enqueue(new KeyValuePair<byte[], bool>(data, extended));
		}

		public void CloseWith(int exitCode)
		{
			_exitCode = exitCode;
			// Poll reports -1 only after every queued chunk has been received.
			_closed = true;
		}

		public override ShellChannelOptions Options { get { return _options; } }
		public override int TerminalWidth { get { return 80; } }
		public override int? ExitCode { get { return _exitCode; } }

		/// <summary>
		/// It never waits the requested time; when empty and open it sleeps 1 ms so read loops do
		/// not spin hard.
		/// </summary>
		public override int Poll(int microSeconds)
		{
			lock (_chunks)
			{
				if (_chunks.Count > 0) return 1;
			}
			if (_closed) return -1;
			Thread.Sleep(1);
			return 0;
		}

		public override int Receive(byte[] buffer, int offset, int count, out bool extended)
		{
			lock (_chunks)
			{
				// Each call copies one whole chunk whatever count is, so a chunk must fit the
				// caller's buffer. Queue.Dequeue throws on an empty queue, so Poll must report
				// data first.
				KeyValuePair<byte[], bool> chunk = _chunks.Dequeue();
				extended = chunk.Value;
				Array.Copy(chunk.Key, 0, buffer, offset, chunk.Key.Length);
				return chunk.Key.Length;
			}
		}

		public override void Send(byte[] buffer, int offset, int count)
		{
			// Each Send is decoded as UTF-8 on its own.
			foreach (char c in Encoding.UTF8.GetString(buffer, offset, count))
			{
				if (c == '\r' || c == '\n')
				{
					_responder(this, _line.ToString());
					_line.Length = 0;
				}
				else
				{
					_line.Append(c);
				}
			}
		}

		/// <summary>
		/// A break is accepted and does nothing.
		/// </summary>
		public override void SendBreak(int breakLength) { }
		public override void Close() { _closed = true; }
	}

	/// <summary>
	/// Echoes each line sent, as a terminal with echo on does, before the far end answers.
	/// </summary>
	internal class EchoingChannel : ShellChannel
	{
		private readonly ShellChannel _inner;
		private byte[] _echo;

		public EchoingChannel(ShellChannel inner) { _inner = inner; }

		public override ShellChannelOptions Options { get { return _inner.Options; } }
		public override int TerminalWidth { get { return _inner.TerminalWidth; } }
		public override int? ExitCode { get { return _inner.ExitCode; } }

		public override int Poll(int microSeconds)
		{
			// Pending echo is reported before the inner channel is asked, so the echo arrives
			// before any answer.
			return _echo != null ? 1 : _inner.Poll(microSeconds);
		}

		public override int Receive(byte[] buffer, int offset, int count, out bool extended)
		{
			if (_echo == null) return _inner.Receive(buffer, offset, count, out extended);
			extended = false;
			// the echo comes in pieces, each ending at a ':'
			int n = Array.IndexOf(_echo, (byte)':') + 1;
			// No ':' left, so the rest goes in one piece. Example: "echo a:b\r\n" comes out as
			// "echo a:" and then "b\r\n".
			if (n == 0) n = _echo.Length;
			Array.Copy(_echo, 0, buffer, offset, n);
			byte[] rest = new byte[_echo.Length - n];
			Array.Copy(_echo, n, rest, 0, rest.Length);
			// Null once the echo is fully delivered, so Poll and Receive fall through to the inner
			// channel.
			_echo = rest.Length == 0 ? null : rest;
			return n;
		}

		public override void Send(byte[] buffer, int offset, int count)
		{
			// LF becomes CRLF, as a terminal's echo would. The responder runs inside _inner.Send
			// and may queue answers at once, yet the echo still comes first because Poll checks it
			// first. A new Send replaces any echo not yet read.
			_echo = Encoding.UTF8.GetBytes(Encoding.UTF8.GetString(buffer, offset, count).Replace("\n", "\r\n"));
			_inner.Send(buffer, offset, count);
		}

		public override void SendBreak(int breakLength) { _inner.SendBreak(breakLength); }
		public override void Close() { _inner.Close(); }
	}

	internal class TestShell : Shell
	{
		public TestShell(ShellChannel channel, bool detect)
			: base(channel)
		{
			// Detection runs in the constructor, so it talks to the channel before any command the
			// test sends.
			if (detect) DetectKnownShell();
		}
	}
}
