using System;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Base class for given shell implementation.
	/// </summary>
	public abstract class Shell
	{
		private const int FindBlockLength = 1024;
		private const int FindPromptDelay = 100;
		private const int ReadCharPromptDelay = 500;
		private const int ReadCharNewEmptyLineDelay = 200;

		// identifies end of response reading
		public const char EndOfResponse = (char)0xFFFF;

		private readonly StringBuilder _received = new StringBuilder();
		private bool _connected;
		private readonly Channel _channel;
		private readonly TerminalOptions _options;
		private ShellMode _mode;
		private int _timeout = 60000;
		private int _lastReceived;
		private string _ending;

		//-1 = no prompt (and later perhaps even never will)
		//-2 = detecting
		//-3 = no prompt (but expecting it later)
		//+x = possitive position (prompt position is x - prompt really detected)
		private int _promptPosition;
		private int _promptLength;
		private bool _promptReal;

		private int _exitCode;
		private string _magic;

		private string _prompt;
		private Regex _regex;

		private bool _echo;
		private bool _dos;
		private string _prepend;
		private string _append;
		private string _redirect;

		private bool _stripEscapeSequences;
		private char _bufferedChar;

		private bool _locked;
		private object _sync;
		private readonly EscapeSequenceDetector _escapeSequenceDetector = new EscapeSequenceDetector();
		private readonly EscapeSequenceDetector _sendCommandEscapeSequenceDetector= new EscapeSequenceDetector();
		private readonly StringBuilder _sendCommandBuilder = new StringBuilder();

		protected Shell(ShellChannel channel)
		{
			_sync = new object();

			_connected = true;
			_channel = new Channel();
			_channel.SetChannel(channel);
			_options = new TerminalOptions();
			_channel.SetOptions(_options);

			if ((channel.Options & ShellChannelOptions.AwaitingPrompt) != 0)
			{
				_promptPosition = -3;
			}
			else
			{
				_promptPosition = -2;
			}

			if ((channel.Options & ShellChannelOptions.RemoteExecute) != 0)
			{
				_mode = ShellMode.Unknown;
			}

			Prompt = null;
			_stripEscapeSequences = true;
			_bufferedChar = EndOfResponse;
		}

		public void Close()
		{
			_channel.Close();
			_connected = false;
		}

		/// <summary>
		/// DOS shells do not put the code into the marker, so when the shell is idle it is asked
		/// for %ERRORLEVEL% after the command.
		/// </summary>
		public int GetExitCode()
		{
			if (_dos)
			{
				if (_promptPosition == 0)
				{
					SendCommand("echo %ERRORLEVEL%");
					string str = Read(false, null);
					int e = str.IndexOf('\n');
					if (e > 0)
					{
						str = str.Substring(0, e).TrimEnd();
						_exitCode = ToInt32(str);
					}
				}
			}
			return _channel.GetExitCode(_exitCode);
		}

		/// <summary>
		/// Probes the remote shell with marker-tagged echoes. Each probe must be read to its marker
		/// before the next is sent, or leftover output would be taken as the next answer.
		/// </summary>
		protected void DetectKnownShell()
		{
			_promptPosition = 0;
			_regex = null;
			_prompt = null;
			_mode = ShellMode.WellKnownShell;

			string magicPrefix = "qz-";
			// The tick count makes the marker differ per session, so ordinary output is unlikely
			// to contain it.
			string magicGenNumber = Environment.TickCount.ToString("X8", CultureInfo.InvariantCulture);
			string magicTag = magicPrefix + magicGenNumber + "-";
			_magic = magicTag + ":";

			//check echo ~ server command echoing
			SendCommand("echo y" + magicTag + ":0");

			string str = Read(false, null);
			if (str == null)
			{
				throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnsupportedShellTypeEchoNotSupported);
			}
			else if (str.EndsWith("echo y"))
			{
				_echo = true;
				RemovePrompt();
				str = Read(false, null);
				if (str != "y")
				{
					throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnsupportedShellTypeUnexpectedEchoResponse);
				}
			}

			//check exit code ~ UNIX sh, ksh
			{
				_channel.TreatExtendedDataAsNormal = true;
				SendCommand("echo $? ; echo " + magicTag + ":0");

				string[] addData = new string[] { "Illegal variable name.", "Variable syntax" };

				// Stderr is merged here because csh reports "$?" errors there; those messages
				// count as prompts so the read ends on them.
				str = Read(false, addData);

				// cmd.exe echoes "$? ; echo " literally, which marks it as DOS-like; its prompt is
				// then replaced by the marker.
				if (str == "$? ; echo ")
				{
					_channel.TreatExtendedDataAsNormal = false;
					SendCommand("set PROMPT=" + _magic);
					_dos = true;

					str = Read(false, null);
					SendCommand("echo %ERRORLEVEL%");
					str = Read(false, null);
					if (!str.StartsWith("0\n"))
					{
						throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnsupportedShellTypeBadDos);
					}
					_append = " 2>&1";
					return;
				}

				string shellName = null;
				string codeVariable = "?";

				switch (str)
				{
					case "Variable syntax\n":
						{
							_promptReal = true;
							shellName = "-csh";
							codeVariable = "status";
							break;
						}

					case "Illegal variable name.\n":
						{
							_promptReal = true;
							shellName = "-csh";
							codeVariable = "status";
							break;
						}

					default:
						{
							_channel.TreatExtendedDataAsNormal = false;
							if (str == "\n")
							{
								// for C-shell
								SendCommand("echo $status ; echo " + magicTag + ":0");
								str = Read(false, null);
								codeVariable = "status";
							}

							if (str != "0\n")
							{
								throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnsupportedShellTypeCannotDetermineExitCode);
							}
							break;
						}
				}

				// get magic after output (for exit code)
				// or before output (in C-shell if we are echoing)
				// if in C-shell and we are not echoing, send echo after command

				_append = " ; echo " + magicTag + ":$" + codeVariable;

				if (!_echo)
				{
					if (shellName == null)
					{

						//do adaptive thing - send ECHO and look at result
						//if result starts with '-', it means C-shell family	- 'echo $0'
						SendCommand("echo $0");
						str = Read(false, null);
						shellName = str.TrimEnd('\n', '\r');


						switch (shellName)
						{
							case "-csh":
							case "-tcsh":
								{
									_redirect = " >& /dev/stdout";
									break;
								}

							case "-sh":
							case "-ksh":
							case "-bash":
								{
									SendCommand("echo 0 >&2");
									str = Read(false, null);
									// No output means stderr is not shown, so " 2>&1" is put
									// before the marker echo to bring errors into the output.
									if (str.Length == 0)
									{
										_append = " 2>&1" + _append;
									}
									else if (str != "0\n")
									{
										throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnsupportedShellTypeUnableToReadResponse);
									}
									break;
								}

							default:
								{
									throw new TerminalException(TerminalExceptionStatus.OperationFailure, String.Format(TerminalStrings.UnsupportedShellTypeName, str));
								}
						}
					}
				}
				else //if echo
				{
					// echo magic:$code before print
					_prepend = "echo " + magicTag + ":$" + codeVariable + " ; ";
				}

			}

			//turn terminal features off
			SendCommand("unset TERM");
			str = Read(false, null);
		}

		/// <summary>
		/// Gets or sets terminal encoding.
		/// </summary>
		public Encoding Encoding
		{
			get { return _options.Encoding; }
			set { _options.Encoding = value; }
		}

		/// <summary>
		/// Gets or sets read timeout (-1 to infinity).
		/// </summary>
		public int Timeout
		{
			get { return _timeout; }
			set
			{
				if (value < -1)
					throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("value", value, "Timeout is out of range of valid values.");
				// 0 also means infinite; positive values below 1000 ms are raised to 1000.
				if (value < 1)
					value = -1;
				else if (value < 1000)
					value = 1000;
				_timeout = value;
			}
		}

		/// <summary>
		/// Gets a value that indicates if the shell is connected.
		/// </summary>
		public bool Connected
		{
			get { return _connected; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the shell should remove escape sequences.
		/// </summary>
		/// <remarks>
		/// The default value is <c>true</c>. This means that method <c>ReadXXX</c> removes all escape sequences.
		/// But the methods <c>Send</c> and <c>ReadChar</c> works with all character data.
		/// </remarks>
		public bool StripEscapeSequences
		{
			get
			{
				return _stripEscapeSequences;
			}

			set
			{
				_stripEscapeSequences = value;
			}
		}

		/// <summary>
		/// Gets the mode of shell.
		/// </summary>
		public ShellMode Mode
		{
			get
			{
				// Negative modes are internal variants of the known-shell mode and are reported as
				// that mode.
				if (_mode < 0) return ShellMode.WellKnownShell;
				else return _mode;
			}
		}

		/// <summary>
		/// Gets or sets prompt.
		/// </summary>
		/// <remarks>
		/// 'string:' prefix = value is string ... escapes all regex characters
		/// 'regex:' prefix = value is regex
		/// 'mask:' prefix = value is a mask, *.be transformed to regex as '.*' and ?.be transformed to regex as '.'
		/// </remarks>
		public string Prompt
		{
			get { return _prompt; }
			set
			{
				_prompt = value;
				if (value == null)
				{
					_regex = null;
				}
				else
				{
					if (value.StartsWith("regex:"))
					{
						value = value.Substring(6);
						value = PatchRegex(value);
					}
					else if (value.StartsWith("mask:"))
					{
						value = value.Substring(5);
						value = MaskToRegex(value);
					}
					else if (value.StartsWith("string:"))
					{
						value = value.Substring(7);
						value = StringToRegex(value);
					}
					else
					{
						value = StringToRegex(value);
					}
					_regex = new Regex(value, RegexOptions.Multiline);
				}
			}
		}

		/// <summary>
		/// Gets a value indicating whether a job is running in the background.
		/// </summary>
		public bool IsRunning
		{
			get
			{
				// Reads fields that Lock-guarded operations may change, so it takes the same
				// monitor.
				lock (_sync)
				{
					if (!_connected && _received.Length == 0) return false;
					// -3 means no command has run since the channel began awaiting a prompt.
					if (_promptPosition == -3) return false;	//not running
					if (!_promptReal) return true;
					if (_promptPosition != 0) return true;
					return false;
				}
			}
		}

		private static string MaskToRegex(string mask)
		{
			StringBuilder sb = new StringBuilder();
			for (int i = 0; i < mask.Length; i++)
			{
				char ch = mask[i];
				if (ch < ' ')
				{
					throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, TerminalStrings.ArgumentPromptContainsInvalidCharacter, (int)ch, i), "value");
				}
				else
				{
					if ("$()+.[\\^{}|".IndexOf(ch) >= 0)
					{
						sb.Append('\\');
					}
					else
					{
						// '*' becomes ".*" by putting '.' before the appended '*'; '?' is replaced
						// by '.'.
						if (ch == '*') sb.Append('.');
						else if (ch == '?') ch = '.';
					}
					sb.Append(ch);
				}
			}
			sb.Append('$');
			return sb.ToString();
		}

		private static string StringToRegex(string mask)
		{
			StringBuilder sb = new StringBuilder();
			for (int i = 0; i < mask.Length; i++)
			{
				char ch = mask[i];
				if (ch < ' ')
				{
					throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, TerminalStrings.ArgumentPromptContainsInvalidCharacter, (int)ch, i), "value");
				}
				else
				{
					if ("$()+.[\\^{}|*?".IndexOf(ch) >= 0)
					{
						sb.Append('\\');
					}
					sb.Append(ch);
				}
			}
			sb.Append('$');
			return sb.ToString();
		}

		private static string PatchRegex(string mask)
		{
			if (!mask.EndsWith("$")) return mask + "$";
			int i;
			for (i = mask.Length - 2; i >= 0; i--)
			{
				if (mask[i] != '\\') break;
			}
			// The count of trailing backslashes before "$" decides: an odd count means "$" is
			// escaped, so an anchor must still be added. "a\\$" keeps its anchor; "a\$" gets one
			// more "$".
			if (((mask.Length - i) & 1) != 0) return mask + '$';
			return mask;
		}

		/// <summary>
		/// Sends <paramref name="command"/> to the server.
		/// </summary>
		/// <param name="command"></param>
		public void SendCommand(string command)
		{
			SendCommand(command, false);
		}

		/// <summary>
		/// Sends <paramref name="command"/> to the server.
		/// </summary>
		/// <param name="command"></param>
		/// <param name="password"></param>
		public void SendCommand(string command, bool password)
		{
			if (command == null) throw new ArgumentNullException("command");

			// CR, LF and other control chars would end or split the command early, and C1 codes
			// may be read by the terminal as controls.
			for (int i = 0; i < command.Length; i++)
			{
				char c = command[i];
				if ((c >= '\x7F' && c <= '\x9F') || c < ' ')
				{
					throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, TerminalStrings.ArgumentCommandContainsInvalidCharacter, (int)command[i], i), "command");
				}
			}

			// A trailing backslash would make the shell continue the line and swallow the added
			// suffixes.
			if (command.EndsWith("\\"))
			{
				int i = command.Length - 1;
				throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, TerminalStrings.ArgumentCommandContainsInvalidCharacter, (int)command[i], i), "command");
			}

			Lock();
			try
			{
				_exitCode = 0;
				//wait - locking done

				if (_mode != ShellMode.Terminal)
				{
					// if job still in background then fail
					if (_promptPosition != 0)
					{
						throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.CannotSendCommandWhileRunning);
					}
					// The previous prompt (marker plus code) is still at the head of the buffer
					// and must be dropped before new output is read.
					_received.Remove(0, _promptLength);
					_promptPosition = -2; // detecting prompt now
					if (_promptReal)
					{
						if ((_redirect != null) || (_append != null))
						{
							// Text after '#' is dropped because the shell would treat it as a
							// comment and comment out the appended redirect and marker echo.
							int i = command.IndexOf('#');
							if (i >= 0) command = command.Substring(0, i);
						}
						if (_prepend != null) command = _prepend + command;
						// A redirect is added only when the command has none of its own.
						if ((_redirect != null) && (command.IndexOf('>') < 0)) command = command + _redirect;
						if (_append != null) command = command + _append;
					}
					else
					{
						SendData(command + '\n');
						if (_echo)
						{
							Read(true, null);
						}
						return;
					}

					SendData(command + '\n');
					if (!_echo) return;
					if (!_dos)
					{
						Read(false, null);
						if (_promptPosition != 0)
						{
							if (_channel.Poll() >= 0)
							{
								throw new TerminalException(TerminalExceptionStatus.ProcessingError, TerminalStrings.UnableToProcessCommand);
							}
						}
						else
						{
							_received.Remove(0, _promptLength);
							_promptPosition = -2; // detecting prompt now
						}
						return;
					}
				}
				else
				{
					if (_promptPosition == -3)
					{
						_promptPosition = -2;
						Read(false, null);
					}

					// if job still in background then fail
					if (_promptPosition != 0)
					{
						throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.CannotSendCommandWhileRunning);
					}
					_received.Remove(0, _promptLength);
					_promptPosition = -2; // detecting prompt now
					SendData(command + '\r');
				}

				// Terminal mode: echoed text is consumed piece by piece until it matches the whole
				// command. Passwords are not echoed, so a single read ends the loop.
				while (command.Length > 0)
				{
					string str = Read(true, null);

					if (password)
					{
						break;
					}

					FixResponse(_sendCommandEscapeSequenceDetector, _sendCommandBuilder, str);

					if (_sendCommandBuilder.Length > 0 && command.StartsWith(_sendCommandBuilder.ToString()))
					{
						command = command.Substring(_sendCommandBuilder.Length);
					}
					else if (str != null || _connected)
					{
						throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.UnableToProcessCommand);
					}
					else if (command.ToLower() == "exit")
					{
						break;
					}
					else
					{
						throw new TerminalException(TerminalExceptionStatus.ReceivingError, TerminalStrings.ConnectionClosed);
					}
				}
				_promptPosition = -2;
			}
			finally
			{
				Unlock();
			}
		}

		#region Fix response after sending a command

		/// <summary>
		/// Fixes the response of the command, when the response contains escape sequences.
		/// </summary>
		private void FixResponse(EscapeSequenceDetector detector, StringBuilder builder, string line)
		{
			detector.Reset();
			builder.Length = 0;

			if (line == null)
			{
				return;
			}

			int i = 0; // line characters counter
			int k = 0; // characters ommitted

			for (i = 0; i < line.Length; i++)
			{
				// A space followed by CR or BS is line-erase padding and is dropped.
				if (line[i] == ' ' && i + 1 < line.Length)
				{
					if (line[i + 1] == '\r' || line[i + 1] == '\b')
					{
						// e.g. if string removing ends with a few or one space and cursor is restored 
						i++; // ignore this character from next processing
						continue;
					}
				}
				if (detector.IsEscapeSequence(line[i]))
				{

					if (detector.IsCursorMoveUp)
					{
						// Moving up N lines overwrites N terminal-width rows, so that many
						// following chars are dropped instead of kept twice.
						k = _channel.TerminalWidth * detector.CursorMoveUp;
						if (i + 1 < line.Length)
						{
							if (line[i + 1] == '\r' || line[i + 1] == '\b')
							{
								// e.g. when at the same line prepend string and then cursor is restored
								i++; // ignore this character from next processing
							}
						}
						continue;
					}
					else if (detector.IsCursorMoveForward)
					{
						builder.Append(' ', detector.CursorMoveForward);
						continue;
					}
					else if (detector.IsCursorMoveBack)
					{
						int l = detector.CursorMoveBack;
						if (l > builder.Length)
						{
							builder.Length = 0;
						}
						else
						{
							builder.Length = builder.Length - l;
						}
						continue;
					}
					else
					{
						// escape sequence not processed now
						continue;
					}
				}

				if (k > 0)
				{
					k--; // this is when ommit some characters
					continue;
				}

				builder.Append(line[i]);
			}
		}

		#endregion

		private void SendData(string command)
		{
			_channel.Send(command);
			Receive();
		}

		// 1=ok, 0=no data, -1=closed
		private int Receive()
		{
			int i = _channel.Poll();
			if (i > 0)
			{
				i = _channel.Receive(_received);
				_lastReceived = Environment.TickCount;
				_ending = null;
				if (_promptPosition < 0)
				{
					_promptPosition = -2;
				}
				return i;
			}
			else
			{
				if (i == 0) return 0;
				else
				{
					_connected = false;
					return -1;
				}
			}
		}

		/// <summary>
		/// Resolves _promptPosition while it is negative: -2 means search, -1 means searched and
		/// not found (reset to -2 by the next receive), -3 means waiting for a prompt that has not
		/// come yet. Returns true once a non-negative position is set.
		/// </summary>
		private bool FindPrompt(QuestionPromptFinder finder)
		{
			// if unknown yet - try to find it
			if (_promptPosition >= 0) return true;
			if (_promptPosition == -1) return false;

			if (_mode == ShellMode.WellKnownShell)
			{
				if (_magic != null)
				{
					int found = -1;
					// Last start index at which the whole marker still fits; with 10 buffered
					// chars and a 14-char marker this is negative and the loop does not run.
					int len = _received.Length + 1 - _magic.Length;
					// detecting of echo removal sequence is one which is before magic
					int echoLength = 0;
					for (int i = 0; i < len; i++)
					{
						if (_received[i] != _magic[0]) continue;

						found = i;
						echoLength = 0;

						for (int j = 1; j < _magic.Length; j++)
						{
							char c = _received[i + j];
							// A DOS shell may wrap the echoed marker across lines, so CR and LF
							// inside it are skipped and counted in echoLength instead of failing
							// the match.
							if (_dos)
							{
								if (c == '\r' || c == '\n')
								{
									echoLength++;
									continue;
								}
							}
							if (c != _magic[j - echoLength])
							{
								found = -1;
								break;
							}
						}
						if (found >= 0)
						{
							if (_echo)
							{
								if (_dos) break;
								if (echoLength > 0) break;
								// With echo on, "marker:$" is the echoed command text itself, not
								// its output, so the search moves on to the next occurrence. A marker
								// at the very end waits for the char after it.
								if (found + _magic.Length == _received.Length || _received[found + _magic.Length] == '$')
								{
									found = -1;
									continue;
								}
							}
							break;
						}
					}
					if (found >= 0)
					{
						if (_dos)
						{
							_promptPosition = found;
							_promptLength = _magic.Length + echoLength;
							_promptReal = true;
							return true;
						}
						else
						{
							StringBuilder sb = new StringBuilder();
							// After the Unix marker comes the exit code up to the newline; the
							// prompt spans marker, code and newline. For "qz-0000ABCD-:2\n" the
							// exit code is 2 and the length is the marker plus 2 chars.
							for (int i = found + _magic.Length; i < _received.Length; i++)
							{
								char c = _received[i];
								// If no newline has arrived yet the code is incomplete; falling
								// through leaves the search to a later receive.
								if (c == '\n')
								{
									_promptPosition = found;
									_promptLength = i + 1 - found;
									_promptReal = true;
									if (sb.Length > 0)
									{
										_exitCode = ToInt32(sb.ToString());
									}
									return true;
								}
								else
								{
									sb.Append(c);
								}
							}
						}
					}
				}
				if (finder == null)
				{
					_promptPosition = -1;
					return false;
				}
			}
			// Only the last FindBlockLength (1024) chars are scanned. The cached tail is cleared
			// by each receive and rebuilt here if the buffer shrank below it.
			if ((_ending == null) || (_ending.Length > _received.Length))
			{
				int i = _received.Length;
				_ending = _received.ToString(Math.Max(i - FindBlockLength, 0), Math.Min(i, FindBlockLength));
			}
			if ((_mode == ShellMode.Terminal) && (_regex != null))
			{
				Match lastMatch = null;
				Match match = _regex.Match(_ending);
				// Steps one char at a time so that the last match in the tail wins; an earlier
				// line may look like a prompt too.
				while (match.Success)
				{
					lastMatch = match;
					match = _regex.Match(_ending, match.Index + 1);
				}
				if (lastMatch != null)
				{
					_promptLength = _ending.Length - lastMatch.Index;
					_promptPosition = _received.Length - _promptLength;
					_promptReal = true;
					return true;
				}
			}

			{
				// Question prompts are matched with line breaks removed, so a prompt split by CR
				// or LF still matches.
				_ending = _ending.Replace("\r", "");
				_ending = _ending.Replace("\n", "");
				if (finder != null && finder.MatchLast(_ending))
				{
					// A question prompt has no bytes to strip: the position is the end of the
					// buffer with length 0, and _promptReal is false so later data can cancel it.
					_promptPosition = _received.Length;
					_promptLength = 0;
					_promptReal = false;
					return true;
				}
				_promptPosition = -1;
				return false;
			}
		}

		/// <summary>
		/// Returns the next char, -1 when a real prompt is at the head, or -3 when the buffer so
		/// far is a prefix of the marker and the caller should wait for the rest.
		/// </summary>
		private int RemoveChar(bool detectPossiblePrompt)
		{
			if (_promptPosition == 0)
			{
				if (_promptReal) return -1;
				_promptPosition = -2;
			}
			if (detectPossiblePrompt)
			{
				bool same = true;
				for (int i = 0; i < _received.Length; i++)
				{
					// Once the marker has been fully compared, the head holds the complete marker,
					// which is left for prompt detection.
					if (i >= _magic.Length) return -3;
					if (_received[i] != _magic[i])
					{
						same = false;
						break;
					}
				}
				if (same) return -3;
			}
			char c = _received[0];
			_received.Remove(0, 1);
			if (_promptPosition > 0) _promptPosition--;
			return c;
		}

		/// <summary>
		/// Taking chars past a real prompt would corrupt the marker, so that throws; a question
		/// prompt is dropped and searched again.
		/// </summary>
		private string Remove(int n)
		{
			if ((_promptPosition >= 0) && (_promptPosition < n))
			{
				if (_promptReal) throw new TerminalException(TerminalExceptionStatus.ProcessingError, TerminalStrings.UnableToProcessResponse);
				_promptPosition = -2;
			}
			string str = _received.ToString(0, n);
			_received.Remove(0, n);
			if (_promptPosition > 0) _promptPosition -= n;
			return str;
		}

		private void RemovePrompt()
		{
			if (this._promptPosition != 0)
			{
				throw new TerminalException(TerminalExceptionStatus.ProcessingError, TerminalStrings.UnableToProcessResponse);
			}
			_received.Remove(0, _promptLength);
			_promptPosition = -2;
		}

		/// <summary>
		/// Reads one character from the server (non-blocking). On timeout throws TimeoutException. Replaces 0x0D 0x0A with 0x0A.
		/// </summary>
		/// <returns>EndOfResponse</returns>
		public char ReadChar()
		{
			if (_stripEscapeSequences == false)
			{
				return InnerReadChar();
			}
			else
			{
				char c;
				do
				{
					c = InnerReadChar();

					if (c == EndOfResponse)
					{
						return c;
					}
				}
				while (_escapeSequenceDetector.IsEscapeSequence(c));
				return c;
			}
		}

		private char InnerReadChar()
		{
			this.Lock();
			try
			{
				if (this._promptPosition == -3)
				{
					return EndOfResponse;
				}

				_lastReceived = Environment.TickCount;
				while (true)
				{
					int c = -2;

					// _bufferedChar holds either nothing (EndOfResponse), a pending CR, or a char read
					// after a lone CR. Only in the last case is it returned without receiving.
					if (_bufferedChar == EndOfResponse || _bufferedChar == '\r')
					{
						int i = Receive();

						if (i < 0 && _received.Length == 0) return EndOfResponse;
						if (i > 0) _lastReceived = Environment.TickCount;
						FindPrompt(null);
						if (_received.Length > 0)
						{
							if (_mode != ShellMode.Terminal)
							{
								// Holding back a possible marker start applies only after 500 ms
								// of silence, so normal output that begins like the marker is not
								// held back while data still flows.
								c = RemoveChar(Environment.TickCount - _lastReceived > ReadCharPromptDelay);
								if (c == -3) //possible prompt
								{
									Thread.Sleep(1);
									continue;
								}
							}
							else
							{
								c = RemoveChar(false);
								// special processing for user authentication prompts
								// filter newlines two empty lines
								if (c == '\n' && _received.Length < 32 && _promptPosition < 0)
								{
									Thread.Sleep(ReadCharNewEmptyLineDelay);
								}
							}
							// CR is deferred so that CRLF becomes LF; a CR followed by anything
							// else is returned as CR, and that next char is kept for the following
							// call.
							if (c == '\r')
							{
								_bufferedChar = '\r';
								continue;
							}
							else if (_bufferedChar == '\r')
							{
								switch (c)
								{
									case '\n':
										{
											_bufferedChar = EndOfResponse;
											break;
										}

									// End reached right after a CR: the CR is returned as LF.
									case -1:
										{
											_bufferedChar = EndOfResponse;
											c = '\n';
											break;
										}

									default:
										{
											//hack
											_bufferedChar = (char)c;
											c = '\r';
											break;
										}
								}
							}
							return (char)c;
						}
						if (i == 0)
						{
							if ((this._timeout >= 0) && ((Environment.TickCount - this._lastReceived) > this._timeout))
							{
								throw new TerminalException(TerminalExceptionStatus.Timeout, TerminalStrings.ResponseTimeout);
							}
						}
						Thread.Sleep(0);
					}
					else
					{
						c = _bufferedChar;
						_bufferedChar = EndOfResponse;
						return (char)c;
					}
				}
			}
			finally
			{
				this.Unlock();
			}
		}

		/// <summary>
		/// Internal read used by command setup: only callers that already hold the lock use it, and
		/// escape sequences are kept so marker and echo matching see the raw text.
		/// </summary>
		private string Read(bool lines, params string[] questionPrompt)
		{
			string str = ReadInner(lines, false, questionPrompt);
			return Transform(str, lines, false);
		}

		private string ReadInner(bool lines, bool locking, params string[] questionPrompt)
		{
			if (_mode == ShellMode.Terminal)
			{
				if (_prompt == null) throw new InvalidOperationException(TerminalStrings.SpecifyPrompt);
			}
			if (locking) Lock();
			try
			{
				if ((_promptPosition == -3) || (_promptPosition == 0)) return null;
				QuestionPromptFinder finder = QuestionPromptFinder.Create(questionPrompt);
				_lastReceived = Environment.TickCount;
				int p = 0;
				while (true)
				{
					int i = Receive();

					if (i < 0 && _received.Length == 0) return null;
					bool prompt = FindPrompt(finder);
					// A question prompt counts only if no more data follows within FindPromptDelay
					// (100 ms); otherwise detection starts over.
					if (prompt && !_promptReal)
					{
						System.Threading.Thread.Sleep(FindPromptDelay);
						if (_channel.Poll() != 0)
						{
							_promptPosition = -2;
							continue;
						}
					}
					if (lines == false)
					{
						if (prompt) return Remove(_promptPosition);
					}
					else
					{
						// In line mode, p keeps the scan position between polls, so each char is
						// looked at once. A prompt at the head returns null to mark the end of the
						// response.
						if (prompt && (_promptPosition < p))
						{
							if (_promptPosition == 0) return null;
							return Remove(_promptPosition);
						}
						for (; p < _received.Length; p++)
						{
							if (p == _promptPosition)
							{
								if (p == 0) return null;
								return Remove(p);
							}
							if (_received[p] == '\n')
							{
								return Remove(p + 1);
							}
						}
						if (prompt && !_promptReal && (_promptPosition == _received.Length))
						{
							return Remove(_promptPosition);
						}
					}

					// Closed channel: whatever is left is returned as the final piece.
					if (i < 0)
					{
						return Remove(_received.Length);
					}
					if (i == 0)
					{
						if ((_timeout >= 0) && ((Environment.TickCount - _lastReceived) > _timeout))
						{
							throw new TerminalException(TerminalExceptionStatus.Timeout, TerminalStrings.ResponseTimeout);
						}
						Thread.Sleep(0);
					}
				}
			}
			finally
			{
				if (locking) Unlock();
			}
		}

		/// <summary>
		/// Reads all that is in the buffer (blocking to timeout). On timeout throws TimeoutException.
		/// </summary>
		public string ReadAll(params string[] questionPrompt)
		{
			string str = ReadInner(false, true, questionPrompt);
			return Transform(str, false);
		}

		/// <summary>
		/// Reads one line from the buffer including the line-ending character (blocking to timeout).
		/// On timeout throws TimeoutException. Replaces 0x0D 0x0A with 0x0A.
		/// </summary>
		public string ReadLine(params string[] questionPrompt)
		{
			string str = ReadInner(true, true, questionPrompt);
			return Transform(str, true);
		}

		/// <summary>
		/// Reads all that is in the buffer (blocking to timeout). On timeout throws TimeoutException.
		/// </summary>
		public string ReadAll()
		{
			string str = ReadInner(false, true, null);
			return Transform(str, false);
		}

		/// <summary>
		/// Reads one line from the buffer including the line-ending character (blocking to timeout).
		/// On timeout throws TimeoutException. Replaces 0x0D 0x0A with 0x0A.
		/// </summary>
		public string ReadLine()
		{
			string str = ReadInner(true, true, null);
			return Transform(str, true);
		}

		/// <summary>
		/// Sends a break (close and open) signal to the server.
		/// </summary>
		public void SendBreak(int breakLength)
		{
			_channel.SendBreak(breakLength);
		}

		/// <summary>
		/// Transforms the string. Should be used only in 'line-based methods'.
		/// </summary>
		/// <param name="value">Value to transform.</param>
		/// <param name="singleLine">
		/// If <c>true</c> removes only last occurence of new-line sequence (LF) from line.
		/// If <c>false</c> removes all occurences of carriage return sequence (CR) from line.
		/// </param>
		/// <returns>A transformed string value.</returns>
		private string Transform(string value, bool singleLine)
		{
			return Transform(value, singleLine, true);
		}

		private string Transform(string value, bool singleLine, bool stripEscapeSequencesAvailable)
		{
			if (value == null)
			{
				return null;
			}

			// Replaces all occurences of CRLF by LF
			value = value.Replace("\r\n", "\n");

			// Line reads drop one trailing LF; block reads drop trailing CRs. A null value (prompt
			// reached) is passed through unchanged.
			if (singleLine)
			{
				// Removes only LF from the end of string when singleLine
				if (value[value.Length - 1] == '\n') value = value.Substring(0, value.Length - 1);
			}
			else
			{
				// Removes all CRs from the end of string, e.g. when echo on
				value = value.TrimEnd('\r');
			}

			if (_stripEscapeSequences)
			{
				if (stripEscapeSequencesAvailable)
				{
					// Removes all escape sequences
					return _escapeSequenceDetector.StripEscapeSequences(value);
				}
			}
			return value;
		}

		private void Lock()
		{
			lock (_sync)
			{
				// Not a wait lock: a second concurrent operation throws at once instead of
				// blocking.
				if (_locked) throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.AnotherOperationPending);
				_locked = true;
			}
		}

		private void Unlock()
		{
			lock (_sync)
			{
				_locked = false;
			}
		}

		private static int ToInt32(string value)
		{
			int val;
			// NumberStyles.None accepts only digits, so a sign, spaces or overflow give 0.
			Int32.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out val);
			return val;
		}
	}
}
