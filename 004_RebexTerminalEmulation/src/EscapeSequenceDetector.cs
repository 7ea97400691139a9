using System;
using System.Text;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Tells, one character at a time, which characters belong to escape sequences:
	/// ESC sequences, CSI sequences (ESC [ or 0x9B) and OSC strings (ESC ] or 0x9D, ended by BEL or ST).
	/// </summary>
	internal class EscapeSequenceDetector
	{
		private enum State
		{
			None,
			Escape,
			Csi,
			Osc,
			OscEscape,
		}

		private State _state;
		private int _param;
		private bool _paramOther;
		private char _final;

		/// <summary>
		/// Forgets any sequence in progress.
		/// </summary>
		public void Reset()
		{
			_state = State.None;
			_final = '\0';
		}

		/// <summary>
		/// Feeds one character; returns <c>true</c> when it belongs to an escape sequence.
		/// </summary>
		public bool IsEscapeSequence(char c)
		{
			_final = '\0';
			switch (_state)
			{
				case State.None:
					if (c == '\x1B')
					{
						_state = State.Escape;
						return true;
					}
					if (c == '\x9B')
					{
						StartCsi();
						return true;
					}
					if (c == '\x9D')
					{
						_state = State.Osc;
						return true;
					}
					return false;

				case State.Escape:
					if (c == '[')
						StartCsi();
					else if (c == ']')
						_state = State.Osc;
					else if (c < ' ' || c > '/')
						_state = State.None; // final character (intermediates 0x20-0x2F keep the sequence open)
					return true;

				case State.Csi:
					if (c >= '0' && c <= '9')
					{
						if (_param < 10000)
							_param = _param * 10 + (c - '0');
					}
					else if (c >= '@' && c <= '~')
					{
						_state = State.None;
						_final = c;
					}
					else if (c >= ' ' && c <= '?')
					{
						// other parameter or intermediate characters: not a plain cursor move
						_paramOther = true;
					}
					else
					{
						// a control character cancels the sequence
						_state = State.None;
					}
					return true;

				case State.Osc:
					if (c == '\x07' || c == '\x9C')
						_state = State.None;
					else if (c == '\x1B')
						_state = State.OscEscape;
					return true;

				default:
					// ESC ends the string; ESC \ is the string terminator
					_state = State.None;
					return true;
			}
		}

		private void StartCsi()
		{
			_state = State.Csi;
			_param = 0;
			_paramOther = false;
		}

		private bool IsMove(char final)
		{
			return _final == final && !_paramOther;
		}

		private int MoveCount
		{
			get { return _param == 0 ? 1 : _param; }
		}

		/// <summary>True when the last character ended a CSI n A sequence.</summary>
		public bool IsCursorMoveUp
		{
			get { return IsMove('A'); }
		}

		/// <summary>True when the last character ended a CSI n C sequence.</summary>
		public bool IsCursorMoveForward
		{
			get { return IsMove('C'); }
		}

		/// <summary>True when the last character ended a CSI n D sequence.</summary>
		public bool IsCursorMoveBack
		{
			get { return IsMove('D'); }
		}

		/// <summary>Rows of the last CSI n A sequence.</summary>
		public int CursorMoveUp
		{
			get { return MoveCount; }
		}

		/// <summary>Columns of the last CSI n C sequence.</summary>
		public int CursorMoveForward
		{
			get { return MoveCount; }
		}

		/// <summary>Columns of the last CSI n D sequence.</summary>
		public int CursorMoveBack
		{
			get { return MoveCount; }
		}

		/// <summary>
		/// Returns <paramref name="value"/> without the characters that belong to escape sequences.
		/// </summary>
		public string StripEscapeSequences(string value)
		{
			StringBuilder sb = new StringBuilder(value.Length);
			for (int i = 0; i < value.Length; i++)
			{
				if (!IsEscapeSequence(value[i]))
					sb.Append(value[i]);
			}
			return sb.ToString();
		}
	}
}
