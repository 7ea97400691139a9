using System;
using System.ComponentModel;
using System.Text;
using System.Drawing;

namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Defines options that are used to determine the behavior of a <see cref="Terminal"/>.
	/// </summary>
	[Serializable()]
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public sealed class TerminalOptions : ICloneable
	{
		/// <summary>
		/// The owned flag is not serialized and is not copied by the copy constructor, so a
		/// deserialized or cloned instance always starts out unowned.
		/// </summary>
		[NonSerialized()]
		private bool _owned;

		#region Private constants and default values

		private static readonly Int32[] SchemeColorsDefault = new Int32[] { 0, 7, 14, 8, 11, 9, 9 };

		private const string TerminalNameDefault = "xterm";
		private const TerminalType TerminalTypeDefault = TerminalType.Ansi;
	    private const AutoWrapMode AutoWrapModeDefault = AutoWrapMode.On;
	    private const AutoWrapMode BackspaceWrapModeDefault = AutoWrapMode.On;
	    private const NewLineSequence NewLineSequenceDefault = NewLineSequence.CR;
	    private const BackspaceSequence BackspaceSequenceDefault = BackspaceSequence.Backspace;
	    private const CursorKeyMode CursorKeyModeDefault = CursorKeyMode.Normal;
	    private const bool ForceNondestructiveBackspaceDefault = false;
	    private const HomeEndKeysMode HomeEndKeysModeDefault = HomeEndKeysMode.Standard;
	    private const FunctionKeysMode FunctionKeysModeDefault = FunctionKeysMode.CommonExtended;
	    private const bool IgnoreCursorKeyModeChangeDefault = false;
	    private const bool ImplicitCarriageReturnInLinefeedDefault = false;
	    private const bool IgnoreSubstituteCharacterDefault = false;
	    private const bool PersistColorsOnSgrDefault = false;
	    private const bool LocalEchoDefault = false;
		private const ColorScheme ColorSchemeDefault = ColorScheme.Color;

		#endregion

		#region Member vars to the properties

		private string _terminalName;

		internal Encoding _encoding;

		private AutoWrapMode _autoWrapMode;
		private AutoWrapMode _backspaceWrapMode;
		private bool _localEcho;
		private NewLineSequence _newLineSequence;
		private BackspaceSequence _backspaceSequence;
		private CursorKeyMode _cursorKeyMode;
		private bool _ignoreCursorKeyModeChange;
		private HomeEndKeysMode _homeEndKeysMode;
		private FunctionKeysMode _functionKeysMode;
		private TerminalType _terminalType;
		private bool _implicitCarriageReturnInLinefeed;
		private bool _forceNondestructiveBackspace;
		private bool _ignoreSubstituteCharacter;
		private bool _persistColorsOnSgr;
		private ColorScheme _colorScheme;

		#endregion

		#region Other member variables

		private Int32[] _schemeColors;
		private System.Collections.Hashtable _keyMapping;
		private TerminalMode _mode;

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes new instance of the <see cref="TerminalOptions"/> using default state.
		/// </summary>
		public TerminalOptions()
		{
			// The setter rejects any encoding that is neither single-byte nor UTF-8, so Latin-1 is
			// a valid starting value.
			Encoding = Encoding.GetEncoding("iso-8859-1");
			TerminalName = TerminalNameDefault;
			// Goes through the setter rather than the field so that the AutoWrap bit in _mode
			// starts set.
			AutoWrapMode = AutoWrapMode.On;
			BackspaceWrapMode = AutoWrapMode.On;
		}

		/// <summary>
		/// Properties are set through their setters so that AutoWrapMode and CursorKeyMode rebuild
		/// _mode in the copy. The _mode bits set only through SetMode elsewhere, such as VT52, are
		/// not carried over.
		/// </summary>
		private TerminalOptions(TerminalOptions options)
		{
			TerminalName = options._terminalName;
			TerminalType = options._terminalType;
			Encoding = options._encoding;
			AutoWrapMode = options._autoWrapMode;
			BackspaceWrapMode = options._backspaceWrapMode;
			LocalEcho = options._localEcho;
			NewLineSequence = options._newLineSequence;
			BackspaceSequence = options._backspaceSequence;
			CursorKeyMode = options._cursorKeyMode;
			IgnoreCursorKeyModeChange = options._ignoreCursorKeyModeChange;
			HomeEndKeysMode = options._homeEndKeysMode;
			FunctionKeysMode = options._functionKeysMode;
			ImplicitCarriageReturnInLinefeed = options._implicitCarriageReturnInLinefeed;
			ForceNondestructiveBackspace = options._forceNondestructiveBackspace;
			IgnoreSubstituteCharacter = options._ignoreSubstituteCharacter;
			PersistColorsOnSgr = options._persistColorsOnSgr;
			ColorScheme = options._colorScheme;
			// The scheme colour array and the key mapping table are copied, so a later SetColorIndex
			// or SetKeyMapping on either instance is not seen by the other.
			_schemeColors = options._schemeColors == null ? null : (Int32[])options._schemeColors.Clone();
			_keyMapping = options._keyMapping == null ? null : (System.Collections.Hashtable)options._keyMapping.Clone();
		}

		#endregion

		#region Cloning

		object ICloneable.Clone()
		{
			return Clone();
		}

		/// <summary>
		/// Creates exact copy of this instance.
		/// </summary>
		/// <returns>An exact copy of this instance.</returns>
		public TerminalOptions Clone()
		{
			return new TerminalOptions(this);
		}

		/// <summary>
		/// Hands this instance to one owner. The first call marks it as owned and returns it
		/// unchanged; any later call returns a fresh copy, so two owners never share one instance.
		/// </summary>
		internal TerminalOptions CloneIfNeededAndMarkAsOwned()
		{
			if (_owned)
				return Clone();

			_owned = true;
			return this;
		}
		#endregion

		#region TerminalName property

		/// <summary>
		/// Gets or sets the terminal name.
		/// </summary>
		[Description("Gets or sets the terminal name.")]
		[DefaultValue("xterm")]
		public string TerminalName
		{
			get { return _terminalName; }
			set
			{
				if (value == null)
					throw new ArgumentNullException("value");

				_terminalName = value;
			}
		}

		#endregion

		#region TerminalType property

		/// <summary>
		/// Gets or sets the terminal type.
		/// </summary>
		[Description("Gets or sets the terminal type.")]
		[DefaultValue(TerminalType.Ansi)]
		public TerminalType TerminalType
		{
			get { return _terminalType; }
			set { _terminalType = value; }
		}
		#endregion

		#region Encoding property

		/// <summary>
		/// Gets or sets the encoding. Only single-byte encodings and UTF-8 are supported.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Encoding Encoding
		{
			get { return _encoding; }
			set
			{
				if (value == null)
					throw new ArgumentNullException("value");

				// This is a reference comparison, so assigning the same instance again skips
				// validation.
				if (_encoding == value)
					return;

				// UTF-8 is matched by WebName, so any UTF-8 Encoding instance is accepted whatever
				// its BOM or error settings.
				if (!EncodingUtil.IsEncodingSingleByte(value) && value.WebName != Encoding.UTF8.WebName)
					throw new ArgumentException(TerminalStrings.UnsupportedEncoding, "value");

				_encoding = value;
			}
		}

		#endregion

		#region AutoWrapMode property

		/// <summary>
		/// Gets or sets the auto wrap mode value - defines the behavior of a character received when the cursor is at the last column.
		/// </summary>
		[Description("Gets or sets the auto wrap mode value - defines the behavior of a character received when the cursor is at the last column.")]
		[DefaultValue(AutoWrapMode.On)]
		public AutoWrapMode AutoWrapMode
		{
			get { return _autoWrapMode; }
			set
			{
				_autoWrapMode = value;
				// On and Dos both set the AutoWrap bit, while Dos alone also sets DosWrap. Off
				// clears both.
				SetMode(TerminalMode.AutoWrap, value != AutoWrapMode.Off);
				SetMode(TerminalMode.DosWrap, value == AutoWrapMode.Dos);
			}
		}

		#endregion

		#region BackspaceWrapMode property

		/// <summary>
		/// Gets or sets the backspace wrap mode value - defines the behavior of backspace when the cursor is at the first column.
		/// </summary>
		[Description("Gets or sets the backspace wrap mode value - defines the behavior of backspace when the cursor is at the first column.")]
		[DefaultValue(AutoWrapMode.On)]
		public AutoWrapMode BackspaceWrapMode
		{
			get { return _backspaceWrapMode; }
			set { _backspaceWrapMode = value; }
		}

		#endregion

		#region ColorScheme property

		/// <summary>
		/// Color scheme.
		/// </summary>
		[Description("Color scheme.")]
		[DefaultValue(ColorScheme.Color)]
		public ColorScheme ColorScheme
		{
			get { return _colorScheme; }
			set {_colorScheme = value;}
		}
		
		/// <summary>
		/// Lazily creates a per-instance copy of the defaults so that SchemeColorsDefault is never
		/// written to. Palette indices must be in 0..15.
		/// </summary>
		public void SetColorIndex(SchemeColorName color, int paletteIndex)
		{
			if(_schemeColors == null)
				_schemeColors = (int[])SchemeColorsDefault.Clone();

			int colorIndex = (int)color;

			// The upper bound comes from the array length, which is 7 by default.
			if (colorIndex < 0 || colorIndex >= _schemeColors.Length)
				throw Net.Messages.CreateArgumentOutOfRangeException("color", color, "Argument is out of range of valid values.");
			if (paletteIndex < 0 || paletteIndex >= 16)
				throw Net.Messages.CreateArgumentOutOfRangeException("paletteIndex", paletteIndex, "Argument is out of range of valid values.");

			_schemeColors[colorIndex] = paletteIndex;
		}

		public int GetColorIndex(SchemeColorName color)
		{
			if (_schemeColors == null)
				_schemeColors = (int[])SchemeColorsDefault.Clone();

			int colorIndex = (int)color;

			if (colorIndex < 0 || colorIndex >= _schemeColors.Length)
				throw Net.Messages.CreateArgumentOutOfRangeException("color", color, "Argument is out of range of valid values.");

			return _schemeColors[colorIndex];
		}

		/// <summary>
		/// fore and back go in as palette indices of the received cell and come out as the indices
		/// to draw. The font style is built only from the attribute flags.
		/// </summary>
		internal void GetColor(TerminalPalette palette, bool italic, ConsoleUnderline underline, bool bold, ref int fore, ref int back, out FontStyle style)
		{
			if(_schemeColors == null)
				_schemeColors = (int[])SchemeColorsDefault.Clone();

			style = FontStyle.Regular;
			if(italic)
				style |= FontStyle.Italic;
			if(underline != ConsoleUnderline.None)
				style |= FontStyle.Underline;
			if(bold)
				style |= FontStyle.Bold;

			Color precolorFore = palette.GetColor(fore);
			Color precolorBack = palette.GetColor(back);

			// Weighted sum used only to compare foreground with background; it is never scaled, so
			// it is not a standard luminance. Pure white gives 255*310 = 79050 and black gives 0.
			int foregroundLightness = precolorFore.R*100 + precolorFore.G*120 + precolorFore.B*90;
			int backgroundLightness = precolorBack.R*100 + precolorBack.G*120 + precolorBack.B*90;

			// The palette colours are read before fore and back are overwritten below, so the
			// reverse decision always reflects the caller's original pair. If the original
			// foreground is darker than its background, the scheme colours are swapped at the end
			// so the text keeps that dark-on-light look.
			bool reverse = foregroundLightness < backgroundLightness;

			// In Custom scheme the later checks win: bold overrides underline, which overrides
			// italic, so a bold underlined cell uses the Bold entry.
			if(_colorScheme == ColorScheme.Custom)
			{
				back = _schemeColors[(int)SchemeColorName.Back];
				fore = _schemeColors[(int)SchemeColorName.Fore];

				if(italic)
					fore = _schemeColors[(int)SchemeColorName.Italic];
				if (underline == ConsoleUnderline.Single)
					fore = _schemeColors[(int)SchemeColorName.Underline1];
				else if (underline == ConsoleUnderline.Double)
					fore = _schemeColors[(int)SchemeColorName.Underline2];
				if (bold)
					fore = _schemeColors[(int)SchemeColorName.Bold];
			}
			else
			{
				// Every non-Custom scheme throws away the incoming colour indices and paints 7 or
				// 15 on 0. Only the lightness comparison above survives from the original colours.
				back = 0;
				if (italic || underline != ConsoleUnderline.None || bold) /*most of terminals treat these fonts bold*/
					fore = 15;
				else /*standard console gray*/
					fore = 7;
			}

			if (reverse)
			{
				int t = fore;
				fore = back;
				back = t;
			}
		}

		#endregion

		#region Mapping

		internal void SetKeyMapping(ConsoleKey key, ConsoleModifiers modifiers, string sequence)
		{
			if(_keyMapping == null)
				_keyMapping = new System.Collections.Hashtable();

			// A null sequence removes the mapping instead of storing null, so GetKeyMapping then
			// returns null just as for a key that was never mapped.
			if (sequence == null)
				_keyMapping.Remove(GetHeshCode(key, modifiers));
			else
				_keyMapping[GetHeshCode(key, modifiers)] = sequence;
		}

		internal string GetKeyMapping(ConsoleKey key, ConsoleModifiers modifiers)
		{
			if (_keyMapping == null)
				return null;

			return _keyMapping[GetHeshCode(key, modifiers)] as string;
		}

		/// <summary>
		/// Produces the Hashtable key shared by SetKeyMapping and GetKeyMapping; both must keep
		/// using this one method.
		/// </summary>
		private int GetHeshCode(ConsoleKey key, ConsoleModifiers modifiers)
		{
			// Modifiers take the low three bits and the key is shifted above them, so each key and
			// modifier combination gets its own slot. This only holds while the modifier value
			// fits in three bits.
			return ((int)key<<3)|(int)modifiers;
		}

		#endregion

		#region LocalEcho property

		/// <summary>
		/// Enables or disables local echo.
		/// </summary>
		[Description("Enables or disables local echo.")]
		[DefaultValue(false)]
		public bool LocalEcho
		{
			get { return _localEcho; }
			set { _localEcho = value; }
		}

		#endregion

		#region NewLineSequence property

		/// <summary>
		/// Gets or sets a new line sequence for outgoing data.
		/// </summary>
		[Description("Gets or sets a new line sequence for outgoing data.")]
		[DefaultValue(NewLineSequence.CR)]
		public NewLineSequence NewLineSequence
		{
			get { return _newLineSequence; }
			set { _newLineSequence = value; }
		}
		#endregion

		#region BackspaceSequence property

		/// <summary>
		/// Gets or sets a Backspace key sequence for outgoing data.
		/// </summary>
		[Description("Gets or sets a Backspace key sequence for outgoing data.")]
		[DefaultValue(BackspaceSequence.Backspace)]
		public BackspaceSequence BackspaceSequence
		{
			get { return _backspaceSequence; }
			set { _backspaceSequence = value; }
		}
		#endregion

		#region CursorKeyMode property

		/// <summary>
		/// Gets or sets an initial cursor key mode.
		/// </summary>
		[Description("Gets or sets an initial cursor key mode.")]
		[DefaultValue(CursorKeyMode.Normal)]
		public CursorKeyMode CursorKeyMode
		{
			get { return _cursorKeyMode; }
			set
			{
				_cursorKeyMode = value;
				// Sets only the starting state; IsCursorKeyApplication also checks
				// IgnoreCursorKeyModeChange.
				SetMode(TerminalMode.CursorKeyApplication, value == CursorKeyMode.Application);
			}
		}

		#endregion

		#region IgnoreCursorKeyModeChange property

		/// <summary>
		/// Specifies whether to ignore cursor key mode change requests from the server.
		/// True to ignore cursor key mode change requests; false to allow.
		/// </summary>
		[Description("Specifies whether to ignore cursor key mode change requests from the server. True to ignore cursor key mode change requests; false to allow.")]
		[DefaultValue(false)]
		public bool IgnoreCursorKeyModeChange
		{
			get { return _ignoreCursorKeyModeChange; }
			set { _ignoreCursorKeyModeChange = value; }
		}
		#endregion

		#region HomeEndKeysMode property

		/// <summary>
		/// Gets or sets the behavior of Home and End keys.
		/// When set to HomeEndKeysMode.Standard, the actual behavior is determined by
		/// the FunctionKeysMode property.
		/// </summary>
		[Description("Gets or sets the behavior of Home and End keys. When set to HomeEndKeysMode.Standard, the actual behavior is determined by the FunctionKeysMode property.")]
		[DefaultValue(HomeEndKeysMode.Standard)]
		public HomeEndKeysMode HomeEndKeysMode
		{
			get { return _homeEndKeysMode; }
			set { _homeEndKeysMode = value; }
		}
		#endregion

		#region FunctionKeysMode property

		/// <summary>
		/// Gets or sets the behavior of function keys that include F1-F20, Insert, Delete,
		/// Home, End, Page Up and Page Down.
		/// The HomeEndKeysMode takes precedence for the behavior of Home and End keys unless
		/// set to HomeEndKeysMode.Standard.
		/// </summary>
		[Description("Gets or sets the behavior of function keys that include F1-F20, Insert, Delete, Home, End, Page Up and Page Down. The HomeEndKeysMode takes precedence for the behavior of Home and End keys unless set to HomeEndKeysMode.Standard.")]
		[DefaultValue(FunctionKeysMode.CommonExtended)]
		public FunctionKeysMode FunctionKeysMode
		{
			get { return _functionKeysMode; }
			set { _functionKeysMode = value; }
		}

		#endregion

		#region ImplicitCarriageReturnInLinefeed property

		/// <summary>
		/// Gets or sets a value indicating whether a CR character is implied in any received LF.
		/// </summary>
		[Description("Gets or sets a value indicating whether a CR character is implied in any received LF.")]
		[DefaultValue(false)]
		public bool ImplicitCarriageReturnInLinefeed
		{
			get { return _implicitCarriageReturnInLinefeed; }
			set { _implicitCarriageReturnInLinefeed = value; }
		}
		#endregion

		#region ForceNondestructiveBackspace property

		/// <summary>
		/// Gets or sets a value indicating whether to treat the incoming destructive backspace
		/// characters (7F) as non-destructive backspace (08).
		/// True to treat destructive backspace as non-destructive, false to allow
		/// destructive backspace.
		/// </summary>
		[Description("Gets or sets a value indicating whether to treat the incoming destructive backspace characters (7F) as non-destructive backspace (08). True to treat destructive backspace as non-destructive, false to allow destructive backspace.")]
		[DefaultValue(false)]
		public bool ForceNondestructiveBackspace
		{
			get { return _forceNondestructiveBackspace; }
			set { _forceNondestructiveBackspace = value; }
		}
		#endregion

		#region IgnoreSubstituteCharacter property

		/// <summary>
		/// Gets or sets a value indicating whether to ignore incoming substitute characters (1A)
		///	or replace them with replaced by a question mark.
		/// </summary>

		[Description("Gets or sets a value indicating whether to ignore incoming substitute characters (1A) or replace them with replaced by a question mark.")]
		[DefaultValue(false)]
		public bool IgnoreSubstituteCharacter
		{
			get { return _ignoreSubstituteCharacter; }
			set { _ignoreSubstituteCharacter = value; }
		}
		#endregion

		#region PersistColorsOnSgr

		/// <summary>
		/// Specifies whether escape sequence of the Select Graphic Rendition also clears the color of the pen.
		/// True to persist last set color; false to reset color.
		/// </summary>
		[Description("Specifies whether escape sequence of the Select Graphic Rendition also clears the color of the pen. True to persist last set color; false to reset color.")]
		[DefaultValue(false)]
		public bool PersistColorsOnSgr
		{
			get { return _persistColorsOnSgr; }
			set { _persistColorsOnSgr = value; }
		}
		#endregion

		internal void SetMode(TerminalMode flags, bool set)
		{
			if (set)
			{
				_mode |= flags;
			}
			else
			{
				// Clears only the given bits and leaves every other mode bit as it was.
				_mode = _mode & ~flags;
			}
		}

		internal bool IsAutoWrap
		{
			get { return (_mode & TerminalMode.AutoWrap) != 0; }
		}

		internal bool IsDosWrap
		{
			get { return (_mode & TerminalMode.DosWrap) != 0; }
		}

		internal bool IsBackspaceWrap
		{
			get { return _backspaceWrapMode != AutoWrapMode.Off; }
		}

		internal bool IsRxvt
		{
			get { return _homeEndKeysMode == HomeEndKeysMode.Rxvt; }
		}

		internal bool IsVT52
		{
			get
			{
				// VT52 applies either when the mode bit is set or when function keys are
				// configured as VT52.
				return ((_mode & TerminalMode.VT52) != 0) ||
						(_functionKeysMode == FunctionKeysMode.VT52);
			}
		}

		internal bool IsCursorKeyApplication
		{
			// When change requests are ignored, this reads false even if CursorKeyMode was set to
			// Application.
			get { return !_ignoreCursorKeyModeChange && ((_mode & TerminalMode.CursorKeyApplication) != 0); }
		}

		internal string GetNewLineSequence()
		{
			// Any value other than CRLF falls back to a lone CR.
			if (_newLineSequence == NewLineSequence.CRLF)
				return "\r\n"; // CR+LF
			return "\r";   // CR
		}
	}
}
