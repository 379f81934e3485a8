// Stand-in for the OPC DA server DLL (a Windows COM library) and its two bindings, C# (tom) and
// VB (opcsrv_da), which can't be had here. In place of COM it records registrations as files in
// the folder the setting OPCSRV_REG names, and serves the tag table to clients on 127.0.0.1, port
// OPCSRV_PORT (default 7380), one text command a line: "read NAME" or "write NAME VALUE".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace tom
{
  public delegate bool cb_SetItemVal(string sTagName, ref object pval, ushort wqa, long filetime, IntPtr pCallBackArg);

  public enum TagType { OPC_i4 = 3, OPC_i8 = 20, OPC_r4 = 4, OPC_r8 = 5, OPC_wstring = 8, OPC_blob = 8209 }

  public enum Quality { QUALITY_GOOD = 192 }

  public class Opcsrv
  {
    private class Tag
    {
      public ushort type;
      public int writable;
      public object value;
      public ushort quality;
      public long filetime;
    }

    private static readonly Dictionary<string, Tag> tags = new Dictionary<string, Tag>();
    private static TcpListener listener;
    private static cb_SetItemVal callback;
    private static IntPtr callbackArg;

    private static string RegFile(string vendor, string drivername, string version)
    {
      string dir = Environment.GetEnvironmentVariable("OPCSRV_REG")
        ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".opcsrv_reg");
      return Path.Combine(dir, vendor + "." + drivername + "." + version);
    }

    public static int opcsvr_reg(string clsid, string vendor, string drivername, string version, string description, int flags)
    {
      if (string.IsNullOrEmpty(vendor) || string.IsNullOrEmpty(drivername) || string.IsNullOrEmpty(version))
      {
        return 1;
      }
      string file = RegFile(vendor, drivername, version);
      try
      {
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        File.WriteAllText(file, clsid + "\n" + description + "\n");
        return 0;
      }
      catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
      {
        return 2;
      }
    }

    public static int opcsvr_unreg(string clsid, string vendor, string drivername, string version, string description)
    {
      string file = RegFile(vendor, drivername, version);
      if (!File.Exists(file))
      {
        return 1;
      }
      File.Delete(file);
      return 0;
    }

    public static void opcsrv_addtag(string name, string description, string unit, ushort type, int writable)
    {
      lock (tags)
      {
        tags[name] = new Tag { type = type, writable = writable };
      }
    }

    public static int opcsrv_start(string clsid, string vendor, string drivername, string version, string description, cb_SetItemVal cb, IntPtr callbackarg, int flags)
    {
      if (listener != null)
      {
        return 1;
      }
      string port = Environment.GetEnvironmentVariable("OPCSRV_PORT") ?? "7380";
      TcpListener l = new TcpListener(IPAddress.Loopback, int.Parse(port));
      try
      {
        l.Start();
      }
      catch (SocketException)
      {
        return 2;
      }
      callback = cb;
      callbackArg = callbackarg;
      listener = l;
      new Thread(() => Accept(l)) { IsBackground = true }.Start();
      return 0;
    }

    public static int opcsrv_setval(string name, ref object value, ushort quality, long filetime)
    {
      lock (tags)
      {
        Tag tag;
        object v;
        if (!tags.TryGetValue(name, out tag) || (v = Convert(value, tag.type)) == null)
        {
          return 0;
        }
        tag.value = v;
        tag.quality = quality;
        tag.filetime = filetime != 0 ? filetime : DateTime.UtcNow.ToFileTimeUtc();
        return 1;
      }
    }

    public static void opcsrv_stop()
    {
      if (listener != null)
      {
        listener.Stop();
        listener = null;
      }
    }

    // The value in the tag's type, or null when it doesn't convert; a blob is given as bytes or
    // as hex digits.
    private static object Convert(object value, ushort type)
    {
      CultureInfo c = CultureInfo.InvariantCulture;
      try
      {
        switch ((TagType)type)
        {
          case TagType.OPC_i4: return System.Convert.ToInt32(value, c);
          case TagType.OPC_i8: return System.Convert.ToInt64(value, c);
          case TagType.OPC_r4: return System.Convert.ToSingle(value, c);
          case TagType.OPC_r8: return System.Convert.ToDouble(value, c);
          case TagType.OPC_wstring: return System.Convert.ToString(value, c);
          case TagType.OPC_blob:
            if (value is byte[])
            {
              return value;
            }
            string hex = (string)value;
            if (hex.Length % 2 != 0)
            {
              return null;
            }
            byte[] b = new byte[hex.Length / 2];
            for (int i = 0; i < b.Length; i++)
            {
              b[i] = byte.Parse(hex.Substring(2 * i, 2), NumberStyles.HexNumber);
            }
            return b;
        }
      }
      catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
      {
      }
      return null;
    }

    private static void Accept(TcpListener l)
    {
      try
      {
        while (true)
        {
          TcpClient client = l.AcceptTcpClient();
          new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
      }
      catch (Exception e) when (e is SocketException || e is ObjectDisposedException || e is InvalidOperationException)
      {
        // stopped
      }
    }

    private static void Serve(TcpClient client)
    {
      using (client)
      {
        try
        {
          StreamReader reader = new StreamReader(client.GetStream());
          StreamWriter writer = new StreamWriter(client.GetStream(), new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\n" };
          string line;
          while ((line = reader.ReadLine()) != null)
          {
            writer.WriteLine(Answer(line.Split(new[] { ' ' }, 3)));
          }
        }
        catch (IOException)
        {
          // client gone
        }
      }
    }

    private static string Answer(string[] cmd)
    {
      Tag tag;
      object v;
      lock (tags)
      {
        if (cmd.Length < 2 || !tags.TryGetValue(cmd[1], out tag))
        {
          return "error unknown tag";
        }
        if (cmd[0] == "read")
        {
          byte[] blob = tag.value as byte[];
          string text = blob != null ? BitConverter.ToString(blob).Replace("-", "") : System.Convert.ToString(tag.value, CultureInfo.InvariantCulture);
          return cmd[1] + " " + tag.quality + " " + DateTime.FromFileTimeUtc(tag.filetime).ToString("o") + " " + text;
        }
        if (cmd[0] != "write" || cmd.Length < 3)
        {
          return "error unknown command";
        }
        if (tag.writable == 0)
        {
          return "error read-only tag";
        }
        if ((v = Convert(cmd[2], tag.type)) == null)
        {
          return "error bad value";
        }
      }
      // The callback calls opcsrv_setval, so it runs without the table's lock.
      return callback(cmd[1], ref v, (ushort)Quality.QUALITY_GOOD, DateTime.UtcNow.ToFileTimeUtc(), callbackArg) ? "ok" : "error not set";
    }
  }
}

namespace opcsrv_da
{
  // The VB binding's name for the same functions.
  public class fun : tom.Opcsrv
  {
  }

  public enum vt { vt_i32 = 3, vt_f32 = 4 }

  public enum vq { vq_gd = 192 }
}
