/*
 * Drive a TestShell over a local login shell, the same shell behind EchoingChannel, and
 * ScriptedChannel instances whose callbacks queue a reply to each sent line, imitating cmd, a C
 * shell and a device with its own prompt. Each test sends commands and checks what the read
 * methods, GetExitCode, IsRunning and Mode give. Tests that expect WellKnownShell pass true as
 * TestShell's second argument, the others false.
 */
using System;
using System.Text;
using System.Threading;
using ShellExample;
using Xunit;

namespace Rebex.TerminalEmulation.Tests
{
	public class ShellTests
	{
		// a local login sh, as the example runs it
		[Fact]
		public void WellKnownShell_RunsCommandsInLocalShell()
		{
			TestShell sh = new TestShell(ProcessShellChannel.StartLoginShell(), true);
			try
			{
				Assert.Equal(ShellMode.WellKnownShell, sh.Mode);
				sh.SendCommand("echo hello");
				// ReadAll is expected to give just the command's output, with LF line ends and no
				// prompt or echoed command; once it returns, no command is running.
				Assert.Equal("hello\n", sh.ReadAll());
				Assert.Equal(0, sh.GetExitCode());
				Assert.False(sh.IsRunning);

				sh.SendCommand("ls /nonexistent");
				Assert.Contains("/nonexistent", sh.ReadLine());
				Assert.Null(sh.ReadLine());
				Assert.Equal(2, sh.GetExitCode());

				// printf writes no newline and the # comment must not reach the output, so
				// ReadChar yields 'a', 'b' and then Shell.EndOfResponse.
				sh.SendCommand("printf ab # comment");
				Assert.Equal('a', sh.ReadChar());
				Assert.Equal('b', sh.ReadChar());
				Assert.Equal(Shell.EndOfResponse, sh.ReadChar());
			}
			finally
			{
				sh.Close();
			}
			Assert.False(sh.Connected);
		}

		[Fact]
		public void WellKnownShell_EchoingTerminal()
		{
			// The same results are expected as without EchoingChannel, so echoed input must not
			// show up in what ReadAll returns.
			TestShell sh = new TestShell(new EchoingChannel(ProcessShellChannel.StartLoginShell()), true);
			try
			{
				sh.SendCommand("echo hello");
				Assert.Equal("hello\n", sh.ReadAll());
				Assert.Equal(0, sh.GetExitCode());
				sh.SendCommand("false");
				Assert.Equal("", sh.ReadAll());
				Assert.Equal(1, sh.GetExitCode());

				// the answer to a question prompt is echoed too
				sh.SendCommand("printf 'Name? ' ; read x ; echo got $x");
				// ReadAll stops at the given prompt while read still waits for input; the next
				// SendCommand supplies its answer.
				Assert.Equal("Name? ", sh.ReadAll("Name? "));
				sh.SendCommand("bob");
				Assert.Equal("got bob\n", sh.ReadAll());
				Assert.Equal(0, sh.GetExitCode());
			}
			finally
			{
				sh.Close();
			}
		}

		[Fact]
		public void WellKnownShell_DosLike()
		{
			// cmd-like: echoes each line, then its output, a blank line and the prompt
			string prompt = "C:\\>";
			// level imitates %ERRORLEVEL%: dir sets 0 and any other command that is not echo sets
			// 9009; set PROMPT= changes the prompt, 11 being the length of that prefix.
			int level = 0;
			Action<ScriptedChannel, string> cmd = (ch, line) =>
			{
				string output = "";
				string run = line.Replace(" 2>&1", "");
				if (run.StartsWith("set PROMPT="))
					prompt = line.Substring(11);
				else if (line.StartsWith("echo "))
					output = run.Substring(5).Replace("%ERRORLEVEL%", level.ToString()) + "\r\n";
				else if (run == "dir")
					level = 0;
				else
					level = 9009;
				ch.Queue(line + "\r\n" + output + "\r\n" + prompt);
			};
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.None, cmd, "Microsoft Windows\r\n\r\nC:\\>"), true);

			sh.SendCommand("echo a # b");
			// Expected: the echoed line and the prompt are dropped and CR LF becomes LF, leaving
			// "a " and the blank line; the text after # is gone.
			Assert.Equal("a \n\n", sh.ReadAll());
			sh.SendCommand("nosuch");
			Assert.Equal("\n", sh.ReadAll());
			Assert.Equal(9009, sh.GetExitCode());
			sh.SendCommand("dir");
			sh.ReadAll();
			Assert.Equal(0, sh.GetExitCode());
		}

		[Fact]
		public void WellKnownShell_CShell()
		{
			// tcsh-like: "$?" is a syntax error on stderr; $status holds the exit code
			int status = 0;
			Action<ScriptedChannel, string> csh = (ch, line) =>
			{
				if (line.Contains("$?"))
				{
					ch.Queue("Illegal variable name.\n", true);
					return;
				}
				StringBuilder sb = new StringBuilder();
				// Parts split on " ; " run in order: for "false ; echo $status", false sets status
				// to 1, and the echo prints "1" and sets status back to 0.
				foreach (string part in line.Split(new string[] { " ; " }, StringSplitOptions.None))
				{
					if (part.StartsWith("echo "))
						sb.Append(part.Substring(5).Replace("$status", status.ToString()) + "\n");
					status = part.StartsWith("echo ") || part == "unset TERM" ? 0 : 1;
				}
				ch.Queue(sb.ToString());
			};
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.None, csh, null), true);

			Assert.Equal(ShellMode.WellKnownShell, sh.Mode);
			sh.SendCommand("echo hi");
			Assert.Equal("hi\n", sh.ReadAll());
			Assert.Equal(0, sh.GetExitCode());
			sh.SendCommand("false");
			Assert.Equal("", sh.ReadAll());
			Assert.Equal(1, sh.GetExitCode());
		}

		// a device with prompt "(sw1)$ " that edits its echo with a cursor move and colours its output
		private static void Device(ScriptedChannel ch, string line)
		{
			// "show" echoes "shoX", moves left with ESC [ D and overwrites X with w; any other
			// unknown line is echoed back before the prompt.
			if (line == "enable")
				ch.Queue("enable\r\nPassword: ");
			else if (line == "secret")
				ch.Queue("\r\nOK\r\n(sw1)$ ");
			else if (line == "show")
				ch.Queue("shoX\x1b[Dw\r\nline1\x1b[0m\r\nline2\r\n(sw1)$ ");
			else
				ch.Queue(line + "\r\n(sw1)$ ");
		}

		[Theory]
		[InlineData("(sw1)$ ")]
		[InlineData("string:(sw1)$ ")]
		[InlineData("mask:(sw?)*$ ")]
		[InlineData(@"regex:^\(sw\d\)\$ ")]
		public void TerminalMode_PromptEndsRead(string prompt)
		{
			// The banner ends in the prompt, so the first ReadAll gives null; every InlineData
			// prompt form is expected to match "(sw1)$ ".
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.AwaitingPrompt, Device, "Welcome\r\n(sw1)$ "), false);
			sh.Prompt = prompt;
			Assert.Equal(ShellMode.Terminal, sh.Mode);
			Assert.Null(sh.ReadAll());
			Assert.False(sh.IsRunning);

			sh.SendCommand("show");
			Assert.True(sh.IsRunning);
			// The echo repaired by the cursor move and the ESC [ 0 m sequence are left out of the
			// expected output.
			Assert.Equal("line1\nline2\n", sh.ReadAll());
			Assert.False(sh.IsRunning);
		}

		[Fact]
		public void TerminalMode_QuestionPrompt()
		{
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.None, Device, "Welcome\r\n(sw1)$ "), false);
			sh.Prompt = "(sw1)$ ";
			Assert.Equal("Welcome", sh.ReadLine());
			Assert.Null(sh.ReadLine());

			sh.SendCommand("enable");
			Assert.Equal("Password: ", sh.ReadAll("Login: ", "Password: "));
			sh.SendCommand("secret", true);
			// The CR LF that opens the device's reply to "secret" is not expected in the output.
			Assert.Equal("OK\n", sh.ReadAll());
		}

		[Fact]
		public void RemoteExecute_ReadsUntilClosed()
		{
			ScriptedChannel ch = new ScriptedChannel(ShellChannelOptions.RemoteExecute, null, "out1\r\n");
			// 0xC3 0xA9 is UTF-8 for é, split here by stderr text; ReadAll must join the two bytes
			// and leave "err\n" out of its result.
			ch.Queue(new byte[] { (byte)'h', 0xC3 });
			ch.Queue("err\n", true);
			ch.Queue(new byte[] { 0xA9, (byte)'\n' });
			ch.CloseWith(3);
			TestShell sh = new TestShell(ch, false);
			sh.Encoding = Encoding.UTF8;

			Assert.Equal(ShellMode.Unknown, sh.Mode);
			Assert.Equal("out1", sh.ReadLine());
			Assert.Equal("h\u00E9\n", sh.ReadAll());
			Assert.Null(sh.ReadAll());
			Assert.Equal(3, sh.GetExitCode());
			Assert.False(sh.IsRunning);
		}

		[Fact]
		public void Checks_RejectBadArguments()
		{
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.None, Device, "(sw1)$ "), false);
			// Line breaks, U+0085 included, and a trailing backslash are rejected; ReadAll fails
			// while no Prompt is set.
			Assert.Throws<ArgumentException>(() => sh.SendCommand("a\nb"));
			Assert.Throws<ArgumentException>(() => sh.SendCommand("a\u0085"));
			Assert.Throws<ArgumentException>(() => sh.SendCommand("dir \\"));
			Assert.Throws<InvalidOperationException>(() => sh.ReadAll());
			Assert.Throws<ArgumentException>(() => sh.Prompt = "a\tb");
			Assert.Throws<ArgumentException>(() => sh.Prompt = "mask:a\u0001");

			Assert.Throws<ArgumentOutOfRangeException>(() => sh.Timeout = -2);
			sh.Timeout = 0;
			Assert.Equal(-1, sh.Timeout);
			sh.Timeout = 500;
			Assert.Equal(1000, sh.Timeout);

			// the prompt has not been read yet
			sh.Prompt = "(sw1)$ ";
			TerminalException ex = Assert.Throws<TerminalException>(() => sh.SendCommand("show"));
			Assert.Equal(TerminalExceptionStatus.OperationFailure, ex.Status);
		}

		[Fact]
		public void Checks_SecondOperationAndTimeout()
		{
			TestShell sh = new TestShell(new ScriptedChannel(ShellChannelOptions.None, Device, null), false);
			sh.Prompt = "(sw1)$ ";
			sh.Timeout = 1000;
			TerminalException first = null;
			// No banner is queued, so this ReadAll waits out the 1000 ms Timeout; the 300 ms sleep
			// lets it start, so the ReadLine below meets an operation already running.
			Thread reader = new Thread(() =>
			{
				try { sh.ReadAll(); }
				catch (TerminalException ex) { first = ex; }
			});
			reader.Start();
			Thread.Sleep(300);

			TerminalException second = Assert.Throws<TerminalException>(() => sh.ReadLine());
			Assert.Equal(TerminalExceptionStatus.OperationFailure, second.Status);
			reader.Join();
			Assert.NotNull(first);
			Assert.Equal(TerminalExceptionStatus.Timeout, first.Status);
		}
	}
}
