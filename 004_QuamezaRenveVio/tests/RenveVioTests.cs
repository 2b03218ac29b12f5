using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Quameza;
using Quameza.RenveVio;
using Xunit;

namespace RenveVio.Tests
{
	/// <summary>
	/// The built program laid out as start.sh does (READRP.EXE beside it), with its own port and
	/// short time-outs, run under mono from its bin folder.
	/// </summary>
	public class Program : IDisposable
	{
		/// <summary>
		/// A GUID keeps every fixture in its own folder, and Dispose deletes the whole folder.
		/// </summary>
		public readonly string Root = Path.Combine(Path.GetTempPath(), "renvevio-" + Guid.NewGuid().ToString("N"));
		public readonly string Bin;
		public readonly int Port;
		public Process Process;

		public Program()
		{
			Bin = Path.Combine(Root, "bin");
			Directory.CreateDirectory(Bin);
			string built = AppDomain.CurrentDomain.BaseDirectory;
			foreach (string f in new string[] { "RenveVio.exe", "NSpring.Logging.dll" })
				File.Copy(Path.Combine(built, f), Path.Combine(Bin, f));
			File.Copy(Path.Combine(built, "READRP.exe"), Path.Combine(Bin, "READRP.EXE"));
			Run("chmod", "+x READRP.EXE").WaitForExit();
			// Binding to port 0 makes the system pick a free port; the listener stops at once so
			// the program can bind that port.
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			Port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			// With MaxBadCommands 2, the third bad command is followed by 421. With
			// SessionIdleTimeOut 2000, a silent client is closed after 2 s, well inside Client's
			// 10 s receive time-out.
			File.WriteAllText(Path.Combine(Bin, "RenveVio.exe.config"), "<configuration><appSettings>"
				+ "<add key='LogLevel' value='1'/><add key='Port' value='" + Port + "'/><add key='MaxBadCommands' value='2'/>"
				+ "<add key='SessionIdleTimeOut' value='2000'/><add key='CommandIdleTimeOut' value='500'/>"
				+ "</appSettings></configuration>");
		}

		public Process Run(string file, string args)
		{
			ProcessStartInfo psi = new ProcessStartInfo(file, args);
			psi.UseShellExecute = false;
			psi.WorkingDirectory = Bin;
			// MONO_IOMAP=all makes mono resolve file names without regard to case.
			psi.EnvironmentVariables["MONO_IOMAP"] = "all";
			return System.Diagnostics.Process.Start(psi);
		}

		public string RunToEnd(string args)
		{
			ProcessStartInfo psi = new ProcessStartInfo("mono", "RenveVio.exe " + args);
			psi.UseShellExecute = false;
			psi.WorkingDirectory = Bin;
			psi.RedirectStandardOutput = true;
			using (Process p = System.Diagnostics.Process.Start(psi))
			{
				string output = p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				return output;
			}
		}

		/// <summary>Starts the console run and returns a connected, greeted client.</summary>
		public Client Start()
		{
			// The process starts only on the first call, and later calls reuse it; that is how the
			// fixture's tests share one server.
			if (Process == null)
				Process = Run("mono", "RenveVio.exe");
			return Connect();
		}

		public Client Connect()
		{
			// The loop retries every 200 ms while the program starts. The exception is rethrown
			// once i passes 100, which is after about 101 sleeps, or roughly 20 s.
			for (int i = 0; ; i++)
			{
				try { return new Client(Port); }
				catch (SocketException) { if (i > 100) throw; Thread.Sleep(200); }
			}
		}

		public string LogText()
		{
			// The path comes from today's date: a yyyyMM folder holding RenveVio plus yyyyMMdd
			// plus .log, under Log beside bin.
			string log = Path.Combine(Root, "Log", DateTime.Now.ToString("yyyyMM"), "RenveVio" + DateTime.Now.ToString("yyyyMMdd") + ".log");
			// FileShare.ReadWrite lets the test read the log while the program still has it open
			// for writing.
			using (FileStream s = new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				return new StreamReader(s).ReadToEnd();
		}

		public void Dispose()
		{
			if (Process != null && !Process.HasExited)
				Process.Kill();
			Directory.Delete(Root, true);
		}
	}

	public class Client : IDisposable
	{
		private readonly TcpClient m_Tcp;
		public readonly string Greeting;

		public Client(int port)
		{
			m_Tcp = new TcpClient("127.0.0.1", port);
			m_Tcp.ReceiveTimeout = 10000;
			Greeting = Reply();
		}

		public void Send(string line)
		{
			// Encoding.Unicode is UTF-16, so each character costs two bytes on the wire.
			byte[] b = Encoding.Unicode.GetBytes(line + "\r\n");
			m_Tcp.GetStream().Write(b, 0, b.Length);
		}

		/// <summary>One 512-byte reply, unpadded; null once the server has closed.</summary>
		public string Reply()
		{
			byte[] b = new byte[512];
			int n = 0, r;
			// The loop reads until 512 bytes have arrived. A close before any byte gives null; a
			// shorter reply fails the assertion. Replies are space-padded, and the padding is
			// trimmed.
			while (n < 512 && (r = m_Tcp.GetStream().Read(b, n, 512 - n)) > 0)
				n += r;
			if (n == 0)
				return null;
			Assert.Equal(512, n);
			return Encoding.ASCII.GetString(b).TrimEnd(' ');
		}

		public string Ask(string line)
		{
			Send(line);
			return Reply();
		}

		public void Dispose()
		{
			m_Tcp.Close();
		}
	}

	public class ConsoleRunTests : IClassFixture<Program>
	{
		private readonly Program m_Program;

		public ConsoleRunTests(Program program)
		{
			m_Program = program;
		}

		[Fact]
		public void GreetsAndAnswersReadRPWithItsOutput()
		{
			using (Client c = m_Program.Start())
			{
				Assert.Equal("127.0.0.1 is connected, reply = 0\r\n", c.Greeting);
				Assert.Equal("READRP 1234 abc", c.Ask("READRP 1234 abc").Trim());
				// The command name is matched without regard to case or the .exe ending, and
				// READRP is given only the arguments.
				Assert.Equal("READRP 5678", c.Ask("readrp.exe 5678").Trim());
			}
		}

		[Fact]
		public void BadCommandsAreRefusedThenTheChannelCloses()
		{
			using (Client c = m_Program.Start())
			{
				Assert.Equal("500 command unrecognized\r\n", c.Ask("HELO"));
				// 300 characters are 600 bytes in UTF-16, which is past the 512 limit.
				Assert.Equal("500 Line too long.\r\n", c.Ask(new string('x', 300)));
				Assert.Equal("500 command unrecognized\r\n", c.Ask("HELO"));
				// This 421 comes unasked after the third bad reply, and the server then closes, so
				// the next read gives null.
				Assert.Equal("421 Too many bad commands, closing transmission channel\r\n", c.Reply());
				Assert.Null(c.Reply());
			}
		}

		[Fact]
		public void SilentClientTimesOut()
		{
			using (Client c = m_Program.Start())
			{
				// Nothing is sent; after the 2000 ms session time-out the server sends 421 and
				// closes.
				Assert.Equal("421 Session timeout, closing transmission channel\r\n", c.Reply());
				Assert.Null(c.Reply());
			}
		}
	}

	public class ProgramTests
	{
		[Fact]
		public void CloseServerEndsTheProcessAndTheLogIsInItsMonthFolder()
		{
			using (Program program = new Program())
			{
				using (Client c = program.Start())
					c.Send("CLOSESERVER");
				Assert.True(program.Process.WaitForExit(10000));
				Assert.Equal(0, program.Process.ExitCode);
				Assert.Contains("MainService Proess Closed", program.LogText());
			}
		}

		[Fact]
		public void ServiceRunsUnderMonoServiceAndStopsOnRequest()
		{
			using (Program program = new Program())
			{
				string lockFile = Path.Combine(program.Root, "lock");
				// mono-service runs the program as a daemon and writes its process id to the lock
				// file; -service selects the service run.
				program.Run("mono-service", "-l:" + lockFile + " RenveVio.exe -service").WaitForExit();
				using (Client c = program.Connect())
					Assert.Equal("READRP svc", c.Ask("READRP svc").Trim());
				string pid = File.ReadAllText(lockFile).Trim();
				// kill sends SIGTERM, which stops the service. The loop then waits up to 50 × 200
				// ms for /proc/pid to disappear.
				program.Run("kill", pid).WaitForExit();
				for (int i = 0; i < 50 && Directory.Exists("/proc/" + pid); i++)
					Thread.Sleep(200);
				Assert.False(Directory.Exists("/proc/" + pid));
				Assert.Contains("LService stopped", program.LogText());
			}
		}

		[Fact]
		public void OnlyOneCommandAtATime()
		{
			using (Program program = new Program())
				Assert.Equal("Only allow execute one command at one time, -i,-u", program.RunToEnd("-i -u").Trim());
		}
	}

	public class RuleTests
	{
		[Fact]
		public void ReadLineRefusesLongLinesAndTimesOut()
		{
			TcpListener l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			using (TcpClient client = new TcpClient("127.0.0.1", ((IPEndPoint)l.LocalEndpoint).Port))
			using (Socket server = l.AcceptSocket())
			{
				l.Stop();
				byte[] b = Encoding.Unicode.GetBytes(new string('x', 300) + "\r\nnext\r\npart");
				client.GetStream().Write(b, 0, b.Length);
				// The oversized line is refused, but its bytes up to the CRLF are consumed, so the
				// next call returns "next". "part" has no line end, so the 300 ms call then times
				// out.
				ReadException x = Assert.Throws<ReadException>(() => Core.ReadLine(server, 512, 1000, true, true));
				Assert.Equal(ReadReplyCode.LengthExceeded, x.ReadReplyCode);
				Assert.Equal("next", Core.ReadLine(server, 512, 1000, true, true));
				x = Assert.Throws<ReadException>(() => Core.ReadLine(server, 512, 300, true, true));
				Assert.Equal(ReadReplyCode.TimeOut, x.ReadReplyCode);
			}
		}

		[Fact]
		public void GetArgsTextDropsTheCommandName()
		{
			// The name is matched without regard to case; with no arguments the result is empty.
			Assert.Equal("12 ab", Core.GetArgsText("readrp.exe 12 ab", "READRP.EXE"));
			Assert.Equal("", Core.GetArgsText("CLOSESERVER", "CLOSESERVER"));
		}

		[Fact]
		public void ParseKeepsTheKnownCommandsLowerCased()
		{
			// Options are lower-cased and only known ones are kept: "-I" becomes "-i", and "other"
			// is dropped.
			Hashtable ht = CommandLine.Parse(new string[] { "-I", "-service", "other" });
			Assert.Equal(2, ht.Count);
			Assert.Equal("-i", ((CommandInfo)ht["-i"]).Command);
			Assert.True(ht.Contains("-service"));
			Assert.Empty(CommandLine.Parse(new string[0]));
		}
	}
}
