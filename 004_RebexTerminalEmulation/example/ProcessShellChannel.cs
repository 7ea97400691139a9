/*
 * Adapts a local child process to ShellChannel. Two background threads copy the process's stdout
 * and stderr into one shared queue of chunks, each tagged true when it came from stderr. Poll and
 * Receive drain that queue under its lock. Receive may hand a chunk out over several calls,
 * tracking progress in _offset. Once both readers have hit end of stream and the queue is empty,
 * Poll returns -1. Send writes straight to stdin, and Close ends stdin before resorting to Kill.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Rebex.TerminalEmulation;

namespace ShellExample
{
	/// <summary>
	/// A ShellChannel over a local process's standard streams: stdout is normal data, stderr
	/// extended data.
	/// </summary>
	public class ProcessShellChannel : ShellChannel
	{
		private readonly Process _process;
		/// <summary>
		/// The queue is also the monitor: reader threads pulse it and Poll waits on it, so every
		/// access goes through lock (_chunks).
		/// </summary>
		private readonly Queue<KeyValuePair<byte[], bool>> _chunks = new Queue<KeyValuePair<byte[], bool>>();
		/// <summary>
		/// Bytes of the head chunk already returned by Receive; it only ever refers to the head and
		/// goes back to 0 when that chunk is dequeued.
		/// </summary>
		private int _offset;
		/// <summary>
		/// One per reader thread, each decrementing once at its stream's end; 0 means nothing more
		/// will ever be queued.
		/// </summary>
		private int _openStreams = 2;

		/// <summary>
		/// Starts the program with the arguments.
		/// </summary>
		public ProcessShellChannel(string fileName, string arguments)
		{
			ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
			info.UseShellExecute = false;
			info.RedirectStandardInput = true;
			info.RedirectStandardOutput = true;
			info.RedirectStandardError = true;
			_process = Process.Start(info);
			StartReader(_process.StandardOutput.BaseStream, false);
			StartReader(_process.StandardError.BaseStream, true);
		}

		/// <summary>
		/// Starts a login sh (its $0 is "-sh"), as DetectKnownShell expects of a remote shell.
		/// </summary>
		public static ProcessShellChannel StartLoginShell()
		{
			// exec replaces bash with sh, so the channel's streams and exit code are those of sh
			// itself.
			return new ProcessShellChannel("/bin/bash", "-c \"exec -a -sh /bin/sh\"");
		}

		private void StartReader(Stream stream, bool extended)
		{
			Thread thread = new Thread(delegate()
			{
				byte[] buffer = new byte[4096];
				int n;
				while ((n = stream.Read(buffer, 0, buffer.Length)) > 0)
				{
					// The read buffer is reused by the next Read, so each chunk needs its own
					// array or queued data would be overwritten.
					byte[] chunk = new byte[n];
					Array.Copy(buffer, chunk, n);
					lock (_chunks)
					{
						_chunks.Enqueue(new KeyValuePair<byte[], bool>(chunk, extended));
						Monitor.PulseAll(_chunks);
					}
				}
				// Read returned 0 (end of stream); the pulse wakes a Poll that may be waiting so
				// it sees the new count.
				lock (_chunks)
				{
					_openStreams--;
					Monitor.PulseAll(_chunks);
				}
			});
			// Background threads, so reads still blocked on the pipes do not keep the program
			// alive at exit.
			thread.IsBackground = true;
			thread.Start();
		}

		public override ShellChannelOptions Options
		{
			get { return ShellChannelOptions.None; }
		}

		public override int TerminalWidth
		{
			get { return 80; }
		}

		public override int? ExitCode
		{
			get
			{
				if (!_process.HasExited)
					return null;
				return _process.ExitCode;
			}
		}

		public override int Poll(int microSeconds)
		{
			lock (_chunks)
			{
				if (_chunks.Count == 0 && _openStreams > 0)
					Monitor.Wait(_chunks, Math.Max(1, microSeconds / 1000));
				if (_chunks.Count > 0)
					return 1;
				// Queue empty: 0 while either stream may still deliver, -1 once both have ended.
				return _openStreams > 0 ? 0 : -1;
			}
		}

		public override int Receive(byte[] buffer, int offset, int count, out bool extended)
		{
			lock (_chunks)
			{
				extended = false;
				if (_chunks.Count == 0)
					return 0;
				KeyValuePair<byte[], bool> chunk = _chunks.Peek();
				extended = chunk.Value;
				// Example: a 10-byte head chunk read with count 4 returns 4, 4, then 2, and only
				// the third call dequeues it.
				int n = Math.Min(count, chunk.Key.Length - _offset);
				Array.Copy(chunk.Key, _offset, buffer, offset, n);
				_offset += n;
				if (_offset == chunk.Key.Length)
				{
					_chunks.Dequeue();
					_offset = 0;
				}
				return n;
			}
		}

		public override void Send(byte[] buffer, int offset, int count)
		{
			Stream stdin = _process.StandardInput.BaseStream;
			stdin.Write(buffer, offset, count);
			// Flush so the command reaches the process now and does not sit in the stream's
			// buffer.
			stdin.Flush();
		}

		public override void SendBreak(int breakLength)
		{
			throw new NotSupportedException("A process's standard streams carry no break signal.");
		}

		public override void Close()
		{
			// Closing stdin gives the shell end of input so it can exit on its own; Kill is used
			// only if it has not exited within 2000 ms.
			_process.StandardInput.Close();
			if (!_process.WaitForExit(2000))
				_process.Kill();
		}
	}
}
