/*
 * Tests tstopccs end to end. Some tests run tstopccs.dll as a child process through dotnet, send
 * key presses on standard input and match what it prints. Others start the tags and the tom.Opcsrv
 * server inside the test process through StartHere. Either way Ask queries the server over
 * loopback TCP, one command per line. All tests share a fixed port and registration folder, which
 * are put into the environment before each test so child processes inherit them. Tests that start
 * a server stop or kill it in a finally block to free the port for the next test.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Xunit;

namespace tstopc_cs.Tests
{
  public class ProgramTests
  {
    private const int Port = 7391;
    /// <summary>
    /// The process id in the folder name keeps these registrations apart from those of other test
    /// processes running at the same time.
    /// </summary>
    private static readonly string Reg = Path.Combine(Path.GetTempPath(), "tstopccs-reg-" + Environment.ProcessId);

    public ProgramTests()
    {
      Environment.SetEnvironmentVariable("OPCSRV_PORT", Port.ToString());
      Environment.SetEnvironmentVariable("OPCSRV_REG", Reg);
    }

    private static Process Start(string args, string tz = null)
    {
      ProcessStartInfo psi = new ProcessStartInfo("dotnet", "tstopccs.dll " + args)
      {
        WorkingDirectory = AppContext.BaseDirectory,
        RedirectStandardInput = true,
        RedirectStandardOutput = true,
      };
      if (tz != null)
      {
        psi.Environment["TZ"] = tz;
      }
      return Process.Start(psi)!;
    }

    // Runs the program to its "any key" wait, presses a key and returns what it printed.
    private static string Run(string args)
    {
      using Process p = Start(args);
      p.StandardInput.Write('x');
      p.StandardInput.Close();
      string output = p.StandardOutput.ReadToEnd();
      p.WaitForExit();
      return output;
    }

    // One command to the server, retried while it is starting.
    private static string Ask(string line)
    {
      // The filter lets a SocketException through only after 100 failed tries, about 10 seconds of
      // 100 ms sleeps, so a server that never comes up still fails the test.
      for (int i = 0; ; i++)
      {
        try
        {
          using TcpClient client = new TcpClient();
          client.Connect(IPAddress.Loopback, Port);
          NetworkStream s = client.GetStream();
          new StreamWriter(s) { AutoFlush = true }.Write(line + "\n");
          return new StreamReader(s).ReadLine()!;
        }
        catch (SocketException) when (i < 100)
        {
          System.Threading.Thread.Sleep(100);
        }
      }
    }

    private static string Value(string tag)
    {
      // A read answer is "NAME QUALITY TIME TEXT". Splitting into at most four parts keeps a value
      // with spaces, such as "a b", whole in answer[3], and 192 is good quality.
      string[] answer = Ask("read " + tag).Split(' ', 4);
      Assert.Equal("192", answer[1]);
      return answer[3];
    }

    // The tags and the callback in this process, as Main starts them.
    private static CTstdata StartHere()
    {
      CTstdata pstdata = new CTstdata();
      pstdata.AddTag();
      Assert.Equal(0, tom.Opcsrv.opcsrv_start(Program.g_sClsID, Program.g_sVendor, Program.g_sDrivername, Program.g_sVersion, Program.g_sOpcServerDes, new tom.cb_SetItemVal(pstdata.SetItemVal), IntPtr.Zero, 0));
      return pstdata;
    }

    [Fact]
    public void RegisterRecordsTheProgId()
    {
      Assert.Equal("reg success\nany key to exit...\n", Run("-REG"));
      Assert.StartsWith(Program.g_sClsID, File.ReadAllText(Path.Combine(Reg, "samplevendor.opctst_cs.1")));
    }

    [Fact]
    public void UnregisterRemovesTheRecordOnce()
    {
      Run("reg");
      Assert.Equal("unreg success\nany key to exit...\n", Run("/unreg"));
      Assert.False(File.Exists(Path.Combine(Reg, "samplevendor.opctst_cs.1")));
      Assert.StartsWith("unreg error ", Run("unreg"));
    }

    [Fact]
    public void ServeStartsTheTagsAndReportsATakenPort()
    {
      // Etc/GMT-N is N hours ahead of UTC; the zone puts the server at 18:xx, in the evening.
      int offset = (30 - DateTime.UtcNow.Hour) % 24 - 12;
      using Process p = Start("", "Etc/GMT" + (-offset).ToString("+0;-0"));
      try
      {
        Assert.Equal("press 'Q' to quit...", p.StandardOutput.ReadLine());
        Value("factory2.device2.r_f32");
        Assert.Contains(Value("r_str").Substring(11, 2), new[] { "18", "19" });
        // The first process still holds the port, so this second start must print a nonzero error
        // code.
        Assert.Matches("^press 'Q' to quit...\nopcsrv_start error [1-9][0-9]*\nany key to exit...\n$", Run(""));
      }
      finally
      {
        p.Kill();
        p.WaitForExit();
      }
    }

    [Fact]
    public void SimuValDerivesTheReadTagsFromTime()
    {
      StartHere().SimuVal(1700012345);
      try
      {
        // For time 1700012345 the expected values are its last four digits (2345), those over 100
        // (23.45), the whole number, and its last five digits over 1000 (12.345).
        Assert.Equal("2345", Value("r_i32"));
        Assert.Equal("2345", Value("factory1.device2.r_i32"));
        Assert.Equal("23.45", Value("r_f32"));
        Assert.Equal("23.45", Value("factory2.device1.r_f32"));
        Assert.Equal("1700012345", Value("r_i64"));
        Assert.Equal("12.345", Value("r_f64"));
        Assert.Equal(Convert.ToHexString(System.Text.Encoding.UTF8.GetBytes(Value("r_str"))), Value("r_blob"));
      }
      finally
      {
        tom.Opcsrv.opcsrv_stop();
      }
    }

    [Fact]
    public void ClientWritesEchoOnlyOnWritableTags()
    {
      StartHere();
      try
      {
        // Each write passes through the program's callback back into the tag table. "a b" checks
        // that a value with a space survives, and "00FF" that hex reads back unchanged.
        string[][] writes = { new[] { "w_i32", "-42" }, new[] { "w_i64", "12345678901" }, new[] { "w_f32", "1.5" }, new[] { "w_f64", "0.25" }, new[] { "w_str", "a b" }, new[] { "w_blob", "00FF" } };
        foreach (string[] w in writes)
        {
          Assert.Equal("ok", Ask("write " + w[0] + " " + w[1]));
          Assert.Equal(w[1], Value(w[0]));
        }
        Assert.StartsWith("error ", Ask("write r_i32 1"));
        Assert.StartsWith("error ", Ask("write w_i32 1.5"));
      }
      finally
      {
        tom.Opcsrv.opcsrv_stop();
      }
    }

    [Fact]
    public void QuitStopsTheServer()
    {
      using Process p = Start("");
      try
      {
        Ask("read r_i32");
        p.StandardInput.Write('Q');
        p.StandardInput.Flush();
        Assert.True(p.WaitForExit(5000));
        Assert.Throws<SocketException>(() => new TcpClient().Connect(IPAddress.Loopback, Port));
      }
      finally
      {
        p.Kill();
      }
    }
  }
}
