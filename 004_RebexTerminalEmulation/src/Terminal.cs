using System;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// A terminal: owns its <see cref="TerminalOptions"/> and gives its <see cref="TerminalScreen"/>.
	/// </summary>
	public class Terminal
	{
		private readonly TerminalOptions _options;
		private readonly TerminalScreen _screen;

		/// <summary>
		/// Initializes a new terminal with the given options and screen size.
		/// </summary>
		/// <param name="options">The options; an instance that another terminal already owns is copied.</param>
		/// <param name="columns">Number of columns of the screen.</param>
		/// <param name="rows">Number of rows of the screen.</param>
		public Terminal(TerminalOptions options, int columns, int rows)
		{
			_options = options.CloneIfNeededAndMarkAsOwned();
			TerminalConsole console = new TerminalConsole(columns, rows);
			Processor processor = new Processor(console, _options);
			_screen = new TerminalScreen(console, processor);
		}

		/// <summary>
		/// Gets the screen of the terminal.
		/// </summary>
		public TerminalScreen Screen
		{
			get { return _screen; }
		}
	}
}
