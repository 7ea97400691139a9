/*
 * xUnit tests of TerminalPalette and TerminalOptions through their public members. They check that
 * the built-in palettes are read-only, that a new palette can be edited and starts with Ansi's
 * colors, and that indexes are range-checked. They also check option defaults, that Clone copies
 * settings, that a second Terminal built from the same options gets its own copy, and the argument
 * checks of the options.
 */
using System;
using System.Drawing;
using System.Text;
using Xunit;

namespace Rebex.TerminalEmulation.Tests
{
	public class PaletteAndOptionsTests
	{
		[Fact]
		public void Palette_ReadOnlyAndEditable()
		{
			// Colors are compared by ToArgb because Color equality also compares how the color was
			// named, not just its value.
			Assert.Equal(Color.FromArgb(0xBB, 0, 0).ToArgb(), TerminalPalette.Ansi.GetColor(1).ToArgb());
			foreach (TerminalPalette readOnly in new[] { TerminalPalette.Ansi, TerminalPalette.Dos, TerminalPalette.Sco })
			{
				// Index 255 exists in each built-in palette and is fully opaque.
				Assert.Equal(255, readOnly[255].A);
				// Writing to a built-in palette fails with a TerminalException of status
				// OperationFailure rather than an argument exception.
				TerminalException ex = Assert.Throws<TerminalException>(() => readOnly.SetColor(1, Color.Red));
				Assert.Equal(TerminalExceptionStatus.OperationFailure, ex.Status);
			}

			TerminalPalette palette = new TerminalPalette();
			palette.SetColor(1, Color.Red);
			Assert.Equal(Color.Red.ToArgb(), palette.GetColor(1).ToArgb());
			// Editing a new palette leaves Ansi and later new palettes unchanged.
			Assert.Equal(0xBB, TerminalPalette.Ansi.GetColor(1).R);
			Assert.Equal(0xBB, new TerminalPalette().GetColor(1).R);

			Assert.Throws<ArgumentOutOfRangeException>(() => palette.GetColor(256));
			Assert.Throws<ArgumentOutOfRangeException>(() => palette.SetColor(-1, Color.Red));
			// An out-of-range index on a read-only palette still gives
			// ArgumentOutOfRangeException, not the read-only TerminalException.
			Assert.Throws<ArgumentOutOfRangeException>(() => TerminalPalette.Dos.SetColor(256, Color.Red));
		}

		[Fact]
		public void Options_DefaultsAndClone()
		{
			TerminalOptions options = new TerminalOptions();
			Assert.Equal("xterm", options.TerminalName);
			Assert.Equal("iso-8859-1", options.Encoding.WebName);
			Assert.Equal(AutoWrapMode.On, options.AutoWrapMode);
			Assert.Equal(NewLineSequence.CR, options.NewLineSequence);
			Assert.Equal(ColorScheme.Color, options.ColorScheme);
			Assert.Equal(7, options.GetColorIndex(SchemeColorName.Fore));

			options.TerminalName = "vt100";
			options.Encoding = Encoding.UTF8;
			options.AutoWrapMode = AutoWrapMode.Off;
			options.SetColorIndex(SchemeColorName.Bold, 12);
			TerminalOptions clone = options.Clone();
			Assert.NotSame(options, clone);
			Assert.Equal("vt100", clone.TerminalName);
			// Clone keeps the very same Encoding instance.
			Assert.Same(Encoding.UTF8, clone.Encoding);
			Assert.Equal(AutoWrapMode.Off, clone.AutoWrapMode);
			Assert.Equal(12, clone.GetColorIndex(SchemeColorName.Bold));
		}

		[Fact]
		public void Options_SecondTerminalGetsItsOwnCopy()
		{
			TerminalOptions options = new TerminalOptions();
			options.AutoWrapMode = AutoWrapMode.Off;
			// The first terminal takes the instance itself and the second gets a copy. Switching
			// to Dos afterwards therefore reaches only the first: "abcde" fills its 5 columns and
			// moves it to row 1, while the second, still Off, stays on row 0.
			TerminalScreen first = new Terminal(options, 5, 2).Screen;
			TerminalScreen second = new Terminal(options, 5, 2).Screen;
			options.AutoWrapMode = AutoWrapMode.Dos;
			first.Write("abcde");
			second.Write("abcde");
			Assert.Equal(1, first.CursorTop);
			Assert.Equal(0, second.CursorTop);
		}

		[Fact]
		public void Options_Checks()
		{
			TerminalOptions options = new TerminalOptions();
			options.Encoding = Encoding.GetEncoding("windows-1252");
			options.Encoding = new UTF8Encoding(false, true);
			// UTF-16 is rejected with ArgumentException, while windows-1252 and a throwing UTF-8
			// encoder are accepted.
			Assert.Throws<ArgumentException>(() => options.Encoding = Encoding.Unicode);
			Assert.Throws<ArgumentNullException>(() => options.Encoding = null);
			Assert.Throws<ArgumentNullException>(() => options.TerminalName = null);

			// The unnamed value 6 is accepted and returns 9, while 7 is out of range.
			Assert.Equal(9, options.GetColorIndex((SchemeColorName)6));
			Assert.Equal("color", Assert.Throws<ArgumentOutOfRangeException>(() => options.GetColorIndex((SchemeColorName)7)).ParamName);
			Assert.Equal("color", Assert.Throws<ArgumentOutOfRangeException>(() => options.SetColorIndex((SchemeColorName)(-1), 0)).ParamName);
			// Palette index 16 is rejected for a scheme color, while 12 was accepted earlier.
			Assert.Equal("paletteIndex", Assert.Throws<ArgumentOutOfRangeException>(() => options.SetColorIndex(SchemeColorName.Back, 16)).ParamName);
		}
	}
}
