using System;
using System.Text;
using Rebex.TerminalEmulation;

namespace ShellExample
{
	/// <summary>
	/// A shell that detects the known shell at the other end of its channel.
	/// </summary>
	public class LocalShell : Shell
	{
		public LocalShell(ShellChannel channel)
			: base(channel)
		{
			Encoding = Encoding.UTF8;
			DetectKnownShell();
		}
	}

	public static class Program
	{
		/// <summary>
		/// Runs each argument as a command in a local login shell, prints its output and exit
		/// code, and last the text of a terminal screen that got the same output.
		/// </summary>
		public static int Main(string[] args)
		{
			TerminalOptions options = new TerminalOptions();
			options.ImplicitCarriageReturnInLinefeed = true;
			Terminal terminal = new Terminal(options, 80, 24);
			TerminalScreen screen = terminal.Screen;

			LocalShell shell = new LocalShell(ProcessShellChannel.StartLoginShell());
			try
			{
				foreach (string command in args)
				{
					shell.SendCommand(command);
					string output = shell.ReadAll();
					int exitCode = shell.GetExitCode();

					Console.WriteLine("$ " + command);
					Console.Write(output);
					Console.WriteLine("[exit code " + exitCode + "]");

					screen.WriteLine("$ " + command);
					screen.Write(output);
				}
			}
			finally
			{
				shell.Close();
			}

			Console.WriteLine("--- screen ---");
			foreach (string line in screen.GetRegionText(0, 0, screen.Columns, screen.CursorTop + 1))
			{
				Console.WriteLine(line.TrimEnd());
			}
			return 0;
		}
	}
}
