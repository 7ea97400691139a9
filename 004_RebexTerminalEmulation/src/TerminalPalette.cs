using System;
using System.Drawing;
using System.Globalization;
using Rebex.Net;

namespace Rebex.TerminalEmulation
{

	/// <summary>
	/// Represents an integrated color palette of the terminal with 256 colors.
	/// </summary>
	public sealed class TerminalPalette
	{
		/// <summary>
		/// For the shared read-only instances this field points straight at a static table.
		/// Writable instances get their own copy, so writing through this field must stay behind
		/// the read-only check in SetColor.
		/// </summary>
		private uint[] _palette;
		private bool _readOnly;

		/// <summary>
		/// Each table holds 256 entries in 0xAARRGGBB order, as Color.FromArgb reads them: indices
		/// 0-7 are the normal colours, 8-15 the bright ones, and 16-255 are the same in all three
		/// tables. Every entry has alpha 0xFF, so colours read from these tables are fully opaque.
		/// GetColor and SetColor accept only indices 0-255, so each table must keep exactly 256
		/// entries.
		/// </summary>
		private static uint[] _ansiPalette =
		{
			// normal colors
			0xFF000000, 0xFFBB0000, 0xFF00BB00, 0xFFBBBB00, 0xFF0000BB, 0xFFBB00BB, 0xFF00BBBB, 0xFFBBBBBB,
			// bright colors
			0xFF555555, 0xFFFF5555, 0xFF55FF55, 0xFFFFFF55, 0xFF5555FF, 0xFFFF55FF, 0xFF55FFFF, 0xFFFFFFFF,

			// xterm 256 colors (starting with index 16) (note that this is same in all the palettes)

			0xFF000000, 0xFF00005F, 0xFF000087, 0xFF0000AF, 0xFF0000D7, 0xFF0000FF, 0xFF005F00, 0xFF005F5F,

			0xFF005F87, 0xFF005FAF, 0xFF005FD7, 0xFF005FFF, 0xFF008700, 0xFF00875F, 0xFF008787, 0xFF0087AF, 

			0xFF0087D7, 0xFF0087FF, 0xFF00AF00, 0xFF00AF5F, 0xFF00AF87, 0xFF00AFAF, 0xFF00AFD7, 0xFF00AFFF, 

			0xFF00D700, 0xFF00D75F, 0xFF00D787, 0xFF00D7AF, 0xFF00D7D7, 0xFF00D7FF, 0xFF00FF00, 0xFF00FF5F,

			0xFF00FF87, 0xFF00FFAF, 0xFF00FFD7, 0xFF00FFFF, 0xFF5F0000, 0xFF5F005F, 0xFF5F0087, 0xFF5F00AF,

			0xFF5F00D7, 0xFF5F00FF, 0xFF5F5F00, 0xFF5F5F5F, 0xFF5F5F87, 0xFF5F5FAF, 0xFF5F5FD7, 0xFF5F5FFF,

			0xFF5F8700, 0xFF5F875F, 0xFF5F8787, 0xFF5F87AF, 0xFF5F87D7, 0xFF5F87FF, 0xFF5FAF00, 0xFF5FAF5F,

			0xFF5FAF87, 0xFF5FAFAF, 0xFF5FAFD7, 0xFF5FAFFF, 0xFF5FD700, 0xFF5FD75F, 0xFF5FD787, 0xFF5FD7AF,

			0xFF5FD7D7, 0xFF5FD7FF, 0xFF5FFF00, 0xFF5FFF5F, 0xFF5FFF87, 0xFF5FFFAF, 0xFF5FFFD7, 0xFF5FFFFF,

			0xFF870000, 0xFF87005F, 0xFF870087, 0xFF8700AF, 0xFF8700D7, 0xFF8700FF, 0xFF875F00, 0xFF875F5F,

			0xFF875F87, 0xFF875FAF, 0xFF875FD7, 0xFF875FFF, 0xFF878700, 0xFF87875F, 0xFF878787, 0xFF8787AF,

			0xFF8787D7, 0xFF8787FF, 0xFF87AF00, 0xFF87AF5F, 0xFF87AF87, 0xFF87AFAF, 0xFF87AFD7, 0xFF87AFFF,

			0xFF87D700, 0xFF87D75F, 0xFF87D787, 0xFF87D7AF, 0xFF87D7D7, 0xFF87D7FF, 0xFF87FF00, 0xFF87FF5F,

			0xFF87FF87, 0xFF87FFAF, 0xFF87FFD7, 0xFF87FFFF, 0xFFAF0000, 0xFFAF005F, 0xFFAF0087, 0xFFAF00AF,

			0xFFAF00D7, 0xFFAF00FF, 0xFFAF5F00, 0xFFAF5F5F, 0xFFAF5F87, 0xFFAF5FAF, 0xFFAF5FD7, 0xFFAF5FFF,

			0xFFAF8700, 0xFFAF875F, 0xFFAF8787, 0xFFAF87AF, 0xFFAF87D7, 0xFFAF87FF, 0xFFAFAF00, 0xFFAFAF5F,

			0xFFAFAF87, 0xFFAFAFAF, 0xFFAFAFD7, 0xFFAFAFFF, 0xFFAFD700, 0xFFAFD75F, 0xFFAFD787, 0xFFAFD7AF,

			0xFFAFD7D7, 0xFFAFD7FF, 0xFFAFFF00, 0xFFAFFF5F, 0xFFAFFF87, 0xFFAFFFAF, 0xFFAFFFD7, 0xFFAFFFFF,

			0xFFD70000, 0xFFD7005F, 0xFFD70087, 0xFFD700AF, 0xFFD700D7, 0xFFD700FF, 0xFFD75F00, 0xFFD75F5F,

			0xFFD75F87, 0xFFD75FAF, 0xFFD75FD7, 0xFFD75FFF, 0xFFD78700, 0xFFD7875F, 0xFFD78787, 0xFFD787AF,

			0xFFD787D7, 0xFFD787FF, 0xFFD7AF00, 0xFFD7AF5F, 0xFFD7AF87, 0xFFD7AFAF, 0xFFD7AFD7, 0xFFD7AFFF,

			0xFFD7D700, 0xFFD7D75F, 0xFFD7D787, 0xFFD7D7AF, 0xFFD7D7D7, 0xFFD7D7FF, 0xFFD7FF00, 0xFFD7FF5F,

			0xFFD7FF87, 0xFFD7FFAF, 0xFFD7FFD7, 0xFFD7FFFF, 0xFFFF0000, 0xFFFF005F, 0xFFFF0087, 0xFFFF00AF,

			0xFFFF00D7, 0xFFFF00FF, 0xFFFF5F00, 0xFFFF5F5F, 0xFFFF5F87, 0xFFFF5FAF, 0xFFFF5FD7, 0xFFFF5FFF,

			0xFFFF8700, 0xFFFF875F, 0xFFFF8787, 0xFFFF87AF, 0xFFFF87D7, 0xFFFF87FF, 0xFFFFAF00, 0xFFFFAF5F,

			0xFFFFAF87, 0xFFFFAFAF, 0xFFFFAFD7, 0xFFFFAFFF, 0xFFFFD700, 0xFFFFD75F, 0xFFFFD787, 0xFFFFD7AF,

			0xFFFFD7D7, 0xFFFFD7FF, 0xFFFFFF00, 0xFFFFFF5F, 0xFFFFFF87, 0xFFFFFFAF, 0xFFFFFFD7, 0xFFFFFFFF,

			0xFF080808, 0xFF121212, 0xFF1c1c1c, 0xFF262626, 0xFF303030, 0xFF3a3a3a, 0xFF444444, 0xFF4e4e4e,

			0xFF585858, 0xFF626262, 0xFF6c6c6c, 0xFF767676, 0xFF808080, 0xFF8a8a8a, 0xFF949494, 0xFF9e9e9e, 

			0xFFa8a8a8, 0xFFb2b2b2, 0xFFbcbcbc, 0xFFc6c6c6, 0xFFd0d0d0, 0xFFdadada, 0xFFe4e4e4, 0xFFeeeeee
		};

		/// <summary>
		/// The VGA 16-color text mode palette.
		/// </summary>
		private static uint[] _dosPalette =
		{
			0xFF000000, 0xFFaa0000, 0xFF00aa00, 0xFFaa5500, 0xFF0000aa, 0xFFaa00aa, 0xFF00aaaa, 0xFFaaaaaa,
			// bright colors
			0xFF555555, 0xFFff5555, 0xFF55ff55, 0xFFffff55, 0xFF5555ff, 0xFFff55ff, 0xFF55ffff, 0xFFffffff,

			// xterm 256 colors (starting with index 16) (note that this is same in all the palettes)

			0xFF000000, 0xFF00005F, 0xFF000087, 0xFF0000AF, 0xFF0000D7, 0xFF0000FF, 0xFF005F00, 0xFF005F5F,

			0xFF005F87, 0xFF005FAF, 0xFF005FD7, 0xFF005FFF, 0xFF008700, 0xFF00875F, 0xFF008787, 0xFF0087AF, 

			0xFF0087D7, 0xFF0087FF, 0xFF00AF00, 0xFF00AF5F, 0xFF00AF87, 0xFF00AFAF, 0xFF00AFD7, 0xFF00AFFF, 

			0xFF00D700, 0xFF00D75F, 0xFF00D787, 0xFF00D7AF, 0xFF00D7D7, 0xFF00D7FF, 0xFF00FF00, 0xFF00FF5F,

			0xFF00FF87, 0xFF00FFAF, 0xFF00FFD7, 0xFF00FFFF, 0xFF5F0000, 0xFF5F005F, 0xFF5F0087, 0xFF5F00AF,

			0xFF5F00D7, 0xFF5F00FF, 0xFF5F5F00, 0xFF5F5F5F, 0xFF5F5F87, 0xFF5F5FAF, 0xFF5F5FD7, 0xFF5F5FFF,

			0xFF5F8700, 0xFF5F875F, 0xFF5F8787, 0xFF5F87AF, 0xFF5F87D7, 0xFF5F87FF, 0xFF5FAF00, 0xFF5FAF5F,

			0xFF5FAF87, 0xFF5FAFAF, 0xFF5FAFD7, 0xFF5FAFFF, 0xFF5FD700, 0xFF5FD75F, 0xFF5FD787, 0xFF5FD7AF,

			0xFF5FD7D7, 0xFF5FD7FF, 0xFF5FFF00, 0xFF5FFF5F, 0xFF5FFF87, 0xFF5FFFAF, 0xFF5FFFD7, 0xFF5FFFFF,

			0xFF870000, 0xFF87005F, 0xFF870087, 0xFF8700AF, 0xFF8700D7, 0xFF8700FF, 0xFF875F00, 0xFF875F5F,

			0xFF875F87, 0xFF875FAF, 0xFF875FD7, 0xFF875FFF, 0xFF878700, 0xFF87875F, 0xFF878787, 0xFF8787AF,

			0xFF8787D7, 0xFF8787FF, 0xFF87AF00, 0xFF87AF5F, 0xFF87AF87, 0xFF87AFAF, 0xFF87AFD7, 0xFF87AFFF,

			0xFF87D700, 0xFF87D75F, 0xFF87D787, 0xFF87D7AF, 0xFF87D7D7, 0xFF87D7FF, 0xFF87FF00, 0xFF87FF5F,

			0xFF87FF87, 0xFF87FFAF, 0xFF87FFD7, 0xFF87FFFF, 0xFFAF0000, 0xFFAF005F, 0xFFAF0087, 0xFFAF00AF,

			0xFFAF00D7, 0xFFAF00FF, 0xFFAF5F00, 0xFFAF5F5F, 0xFFAF5F87, 0xFFAF5FAF, 0xFFAF5FD7, 0xFFAF5FFF,

			0xFFAF8700, 0xFFAF875F, 0xFFAF8787, 0xFFAF87AF, 0xFFAF87D7, 0xFFAF87FF, 0xFFAFAF00, 0xFFAFAF5F,

			0xFFAFAF87, 0xFFAFAFAF, 0xFFAFAFD7, 0xFFAFAFFF, 0xFFAFD700, 0xFFAFD75F, 0xFFAFD787, 0xFFAFD7AF,

			0xFFAFD7D7, 0xFFAFD7FF, 0xFFAFFF00, 0xFFAFFF5F, 0xFFAFFF87, 0xFFAFFFAF, 0xFFAFFFD7, 0xFFAFFFFF,

			0xFFD70000, 0xFFD7005F, 0xFFD70087, 0xFFD700AF, 0xFFD700D7, 0xFFD700FF, 0xFFD75F00, 0xFFD75F5F,

			0xFFD75F87, 0xFFD75FAF, 0xFFD75FD7, 0xFFD75FFF, 0xFFD78700, 0xFFD7875F, 0xFFD78787, 0xFFD787AF,

			0xFFD787D7, 0xFFD787FF, 0xFFD7AF00, 0xFFD7AF5F, 0xFFD7AF87, 0xFFD7AFAF, 0xFFD7AFD7, 0xFFD7AFFF,

			0xFFD7D700, 0xFFD7D75F, 0xFFD7D787, 0xFFD7D7AF, 0xFFD7D7D7, 0xFFD7D7FF, 0xFFD7FF00, 0xFFD7FF5F,

			0xFFD7FF87, 0xFFD7FFAF, 0xFFD7FFD7, 0xFFD7FFFF, 0xFFFF0000, 0xFFFF005F, 0xFFFF0087, 0xFFFF00AF,

			0xFFFF00D7, 0xFFFF00FF, 0xFFFF5F00, 0xFFFF5F5F, 0xFFFF5F87, 0xFFFF5FAF, 0xFFFF5FD7, 0xFFFF5FFF,

			0xFFFF8700, 0xFFFF875F, 0xFFFF8787, 0xFFFF87AF, 0xFFFF87D7, 0xFFFF87FF, 0xFFFFAF00, 0xFFFFAF5F,

			0xFFFFAF87, 0xFFFFAFAF, 0xFFFFAFD7, 0xFFFFAFFF, 0xFFFFD700, 0xFFFFD75F, 0xFFFFD787, 0xFFFFD7AF,

			0xFFFFD7D7, 0xFFFFD7FF, 0xFFFFFF00, 0xFFFFFF5F, 0xFFFFFF87, 0xFFFFFFAF, 0xFFFFFFD7, 0xFFFFFFFF,

			0xFF080808, 0xFF121212, 0xFF1c1c1c, 0xFF262626, 0xFF303030, 0xFF3a3a3a, 0xFF444444, 0xFF4e4e4e,

			0xFF585858, 0xFF626262, 0xFF6c6c6c, 0xFF767676, 0xFF808080, 0xFF8a8a8a, 0xFF949494, 0xFF9e9e9e, 

			0xFFa8a8a8, 0xFFb2b2b2, 0xFFbcbcbc, 0xFFc6c6c6, 0xFFd0d0d0, 0xFFdadada, 0xFFe4e4e4, 0xFFeeeeee
		};

		/// <summary>
		/// The SCO console (Santa Cruz operation console driver) palette.
		/// </summary>
		private static uint[] _scoPalette =
		{
			0xFF000000, 0xFF0000BB, 0xFF00BB00, 0xFF00BBBB, 0xFFBB0000, 0xFFBB00BB, 0xFFBBBB00, 0xFFBBBBBB,
			// Bright colors
			0xFF555555, 0xFF5555FF, 0xFF55FF55, 0xFF55FFFF, 0xFFFF5555, 0xFFFF55FF, 0xFFFFFF55, 0xFFFFFFFF,

			// xterm 256 colors (starting with index 16) (note that this is same in all the palettes)

			0xFF000000, 0xFF00005F, 0xFF000087, 0xFF0000AF, 0xFF0000D7, 0xFF0000FF, 0xFF005F00, 0xFF005F5F,

			0xFF005F87, 0xFF005FAF, 0xFF005FD7, 0xFF005FFF, 0xFF008700, 0xFF00875F, 0xFF008787, 0xFF0087AF, 

			0xFF0087D7, 0xFF0087FF, 0xFF00AF00, 0xFF00AF5F, 0xFF00AF87, 0xFF00AFAF, 0xFF00AFD7, 0xFF00AFFF, 

			0xFF00D700, 0xFF00D75F, 0xFF00D787, 0xFF00D7AF, 0xFF00D7D7, 0xFF00D7FF, 0xFF00FF00, 0xFF00FF5F,

			0xFF00FF87, 0xFF00FFAF, 0xFF00FFD7, 0xFF00FFFF, 0xFF5F0000, 0xFF5F005F, 0xFF5F0087, 0xFF5F00AF,

			0xFF5F00D7, 0xFF5F00FF, 0xFF5F5F00, 0xFF5F5F5F, 0xFF5F5F87, 0xFF5F5FAF, 0xFF5F5FD7, 0xFF5F5FFF,

			0xFF5F8700, 0xFF5F875F, 0xFF5F8787, 0xFF5F87AF, 0xFF5F87D7, 0xFF5F87FF, 0xFF5FAF00, 0xFF5FAF5F,

			0xFF5FAF87, 0xFF5FAFAF, 0xFF5FAFD7, 0xFF5FAFFF, 0xFF5FD700, 0xFF5FD75F, 0xFF5FD787, 0xFF5FD7AF,

			0xFF5FD7D7, 0xFF5FD7FF, 0xFF5FFF00, 0xFF5FFF5F, 0xFF5FFF87, 0xFF5FFFAF, 0xFF5FFFD7, 0xFF5FFFFF,

			0xFF870000, 0xFF87005F, 0xFF870087, 0xFF8700AF, 0xFF8700D7, 0xFF8700FF, 0xFF875F00, 0xFF875F5F,

			0xFF875F87, 0xFF875FAF, 0xFF875FD7, 0xFF875FFF, 0xFF878700, 0xFF87875F, 0xFF878787, 0xFF8787AF,

			0xFF8787D7, 0xFF8787FF, 0xFF87AF00, 0xFF87AF5F, 0xFF87AF87, 0xFF87AFAF, 0xFF87AFD7, 0xFF87AFFF,

			0xFF87D700, 0xFF87D75F, 0xFF87D787, 0xFF87D7AF, 0xFF87D7D7, 0xFF87D7FF, 0xFF87FF00, 0xFF87FF5F,

			0xFF87FF87, 0xFF87FFAF, 0xFF87FFD7, 0xFF87FFFF, 0xFFAF0000, 0xFFAF005F, 0xFFAF0087, 0xFFAF00AF,

			0xFFAF00D7, 0xFFAF00FF, 0xFFAF5F00, 0xFFAF5F5F, 0xFFAF5F87, 0xFFAF5FAF, 0xFFAF5FD7, 0xFFAF5FFF,

			0xFFAF8700, 0xFFAF875F, 0xFFAF8787, 0xFFAF87AF, 0xFFAF87D7, 0xFFAF87FF, 0xFFAFAF00, 0xFFAFAF5F,

			0xFFAFAF87, 0xFFAFAFAF, 0xFFAFAFD7, 0xFFAFAFFF, 0xFFAFD700, 0xFFAFD75F, 0xFFAFD787, 0xFFAFD7AF,

			0xFFAFD7D7, 0xFFAFD7FF, 0xFFAFFF00, 0xFFAFFF5F, 0xFFAFFF87, 0xFFAFFFAF, 0xFFAFFFD7, 0xFFAFFFFF,

			0xFFD70000, 0xFFD7005F, 0xFFD70087, 0xFFD700AF, 0xFFD700D7, 0xFFD700FF, 0xFFD75F00, 0xFFD75F5F,

			0xFFD75F87, 0xFFD75FAF, 0xFFD75FD7, 0xFFD75FFF, 0xFFD78700, 0xFFD7875F, 0xFFD78787, 0xFFD787AF,

			0xFFD787D7, 0xFFD787FF, 0xFFD7AF00, 0xFFD7AF5F, 0xFFD7AF87, 0xFFD7AFAF, 0xFFD7AFD7, 0xFFD7AFFF,

			0xFFD7D700, 0xFFD7D75F, 0xFFD7D787, 0xFFD7D7AF, 0xFFD7D7D7, 0xFFD7D7FF, 0xFFD7FF00, 0xFFD7FF5F,

			0xFFD7FF87, 0xFFD7FFAF, 0xFFD7FFD7, 0xFFD7FFFF, 0xFFFF0000, 0xFFFF005F, 0xFFFF0087, 0xFFFF00AF,

			0xFFFF00D7, 0xFFFF00FF, 0xFFFF5F00, 0xFFFF5F5F, 0xFFFF5F87, 0xFFFF5FAF, 0xFFFF5FD7, 0xFFFF5FFF,

			0xFFFF8700, 0xFFFF875F, 0xFFFF8787, 0xFFFF87AF, 0xFFFF87D7, 0xFFFF87FF, 0xFFFFAF00, 0xFFFFAF5F,

			0xFFFFAF87, 0xFFFFAFAF, 0xFFFFAFD7, 0xFFFFAFFF, 0xFFFFD700, 0xFFFFD75F, 0xFFFFD787, 0xFFFFD7AF,

			0xFFFFD7D7, 0xFFFFD7FF, 0xFFFFFF00, 0xFFFFFF5F, 0xFFFFFF87, 0xFFFFFFAF, 0xFFFFFFD7, 0xFFFFFFFF,

			0xFF080808, 0xFF121212, 0xFF1c1c1c, 0xFF262626, 0xFF303030, 0xFF3a3a3a, 0xFF444444, 0xFF4e4e4e,

			0xFF585858, 0xFF626262, 0xFF6c6c6c, 0xFF767676, 0xFF808080, 0xFF8a8a8a, 0xFF949494, 0xFF9e9e9e, 

			0xFFa8a8a8, 0xFFb2b2b2, 0xFFbcbcbc, 0xFFc6c6c6, 0xFFd0d0d0, 0xFFdadada, 0xFFe4e4e4, 0xFFeeeeee
		};

		/// <summary>
		/// Static field initializers run in the order they appear in the file, so these instances
		/// must stay below the three tables. If they were moved above them, the constructor would
		/// run while the tables are still null, and the shared palettes would hold null arrays.
		/// </summary>
		private static readonly TerminalPalette _ansi = new TerminalPalette(PaletteType.Ansi, true);
		private static readonly TerminalPalette _dos = new TerminalPalette(PaletteType.Dos, true);
		private static readonly TerminalPalette _sco = new TerminalPalette(PaletteType.Sco, true);

		private enum PaletteType
		{
			Ansi,
			Dos,
			Sco
		}

		/// <summary>
		/// Initializes a new instance of <see cref="TerminalPalette"/> class.
		/// </summary>
		public TerminalPalette()
			: this(PaletteType.Ansi, false)
		{
		}

		/// <summary>
		/// A readOnly value of true shares the static table without copying it. Only the public
		/// parameterless constructor passes false, and that produces a private, editable ANSI copy.
		/// </summary>
		private TerminalPalette(PaletteType type, bool readOnly)
		{
			_readOnly = readOnly;
			switch (type)
			{
				case PaletteType.Ansi:
					_palette = _ansiPalette;
					break;
				case PaletteType.Dos:
					_palette = _dosPalette;
					break;
				case PaletteType.Sco:
					_palette = _scoPalette;
					break;
				// Unknown enum values fall back to ANSI, so _palette is never left null.
				default:
					_palette = _ansiPalette;
					break;
			}

			// The clone is needed because SetColor writes into _palette in place. Without it,
			// editing one writable palette would change the shared static table, and with it every
			// other palette and the read-only Ansi, Dos or Sco instances.
			if (!readOnly)
			{
				_palette = (uint[])_palette.Clone();
			}
		}

		/// <summary>
		/// Gets the read-only instance of an ANSI palette.
		/// </summary>
		/// <value>
		/// The read-only instance of ANSI palette.
		/// </value>
		public static TerminalPalette Ansi
		{
			get
			{
				return _ansi;
			}
		}

		/// <summary>
		/// Gets the read-only instance of a DOS-like (VGA) palette.
		/// </summary>
		/// <value>
		/// The read-only instance of DOS-like (VGA) palette.
		/// </value>
		public static TerminalPalette Dos
		{
			get
			{
				return _dos;
			}
		}

		/// <summary>
		/// Gets the read-only instance of an SCO console driver palette.
		/// </summary>
		/// <value>
		/// The read-only instance of SCO console driver palette.
		/// </value>
		public static TerminalPalette Sco
		{
			get
			{
				return _sco;
			}
		}

		/// <summary>
		/// Gets a <see cref="System.Drawing.Color"/> for the specified type of color from the palette.
		/// </summary>
		/// <param name="index">The index of the color in the palette. The palette contains 256 entires, each identified by an integer between 0 and 255.</param>
		/// <returns>A <see cref="System.Drawing.Color"/> structure that represents the specified colors.</returns>
		/// <exception cref="T:System.ArgumentOutOfRangeException">Value of the <c>index</c> is outside of the range of valid values of the palette.</exception>
		public Color this[int index]
		{
			get
			{
				return this.GetColor(index);
			}
		}

		/// <summary>
		/// Gets a <see cref="System.Drawing.Color"/> for the specified type of color from the palette.
		/// </summary>
		/// <param name="index">The color identifier between 0 and 255.</param>
		/// <returns>A <see cref="System.Drawing.Color"/> structure that represents the specified colors.</returns>
		/// <exception cref="T:System.ArgumentOutOfRangeException">Value of the <c>index</c> is outside of the range of valid values of the palette.</exception>
		public Color GetColor(int index)
		{
			if (index < 0 || index >= 256)
			{
				throw Messages.CreateArgumentOutOfRangeException("index", index, TerminalStrings.InvalidPaletteIndex);
			}
			// Entries such as 0xFF000000 are larger than int.MaxValue. The unchecked cast keeps
			// the bit pattern unchanged, which gives a negative int that FromArgb reads as alpha
			// 0xFF.
			return Color.FromArgb((unchecked((int)this._palette[index])));
		}

		/// <summary>
		/// Sets a new <see cref="System.Drawing.Color"/> to the specified color in the palette.
		/// </summary>
		/// <param name="index">The index of the color in the palette. The palette contains 256 entires, each identified by an integer between 0 and 255.</param>
		/// <param name="color">A <see cref="System.Drawing.Color"/> structure that represents the new value of the specified color in the palette.</param>
		/// <exception cref="System.ArgumentOutOfRangeException"><c>index</c> is outside range of valid values of the palette.</exception>
		/// <exception cref="TerminalException">The palette instance is read-only and cannot be modified.</exception>
		public void SetColor(int index, Color color)
		{
			if (index < 0 || index >= 256)
			{
				throw Messages.CreateArgumentOutOfRangeException("index", index, TerminalStrings.InvalidPaletteIndex);
			}
			// The index is checked before read-only status, so a bad index on a read-only palette
			// raises ArgumentOutOfRangeException rather than TerminalException.
			if (this._readOnly)
			{
				throw new TerminalException(TerminalExceptionStatus.OperationFailure, TerminalStrings.CannotChangeReadOnlyPalette);
			}

			// This is the reverse of the cast in GetColor. ToArgb can return a negative int, and
			// the cast to uint keeps the same bits. The colour's alpha is stored exactly as given.
			this._palette[index] = (uint)color.ToArgb();
		}

		// return ANSI sequence to respective table index
		internal static string GetAnsiCode(int index, bool foreground)
		{
			if (index < 8)
			{
				return (index + (foreground ? 30 : 40)).ToString(CultureInfo.InvariantCulture);
			}
			else if (index < 16)
			{
				return (index - 8 + (foreground ? 90 : 100)).ToString(CultureInfo.InvariantCulture);
			}
			else
			{
				// Concatenating the int index here uses the current culture's formatting, unlike
				// the two branches above, which use the invariant culture.
				return (foreground ? "38" : "48") + ";5;" + index;
			}
		}
	}
}
