/*
 * Check TerminalScreen on a 10 by 3 Terminal whose options each test may set through a callback.
 * Written text is read back as rows with trailing spaces trimmed, along with the cursor, to cover
 * wrap modes, control characters, escape sequences, cells, regions, clearing and range errors.
 */
using System;
using Xunit;

namespace Rebex.TerminalEmulation.Tests
{
	public class TerminalScreenTests
	{
		private static TerminalScreen NewScreen(Action<TerminalOptions> setup)
		{
			TerminalOptions options = new TerminalOptions();
			if (setup != null) setup(options);
			return new Terminal(options, 10, 3).Screen;
		}

		private static string[] Rows(TerminalScreen screen)
		{
			string[] rows = screen.GetRegionText(0, 0, screen.Columns, screen.Rows);
			// Trimming lets expected rows omit the blank padding that GetRegionText keeps, as "ef
			// " further down shows.
			for (int i = 0; i < rows.Length; i++) rows[i] = rows[i].TrimEnd();
			return rows;
		}

		private static string[] Written(Action<TerminalOptions> setup, string data)
		{
			TerminalScreen screen = NewScreen(setup);
			screen.Write(data);
			return Rows(screen);
		}

		[Fact]
		public void Write_PutsTextOnScreen()
		{
			TerminalScreen screen = NewScreen(null);
			screen.WriteLine("ab");
			screen.Write("cd");
			Assert.Equal(new[] { "ab", "cd", "" }, Rows(screen));
			Assert.Equal(2, screen.CursorLeft);
			Assert.Equal(1, screen.CursorTop);
		}

		[Theory]
		[InlineData(AutoWrapMode.On, 9, 0, "0123456789", "A")]
		[InlineData(AutoWrapMode.Off, 9, 0, "012345678A", "")]
		[InlineData(AutoWrapMode.Dos, 0, 1, "0123456789", "A")]
		public void Write_WrapModes(AutoWrapMode mode, int left, int top, string row0, string row1)
		{
			// After ten characters, On and Off keep the cursor on column 9 while Dos moves it to
			// row 1; the next "A" then wraps under On, but under Off it overwrites the last cell.
			TerminalScreen screen = NewScreen(o => o.AutoWrapMode = mode);
			screen.Write("0123456789");
			Assert.Equal(left, screen.CursorLeft);
			Assert.Equal(top, screen.CursorTop);
			screen.Write("A");
			Assert.Equal(new[] { row0, row1, "" }, Rows(screen));
		}

		[Fact]
		public void Write_ControlCharactersAndOptions()
		{
			Assert.Equal(new[] { "aXc", "", "" }, Written(null, "abc\b\bX"));
			// Four lines on three rows scroll, so "1" leaves the screen.
			Assert.Equal(new[] { "2", "3", "4" }, Written(null, "1\r\n2\r\n3\r\n4"));
			// a pending wrap ends at CR, so CR LF after the last column gives no empty line
			Assert.Equal(new[] { "0123456789", "B", "" }, Written(null, "0123456789\r\nB"));

			// a tab moves to the next multiple of 8, or the last column, over the cells and without wrapping
			Assert.Equal(new[] { "a       bc", "", "" }, Written(null, "a\tb\tc"));
			// CR returns to column 0 and the tab goes to column 8, so X replaces i.
			Assert.Equal(new[] { "abcdefghXj", "", "" }, Written(null, "abcdefghij\r\tX"));

			// A bare LF keeps the column, so cd starts at column 2 unless
			// ImplicitCarriageReturnInLinefeed is set.
			Assert.Equal(new[] { "ab", "  cd", "" }, Written(null, "ab\ncd"));
			Assert.Equal(new[] { "ab", "cd", "" }, Written(o => o.ImplicitCarriageReturnInLinefeed = true, "ab\ncd"));

			// By default a backspace at column 0 goes back to column 9 of the row above; with
			// BackspaceWrapMode Off it stays at column 0.
			Assert.Equal(new[] { "ab       X", "", "" }, Written(null, "ab\r\n\bX"));
			Assert.Equal(new[] { "ab", "X", "" }, Written(o => o.BackspaceWrapMode = AutoWrapMode.Off, "ab\r\n\bX"));

			Assert.Equal(new[] { "ab", "", "" }, Written(null, "abc\x7f"));
			Assert.Equal(new[] { "abc", "", "" }, Written(o => o.ForceNondestructiveBackspace = true, "abc\x7f"));

			// The string is split because \x takes up to four hex digits, so "\x1ab" would be a
			// single character.
			Assert.Equal(new[] { "a?b", "", "" }, Written(null, "a\x1a" + "b"));
			Assert.Equal(new[] { "ab", "", "" }, Written(o => o.IgnoreSubstituteCharacter = true, "a\x1a" + "b"));
		}

		[Fact]
		public void Write_EscapeSequences()
		{
			// From column 6, three steps left land on d; 99 steps left stop at column 0.
			Assert.Equal(new[] { "abcxef", "", "" }, Written(null, "abcdef\x1b[3Dx"));
			Assert.Equal(new[] { "xbc", "", "" }, Written(null, "abc\x1b[99Dx"));
			Assert.Equal(new[] { "a  b", "", "" }, Written(null, "a\x1b[2Cb"));
			Assert.Equal(new[] { "ac", "b", "" }, Written(null, "a\r\nb\x1b[Ac"));
			// The SGR colours, the title sequence ended by BEL and ESC ( B leave no visible text.
			Assert.Equal(new[] { "red z", "", "" }, Written(null, "\x1b[1;31mred\x1b[0m \x1b]0;title\x07z\x1b(B"));
		}

		[Fact]
		public void CellsRegionsAndCursor()
		{
			TerminalScreen screen = NewScreen(null);
			screen.Write("abc\r\ndef");
			TerminalCell cell = new TerminalCell();
			cell.Character = 'Q';
			screen.SetCell(9, 2, cell);
			// Changing the local cell after SetCell does not alter the stored one, and an ESC
			// character is expected to read back as a space.
			cell.Character = '\x1b';
			screen.SetCell(0, 0, cell);
			Assert.Equal('Q', screen.GetCell(9, 2).Character);
			Assert.Equal(' ', screen.GetCell(0, 0).Character);

			TerminalScreenRegion region = screen.GetRegion(1, 0, 2, 2);
			Assert.Equal("bcef", new string(Array.ConvertAll(region.Cells, c => c.Character)));
			Assert.Equal(new[] { "ef ", "   " }, screen.GetRegionText(1, 1, 3, 2));
			Assert.Empty(screen.GetRegionText(9, 2, 1, 0));

			screen.SetCursorPosition(3, 2);
			screen.Write("z");
			Assert.Equal('z', screen.GetCell(3, 2).Character);

			screen.Clear();
			Assert.Equal(new[] { "", "", "" }, Rows(screen));
			Assert.Equal(0, screen.CursorLeft + screen.CursorTop);
		}

		[Fact]
		public void RangeErrors()
		{
			TerminalScreen screen = NewScreen(null);
			Assert.Equal("column", Assert.Throws<ArgumentOutOfRangeException>(() => screen.GetCell(10, 0)).ParamName);
			Assert.Equal("row", Assert.Throws<ArgumentOutOfRangeException>(() => screen.SetCursorPosition(0, -1)).ParamName);
			Assert.Equal("row", Assert.Throws<ArgumentOutOfRangeException>(() => screen.SetCell(0, 3, new TerminalCell())).ParamName);
			Assert.Equal("column", Assert.Throws<ArgumentOutOfRangeException>(() => screen.GetRegion(10, 0, 0, 0)).ParamName);
			// A start of 8 plus a width of 3 goes past the 10 columns, so width is the parameter
			// named.
			Assert.Equal("width", Assert.Throws<ArgumentOutOfRangeException>(() => screen.GetRegion(8, 0, 3, 1)).ParamName);
			Assert.Equal("width", Assert.Throws<ArgumentOutOfRangeException>(() => screen.GetRegionText(0, 0, -1, 1)).ParamName);
			Assert.Equal("height", Assert.Throws<ArgumentOutOfRangeException>(() => screen.GetRegionText(0, 2, 1, 2)).ParamName);
			Assert.Throws<ArgumentNullException>(() => screen.Write("{0}", null));
		}
	}
}
