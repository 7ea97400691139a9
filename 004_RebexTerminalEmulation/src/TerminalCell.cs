using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Represents one character cell of the terminal screen.
	/// </summary>
	public struct TerminalCell
	{
		private char _character;

		/// <summary>
		/// Gets or sets the character of the cell.
		/// </summary>
		public char Character
		{
			get { return _character; }
			set { _character = value; }
		}
	}

	/// <summary>
	/// Represents a rectangular region of the terminal screen.
	/// </summary>
	public class TerminalScreenRegion
	{
		private readonly TerminalCell[] _cells;

		internal TerminalScreenRegion(int width, int height)
		{
			_cells = new TerminalCell[width * height];
		}

		/// <summary>
		/// Gets the cells of the region, row by row.
		/// </summary>
		public TerminalCell[] Cells
		{
			get { return _cells; }
		}
	}
}
