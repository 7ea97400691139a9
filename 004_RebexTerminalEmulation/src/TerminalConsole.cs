using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// The character buffer of the terminal screen and its cursor.
	/// </summary>
	internal class TerminalConsole
	{
		private readonly int _width;
		private readonly int _height;
		private readonly TerminalCell[] _cells;
		private int _cursorLeft;
		private int _cursorTop;

		/// <summary>
		/// Set when a character was written to the last column in auto wrap mode: the next
		/// printable character goes to the next line first. Moving the cursor clears it.
		/// </summary>
		internal bool WrapPending;

		public TerminalConsole(int width, int height)
		{
			_width = width;
			_height = height;
			_cells = new TerminalCell[width * height];
			Clear(false);
		}

		public int Width
		{
			get { return _width; }
		}

		public int Height
		{
			get { return _height; }
		}

		/// <summary>
		/// Gets the cells, row by row.
		/// </summary>
		public TerminalCell[] Cells
		{
			get { return _cells; }
		}

		public int CursorLeft
		{
			get { return _cursorLeft; }
		}

		public int CursorTop
		{
			get { return _cursorTop; }
		}

		public void SetCursorPosition(int column, int row)
		{
			_cursorLeft = column;
			_cursorTop = row;
			WrapPending = false;
		}

		/// <summary>
		/// Blanks the screen and moves the cursor home. No scrollback is kept, so
		/// <paramref name="clearHistory"/> changes nothing.
		/// </summary>
		public void Clear(bool clearHistory)
		{
			ClearCells(0, _cells.Length);
			SetCursorPosition(0, 0);
		}

		/// <summary>
		/// Moves the cursor one row down, scrolling the screen up at the bottom.
		/// </summary>
		internal void LineFeed()
		{
			if (_cursorTop < _height - 1)
			{
				_cursorTop++;
			}
			else
			{
				Array.Copy(_cells, _width, _cells, 0, _width * (_height - 1));
				ClearCells(_width * (_height - 1), _width);
			}
			WrapPending = false;
		}

		private void ClearCells(int index, int count)
		{
			TerminalCell blank = new TerminalCell();
			blank.Character = ' ';
			for (int i = index; i < index + count; i++)
			{
				_cells[i] = blank;
			}
		}
	}
}
