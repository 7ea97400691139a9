using System;
using System.Text;
using System.Globalization;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	///	Represents a virtual buffer of the rendering area of the terminal emulator control.
	///	It's acquired by reference from
	///	<see cref="Terminal"/> through the <see cref="Rebex.TerminalEmulation.Terminal.Screen"/> property.
	/// </summary>
	/// <seealso cref="Terminal"/>
	public class TerminalScreen
	{
		private readonly TerminalConsole _console;
		private readonly Processor _processor;

		internal TerminalScreen(TerminalConsole console, Processor processor)
		{
			this._console = console;
			this._processor = processor;
		}

		#region Public properties

		/// <summary>
		/// Gets an integer representing the number of columns on the terminal.
		/// </summary>
		/// <value>
		/// The number of columns on the terminal.
		/// </value>
		public int Columns
		{
			get
			{
				return _console.Width;
			}
		}

		/// <summary>
		/// Gets an integer representing the number of terminal rows.
		/// </summary>
		/// <value>
		/// The number of terminal rows.
		/// </value>
		public int Rows
		{
			get
			{
				return _console.Height;
			}
		}

		/// <summary>
		/// Gets an integer representing the cursor position as a column from the beginning of the line.
		/// </summary>
		/// <value>
		/// Returns an integer representing the cursor position as a column from the beginning
		/// of the line.
		/// </value>
		public int CursorLeft
		{
			get
			{
				return this._console.CursorLeft;
			}
		}

		/// <summary>
		/// Gets an integer representing the cursor position as a number of lines from the beginning of the terminal.
		/// </summary>
		/// <value>
		/// Returns an integer representing the cursor position as a number of lines from the beginning
		/// of the terminal.
		/// </value>
		public int CursorTop
		{
			get
			{
				return this._console.CursorTop;
			}
		}

		#endregion

		#region Check* methods

		/// <summary>
		/// Returns the width it checked against, so callers compute the cell offset from the same
		/// width value they validated with. Cells is row-major: with a width of 80, column 5 and
		/// row 2 map to index 2*80+5 = 165.
		/// </summary>
		private int CheckCoords(int column, int row)
		{
			int width = this._console.Width;
			int height = this._console.Height;

			if (column < 0 || column >= width)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("column", column, "Argument is out of range of valid values.");
			}
			if (row < 0 || row >= height)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("row", row, "Argument is out of range of valid values.");
			}

			return width;
		}

		/// <summary>
		/// The origin must lie on the screen even when width or height is 0. That means an empty
		/// region is still rejected if column equals the screen width. The region may end exactly
		/// at the border: column+width == screenWidth is allowed.
		/// </summary>
		private int CheckRegion(int column, int row, int width, int height)
		{
			int screenWidth = CheckCoords(column, row);

			if (width < 0)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("width", width, "Argument is out of range of valid values.");
			}
			if (height < 0)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("height", height, "Argument is out of range of valid values.");
			}
			if (column + width > screenWidth)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("width", width, "Sum of the column and width refers beyond the screen border.");
			}
			// Height is read again here, not taken from CheckCoords, which returns only the width.
			if (row + height > this._console.Height)
			{
				throw Rebex.Net.Messages.CreateArgumentOutOfRangeException("height", height, "Sum of the row and height refers beyond the screen border.");
			}

			return screenWidth;
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Clears the screen.
		/// </summary>
		/// <overloads>
		/// Clears the screen.
		/// </overloads>
		public void Clear()
		{
			this._console.Clear(false);
		}

		/// <summary>
		/// Clears the screen and optionally the scrollback buffer.
		/// </summary>
		/// <param name="clearHistory"><c>true</c> to clear
		///  <see cref="TerminalHistory"/> as well, <c>false</c> otherwise.</param>
		public void Clear(bool clearHistory)
		{
			this._console.Clear(clearHistory);
		}

		/// <summary>
		/// Sets the cursor position.
		/// </summary>
		/// <param name="column">The column position of the cursor.</param>
		/// <param name="row">The row position of the cursor.</param>
		/// <exception cref="T:System.ArgumentOutOfRangeException">
		///  <para><c>column</c> is outside of the range of valid column values.</para>
		///  <para>--OR--</para>
		///  <para><c>row</c> is outside of the range of valid row values.</para>
		/// </exception>
		public void SetCursorPosition(int column, int row)
		{
			CheckCoords(column, row);
			this._console.SetCursorPosition(column, row);
		}

		/// <summary>
		/// Returns the character and attributes at the specified position.
		/// </summary>
		/// <param name="column">A zero-based column position (the left-most column is 0).</param>
		/// <param name="row">A zero-based row position (the top-most row is 0).</param>
		/// <returns>Character and attributes at the specified position</returns>
		/// <exception cref="T:System.ArgumentOutOfRangeException">
		///  <para><c>column</c> is outside of the range of valid column values.</para>
		///  <para>--OR--</para>
		///  <para><c>row</c> is outside of the range of valid row values.</para>
		/// </exception>
		public TerminalCell GetCell(int column, int row)
		{
			int width = CheckCoords(column, row);
			return this._console.Cells[row * width + column];
		}

		/// <summary>
		/// Returns the characters and attributes at a specified region of the screen.
		/// </summary>
		/// <param name="column">A zero-based column offset specifying the left-most region column (the left-most
		/// column is 0).</param>
		/// <param name="row">A zero-based column offset specifying the top-most region row (the top-most row is 0).</param>
		/// <param name="width">Specifies the width of the region, in columns.</param>
		/// <param name="height">Specifies the height of the region, in rows.</param>
		/// <returns>Characters and attributes at the section of the screen</returns>
		/// <exception cref="T:System.ArgumentOutOfRangeException">
		///  <para><c>column</c> is outside of the range of valid column values.</para>
		///  <para>--OR--</para>
		///  <para><c>row</c> is outside of the range of valid row values.</para>
		/// </exception>
		public TerminalScreenRegion GetRegion(int column, int row, int width, int height)
		{
			int screenWidth = CheckRegion(column, row, width, height);
			TerminalScreenRegion region = new TerminalScreenRegion(width, height);
			for (int j = 0; j < height; j++)
			{
				// Rows are copied one at a time because a region row is contiguous in Cells but
				// consecutive rows are screenWidth apart there. In the region they are packed
				// width apart instead. A width of 0 copies nothing.
				Array.Copy(_console.Cells, (row + j) * screenWidth + column, region.Cells, j * width, width);
			}
			return region;
		}

		/// <summary>
		/// Returns the characters (without attributes) at a specified region of the screen as a rectangular
		/// array of strings.
		/// </summary>
		/// <param name="column">A zero-based column offset specifying the left-most region column (the left-most
		/// column is 0).</param>
		/// <param name="row">A zero-based column offset specifying the top-most region row (the top-most row is 0).</param>
		/// <param name="width">Specifies the width of the region, in columns.</param>
		/// <param name="height">Specifies the height of the region, in rows.</param>
		/// <returns>Array of strings representing characters at the section of the screen</returns>
		/// <exception cref="T:System.ArgumentOutOfRangeException">
		///  <para><c>column</c> is outside of the range of valid column values.</para>
		///  <para>--OR--</para>
		///  <para><c>row</c> is outside of the range of valid row values.</para>
		/// </exception>
		public string[] GetRegionText(int column, int row, int width, int height)
		{
			int screenWidth = CheckRegion(column, row, width, height);

			StringBuilder b = new StringBuilder();
			String[] textLines = new string[height];
			for (int j = row; j < row + height; j++)
			{
				// Resetting the length reuses one builder for every row instead of allocating a
				// new one per row.
				b.Length = 0;
				for (int i = column; i < column + width; i++)
				{
					b.Append(_console.Cells[j * screenWidth + i].Character);
				}
				// Rows are stored relative to the region, so textLines[0] is screen row 'row'. A
				// width of 0 yields empty strings, and a height of 0 yields an empty array.
				textLines[j - row] = b.ToString();
			}
			return textLines;
		}

		/// <summary>
		/// Sets the character and its attributes at the specified location on the canvas.
		/// </summary>
		/// <param name="column">The column index specifying the location where <c>cell</c> data
		/// is to be written.</param>
		/// <param name="row">The row index specifying the location where <c>cell</c> data is
		/// to be written.</param>
		/// <param name="cell"><see cref="TerminalCell"/> structure with data to be written to
		/// the screen.</param>
		/// <exception cref="T:System.ArgumentOutOfRangeException">
		///  <para><c>column</c> is outside of the range of valid column values.</para>
		///  <para>--OR--</para>
		///  <para><c>row</c> is outside of the range of valid row values.</para>
		/// </exception>
		public void SetCell(int column, int row, TerminalCell cell)
		{
			int width = CheckCoords(column, row);

			char ch = cell.Character;

			// replace control characters with a space
			if (ch < ' ' || ch == '\x07f'
				|| ch >= '\x84' && ch <= '\x097'
				|| ch >= '\x09b' && ch <= '\x09f')
			{
				cell.Character = ' ';
			}

			// This writes directly into the cell buffer and bypasses the processor, so no escape
			// sequences are interpreted and the cursor does not move.
			this._console.Cells[row * width + column] = cell;
		}

		/// <summary>
		/// Writes the specified string followed by a line terminator to the terminal.
		/// </summary>
		/// <param name="value">The value to write. </param>
		public void WriteLine(string value)
		{
			StringBuilder b = new StringBuilder();
			// A null value still produces a line terminator, because only the text is skipped.
			if (value != null)
			{
				b.Append(value);
			}

			// CR followed by LF returns to column 0 and moves down one line. Sending only LF would
			// keep the current column.
			b.Append("\r\n");

			this._processor.Write(b);
		}

		/// <summary>
		/// Writes the specified string to the current stream.
		/// </summary>
		/// <param name="value">The string to write.</param>
		public void Write(string value)
		{
			// A null value writes nothing at all, unlike WriteLine(string), which still writes the
			// terminator.
			if (value == null)
			{
				return;
			}

			StringBuilder b = new StringBuilder(value);

			this._processor.Write(b);
		}

		/// <summary>
		/// Writes the text representation of the specified array of objects to the current stream, using the given
		/// format information.
		/// </summary>
		/// <param name="format">A format string.</param>
		/// <param name="args">An array of objects to write using <c>format</c>.</param>
		/// <exception cref="T:System.ArgumentNullException"><c>format</c> or <c>args</c> is <c>null</c>.</exception>
		public void Write(string format, params object[] args)
		{
			if (format == null)
			{
				throw new ArgumentNullException("format");
			}
			if (args == null)
			{
				throw new ArgumentNullException("args");
			}

			// Formatting uses the current culture, so numbers and dates in args depend on the
			// calling thread's culture.
			Write(string.Format(CultureInfo.CurrentCulture, format, args));
		}

		/// <summary>
		/// Writes the specified array of objects, followed by a line terminator to the terminal, using the specified
		/// format information.
		/// </summary>
		/// <param name="format">A format string.</param>
		/// <param name="args">An array of objects to write using <c>format</c>.</param>
		/// <exception cref="T:System.ArgumentNullException"><c>format</c> or <c>args</c> is <c>null</c>.</exception>
		public void WriteLine(string format, params object[] args)
		{
			if (format == null)
			{
				throw new ArgumentNullException("format");
			}
			if (args == null)
			{
				throw new ArgumentNullException("args");
			}

			WriteLine(string.Format(CultureInfo.CurrentCulture, format, args));
		}

		/// <summary>
		/// Writes the specified object to the terminal.
		/// </summary>
		/// <param name="value">The value to write, or <c>null</c>. </param>
		public void Write(object value)
		{
			if (value != null)
			{
				Write(value.ToString());
			}
		}

		/// <summary>
		/// Writes the specified object, followed by a line terminator to the terminal.
		/// </summary>
		/// <param name="value">The value to write, or <c>null</c>. </param>
		public void WriteLine(object value)
		{
			if (value == null)
			{
				// A null object ends up as an empty line, the same as WriteLine(string) with null.
				this.WriteLine();
				return;
			}

			WriteLine(value.ToString());
		}

		/// <summary>
		/// Writes a line terminator to the terminal.
		/// </summary>
		public void WriteLine()
		{
			this.WriteLine("");
		}
		#endregion
	}
}
