using System;

namespace Rebex.TerminalEmulation
{
	// The zero value of each option enum is the default that TerminalOptions declares for it,
	// since its constructor leaves those fields as they are.

	/// <summary>Terminal type.</summary>
	public enum TerminalType
	{
		/// <summary>ANSI terminal.</summary>
		Ansi = 0,
	}

	/// <summary>Behavior of a character received at the last column (or of backspace at the first).</summary>
	public enum AutoWrapMode
	{
		/// <summary>The character after the last column goes to the start of the next line.</summary>
		On = 0,
		/// <summary>Characters keep overwriting the last column.</summary>
		Off = 1,
		/// <summary>The cursor goes to the next line as soon as the last column is written.</summary>
		Dos = 2,
	}

	/// <summary>New line sequence for outgoing data.</summary>
	public enum NewLineSequence
	{
		/// <summary>CR.</summary>
		CR = 0,
		/// <summary>CR+LF.</summary>
		CRLF = 1,
	}

	/// <summary>Backspace key sequence for outgoing data.</summary>
	public enum BackspaceSequence
	{
		/// <summary>Backspace (08).</summary>
		Backspace = 0,
	}

	/// <summary>Cursor key mode.</summary>
	public enum CursorKeyMode
	{
		/// <summary>Normal mode.</summary>
		Normal = 0,
		/// <summary>Application mode.</summary>
		Application = 1,
	}

	/// <summary>Behavior of Home and End keys.</summary>
	public enum HomeEndKeysMode
	{
		/// <summary>Determined by <see cref="FunctionKeysMode"/>.</summary>
		Standard = 0,
		/// <summary>rxvt sequences.</summary>
		Rxvt = 1,
	}

	/// <summary>Behavior of function keys.</summary>
	public enum FunctionKeysMode
	{
		/// <summary>Common extended sequences.</summary>
		CommonExtended = 0,
		/// <summary>VT52 sequences.</summary>
		VT52 = 1,
	}

	/// <summary>Color scheme.</summary>
	public enum ColorScheme
	{
		/// <summary>Colors as received.</summary>
		Color = 0,
		/// <summary>Colors chosen by <see cref="TerminalOptions.SetColorIndex"/>.</summary>
		Custom = 1,
	}

	/// <summary>Colors of the custom scheme.</summary>
	public enum SchemeColorName
	{
		/// <summary>Background.</summary>
		Back = 0,
		/// <summary>Foreground.</summary>
		Fore = 1,
		/// <summary>Italic text.</summary>
		Italic = 2,
		/// <summary>Single underlined text.</summary>
		Underline1 = 3,
		/// <summary>Double underlined text.</summary>
		Underline2 = 4,
		/// <summary>Bold text.</summary>
		Bold = 5,
	}

	/// <summary>Underline of a console cell.</summary>
	public enum ConsoleUnderline
	{
		/// <summary>Not underlined.</summary>
		None = 0,
		/// <summary>Single underline.</summary>
		Single = 1,
		/// <summary>Double underline.</summary>
		Double = 2,
	}

	/// <summary>Current terminal modes.</summary>
	[Flags]
	internal enum TerminalMode
	{
		None = 0,
		AutoWrap = 1,
		DosWrap = 2,
		CursorKeyApplication = 4,
		VT52 = 8,
	}

	/// <summary>Mode of a <see cref="Shell"/>.</summary>
	public enum ShellMode
	{
		/// <summary>Terminal mode: a read ends at the <see cref="Shell.Prompt"/>.</summary>
		Terminal = 0,
		/// <summary>A detected Unix or DOS-like shell: a read ends at the marker echoed after each command.</summary>
		WellKnownShell = 1,
		/// <summary>Remote execute: a read ends when the channel closes.</summary>
		Unknown = 2,
	}
}
