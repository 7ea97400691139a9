/*
 * Interprets received text onto a TerminalConsole. Every character first goes through one
 * EscapeSequenceDetector, whose state lasts across Write calls, so a sequence split between two
 * writes is still recognized. Characters outside sequences are handled as CR, LF, tab, BS, DEL,
 * SUB or printable. Print applies the wrap mode from the options and uses the console's
 * WrapPending flag for delayed auto wrap. Options are read on each character, so later changes to
 * the same options instance take effect at once.
 */
using System;
using System.Text;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Puts incoming data on the console as the options for incoming data say.
	/// </summary>
	internal class Processor
	{
		private readonly TerminalConsole _console;
		private readonly TerminalOptions _options;
		private readonly EscapeSequenceDetector _detector = new EscapeSequenceDetector();

		public Processor(TerminalConsole console, TerminalOptions options)
		{
			_console = console;
			_options = options;
		}

		/// <summary>
		/// Writes the data: printable characters at the cursor, CR, LF, tabs (to the next column that
		/// is a multiple of 8, or the last column), backspaces and cursor moves; other escape
		/// sequences and control characters are dropped.
		/// </summary>
		public void Write(StringBuilder data)
		{
			for (int i = 0; i < data.Length; i++)
			{
				char c = data[i];
				if (_detector.IsEscapeSequence(c))
				{
					// Moves are clamped to the screen: at row 2, ESC [ 5 A goes to row 0, and
					// forward moves stop at Width-1. Any other sequence character is simply
					// skipped.
					if (_detector.IsCursorMoveUp)
						MoveTo(_console.CursorLeft, Math.Max(0, _console.CursorTop - _detector.CursorMoveUp));
					else if (_detector.IsCursorMoveForward)
						MoveTo(Math.Min(_console.Width - 1, _console.CursorLeft + _detector.CursorMoveForward), _console.CursorTop);
					else if (_detector.IsCursorMoveBack)
						MoveTo(Math.Max(0, _console.CursorLeft - _detector.CursorMoveBack), _console.CursorTop);
					continue;
				}

				switch (c)
				{
					case '\r':
						MoveTo(0, _console.CursorTop);
						break;
					case '\n':
						if (_options.ImplicitCarriageReturnInLinefeed)
							MoveTo(0, _console.CursorTop);
						_console.LineFeed();
						break;
					case '\t':
						// Example: column 3 gives (3/8+1)*8 = 8; column 77 on an 80-column screen
						// gives 80, clamped to 79.
						MoveTo(Math.Min(_console.Width - 1, (_console.CursorLeft / 8 + 1) * 8), _console.CursorTop);
						break;
					case '\b':
						Backspace();
						break;
					case '\x7F':
						Backspace();
						// Put writes the cell without advancing, so DEL blanks the cell it has
						// just backed onto.
						if (!_options.ForceNondestructiveBackspace)
							Put(' ');
						break;
					case '\x1A':
						if (!_options.IgnoreSubstituteCharacter)
							Print('?');
						break;
					default:
						// This drops C0 controls below space and the C1 range 0x80–0x9F;
						// everything else is printed.
						if (c >= ' ' && (c < '\x80' || c > '\x9F'))
							Print(c);
						break;
				}
			}
		}

		private void MoveTo(int column, int row)
		{
			_console.SetCursorPosition(column, row);
		}

		private void Backspace()
		{
			int left = _console.CursorLeft;
			int top = _console.CursorTop;
			if (left > 0)
				MoveTo(left - 1, top);
			else if (_options.IsBackspaceWrap && top > 0)
				MoveTo(_console.Width - 1, top - 1);
			else
				MoveTo(left, top);
		}

		private void Put(char c)
		{
			// Cells are stored row by row, hence the index row*Width+column.
			_console.Cells[_console.CursorTop * _console.Width + _console.CursorLeft].Character = c;
		}

		private void Print(char c)
		{
			// A character was written to the last column earlier in auto wrap mode; the wrap
			// happens now, before the next character.
			if (_console.WrapPending)
			{
				MoveTo(0, _console.CursorTop);
				_console.LineFeed();
			}

			Put(c);

			if (_console.CursorLeft < _console.Width - 1)
			{
				MoveTo(_console.CursorLeft + 1, _console.CursorTop);
			}
			else if (_options.IsDosWrap)
			{
				MoveTo(0, _console.CursorTop);
				_console.LineFeed();
			}
			else if (_options.IsAutoWrap)
			{
				_console.WrapPending = true;
			}
		}
	}
}
