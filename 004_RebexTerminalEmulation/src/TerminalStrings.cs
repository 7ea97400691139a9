namespace Rebex.TerminalEmulation
{
	/// <summary>
	/// Strings for System messages
	/// </summary>
	internal class TerminalStrings
	{
		/// <summary>
		/// The private constructor prevents instances; only the constants are used. Since they are
		/// const, their text is copied into each caller when that caller is compiled, so changing a
		/// message needs the callers rebuilt. Several texts are composite format strings and must
		/// be passed through string.Format with matching arguments. UnsupportedShellTypeName takes
		/// one argument, and InvalidDecoderState takes one. The two invalid-character messages take
		/// a numeric code formatted by {0:X2} and a position as {1}. X2 needs an integral argument:
		/// a char or string value makes string.Format throw FormatException. Codes above 0xFF print
		/// more than two hex digits. The remaining messages contain no placeholders and are used as
		/// they stand. Note that CannotChangeReadOnlyPalette, InvalidPaletteIndex and the other
		/// shown palette texts are raised by TerminalPalette. InvalidPaletteIndex states the same
		/// 0-255 range that GetColor and SetColor enforce, so the two must change together.
		/// </summary>
		private TerminalStrings() { }

		// TerminalSession

		public const string AlreadyBound = "The terminal is already bound to a channel.";

		/// <summary>
		/// "Connection closed."
		/// </summary>
		public const string ConnectionClosed = "Connection closed.";

		/// <summary>
		/// "Cannot send data because the terminal is not bound to a channel."
		/// </summary>
		public const string CannotSendDataNotBound = "Cannot send data because the terminal is not bound to a channel.";

		/// <summary>
		/// "Cannot send data because the underlying channel is not connected."
		/// </summary>
		public const string CannotSendDataNotConnected = "Cannot send data because the underlying channel is not connected.";

		//TerminalPalette

		/// <summary>
		/// "Palette index must be greater or equal than 0 and less than 256."
		/// </summary>
		public const string InvalidPaletteIndex = "Palette index must be greater or equal than 0 and less than 256.";

		//TerminalScreenRegion

		/// <summary>
		/// "Unrecognized font format."
		/// </summary>
		public const string UnrecognizedFontFormat = "Unrecognized font format.";

		//TerminalScreenBase

		/// <summary>
		/// "Cannot perform the operation because the screen buffer is not locked."
		/// </summary>
		public const string CannotPerformTheOperationWhileNotLocked = "Cannot perform the operation because the screen buffer is not locked.";

		/// <summary>
		/// "Cannot perform the operation because the screen buffer is locked."
		/// </summary>
		public const string CannotPerformTheOperationWhileLocked = "Cannot perform the operation because the screen buffer is locked.";

		//TerminalScreenXterm

		/// <summary>
		/// "Invalid scroll area."
		/// </summary>
		public const string InvalidScrollArea = "Invalid scroll area.";

		//TerminalScreenFont

		/// <summary>
		/// "Unknown capture format."
		/// </summary>
		public const string UnknownCaptureFormat = "Unknown capture format.";

		//TerminalRemoteExec

		/// <summary>
		/// "Remote exec in terminal mode is not supported."
		/// </summary>
		public const string RemoteExecInTerminalModeNotSupported = "Remote exec in terminal mode is not supported.";

		/// <summary>
		/// "Unsupported shell - echo command not supported."
		/// </summary>
		public const string UnsupportedShellTypeEchoNotSupported = "Unsupported shell - echo command not supported.";

		/// <summary>
		/// "Unsupported shell - unexpected echo command output."
		/// </summary>
		public const string UnsupportedShellTypeUnexpectedEchoResponse = "Unsupported shell - unexpected echo command output.";

		/// <summary>
		/// "Unsupported shell - looks DOS-like but does not report exit code."
		/// </summary>
		public const string UnsupportedShellTypeBadDos = "Unsupported shell - looks DOS-like but does not report exit code.";

		/// <summary>
		/// "Unsupported shell - unable to determine exit code."
		/// </summary>
		public const string UnsupportedShellTypeCannotDetermineExitCode = "Unsupported shell - unable to determine exit code.";

		/// <summary>
		/// "Unsupported shell - unable read response."
		/// </summary>
		public const string UnsupportedShellTypeUnableToReadResponse = "Unsupported shell - unable read response.";

		/// <summary>
		/// "Unsupported shell '{0}'."
		/// </summary>
		public const string UnsupportedShellTypeName = "Unsupported shell '{0}'.";

		/// <summary>
		/// "Cannot send command while running."
		/// </summary>
		public const string CannotSendCommandWhileRunning = "Cannot send command while running.";

		/// <summary>
		/// "Cannot read response when no command is runing."
		/// </summary>
		public const string CannotReadWhileCommandNotRuning = "Cannot read response when no command is runing.";

		/// <summary>
		/// "Unable to process command."
		/// </summary>
		public const string UnableToProcessCommand = "Unable to process command.";

		/// <summary>
		/// "Unable to process response."
		/// </summary>
		public const string UnableToProcessResponse = "Unable to process response.";

		/// <summary>
		/// "Response reading timed out."
		/// </summary>
		public const string ResponseTimeout = "Response reading timed out.";

		/// <summary>
		/// "Invalid decoder state ({0})."
		/// </summary>
		public const string InvalidDecoderState = "Invalid decoder state ({0}).";

		/// <summary>
		/// "Command contains invalid character 0x{0:X2} at position {1}."
		/// </summary>
		public const string ArgumentCommandContainsInvalidCharacter = "Command contains invalid character 0x{0:X2} at position {1}.";

		/// <summary>
		/// "Prompt contains invalid character 0x{0:X2} at position {1}."
		/// </summary>
		public const string ArgumentPromptContainsInvalidCharacter = "Prompt contains invalid character 0x{0:X2} at position {1}.";

		//TerminalScreenShot

		/// <summary>
		/// "Another operation is pending."
		/// </summary>
		public const string AnotherOperationPending = "Another operation is pending.";

		//TerminalScreenShot - TerminalScreenShotUtils

		/// <summary>
		/// "Unsupported font family."
		/// </summary>
		public const string FontFamilyNotSupported = "Unsupported font family.";

		/// <summary>
		/// "Font family not found."
		/// </summary>
		public const string FontFamilyNotFound = "Font family not found.";

		//TerminalFormat - TerminalFormatUtf8, TerminalFormatUcs16 and TerminalFormatUcs32

		/// <summary>
		/// "Unsupported ecoding."
		/// </summary>
		public const string UnsupportedEncoding = "Unsupported ecoding.";

		// Terminal

		/// <summary>
		/// "Cannot receive data in 'automatic' mode. Use SetProcessingMode method to disable automatic processing first."
		/// </summary>
		public const string CannotReceiveDataInThisMode = "Cannot receive data in 'automatic' mode. Use SetProcessingMode method to disable automatic processing first.";

		//TerminalPalette

		/// <summary>
		/// "Cannot change read-only pallette. Create a new palette to change colors."
		/// </summary>
		public const string CannotChangeReadOnlyPalette = "Cannot change read-only pallette. Create a new palette to change colors.";
		
		//TerminalRemoteExec

		/// <summary>
		/// "Cannot perform operation, please specify the Prompt property first."
		/// </summary>
		public const string SpecifyPrompt = "Cannot perform operation, please specify the Prompt property first.";
	}
}
