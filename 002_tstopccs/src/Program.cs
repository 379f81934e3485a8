namespace tstopc_cs
{
  internal class Program
  {
    // define server side info
    public const string g_sClsID = "{F4936E52-296A-4ED9-937A-D8A643D6EB33}"; // ole class id
    public const string g_sVendor = "samplevendor";  // opc server vendor name
    public const string g_sDrivername = "opctst_cs";  // opc server name, driver name
    public const string g_sVersion = "1";  // version, can not be empty, ms-opc default this version is "1"
    public const string g_sOpcServerDes = "opc server dll test use c#";

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "_getch")]
    public static extern int _getch();

    [System.Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint = "_kbhit")]
    public static extern int _kbhit();

    // For .NET Framework 4.0 (C# 4.0), there is no built-in overload for this;
    // you must perform the manual calculation of the epoch time:
    public static long time_t()
    {
      System.DateTime epochStart = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc);
      // Whole seconds since the Unix epoch; the integer division drops any partial second, so the
      // value changes only once per wall-clock second.
      return (System.DateTime.UtcNow.Ticks - epochStart.Ticks) / System.TimeSpan.TicksPerSecond;
    }

    private static void Main(string[] args)
    {
      // args for opc server
      if (args.Length == 1)
      {
        // Matching is case-insensitive and accepts the bare, dash and slash forms. It applies only
        // when exactly one argument is given; any other argument runs the server.
        if (string.Compare(args[0], "reg", true) == 0 ||
          string.Compare(args[0], "-reg", true) == 0 ||
          string.Compare(args[0], "/reg", true) == 0)
        {
          int nrv = tom.Opcsrv.opcsvr_reg(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes, 0); // register opc server
          if (0 != nrv)
          {
            System.Console.Write("reg error {0}\n", nrv);
          }
          else
          {
            System.Console.Write("reg success\n");
          }
          System.Console.Write("any key to exit...\n");
          // Waits for a key so the result stays visible before the console closes.
          _getch();
          return;
        }
        else if (string.Compare(args[0], "unreg", true) == 0 ||
          string.Compare(args[0], "-unreg", true) == 0 ||
          string.Compare(args[0], "/unreg", true) == 0)
        {
          int nrv = tom.Opcsrv.opcsvr_unreg(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes); // unregister opc server
          if (0 != nrv)
          {
            System.Console.Write("unreg error {0}\n", nrv);
          }
          else
          {
            System.Console.Write("unreg success\n");
          }
          System.Console.Write("any key to exit...\n");
          _getch();
          return;
        }
      }

      System.Console.Write("press 'Q' to quit...\n");

      // simulate variable value
      CTstdata pstdata = new CTstdata();
      // Tags are added before the server starts, so every name that SimuVal and clients use
      // already exists when the server begins serving.
      pstdata.AddTag();

      // start opc server
      int rv = tom.Opcsrv.opcsrv_start(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes, new tom.cb_SetItemVal(pstdata.SetItemVal), System.IntPtr.Zero, 0);
      // Any nonzero result means the server did not start, so the program exits without entering
      // the update loop.
      if (0 != rv)
      {
        System.Console.Write("opcsrv_start error {0}\n", rv);
        System.Console.Write("any key to exit...\n");
        _getch();
        return;
      }

      int key;
      long t0 = 0;
      long t1 = 0;
      // Publishes values once before the loop with t = 0, so clients see data immediately. The
      // first loop pass then sees t0 (0) differ from the real time and refreshes again.
      pstdata.SimuVal(t1);
      while (true)
      {
        if (0 != _kbhit())
        {
          key = _getch();
          if ('q' == key || 'Q' == key)
          {
            break;
          }
        }

        // Keeps the loop from spinning on the CPU between key checks.
        System.Threading.Thread.Sleep(100); // unit:ms

        // simulate variable value
        t1 = time_t();
        // Refreshes only when the second value changes. The 100 ms sleep therefore sets how fast
        // the Q key is noticed, not the update rate.
        if (t0 != t1)
        {
          pstdata.SimuVal(t1);
          t0 = t1;
        }
      }

      // stop opc server
      tom.Opcsrv.opcsrv_stop();
    }
  }

  internal class CTstdata
  {
    /// <summary>
    /// Write callback handed to opcsrv_start: it stores the client's value back into the same tag,
    /// so writeable tags simply echo what was written. The callback returns true only when
    /// opcsrv_setval returns nonzero.
    /// </summary>
    public bool SetItemVal(string sTagName, ref object pval, ushort wqa, long filetime, System.IntPtr pCallBackArg)
    {
      return (0 != tom.Opcsrv.opcsrv_setval(sTagName, ref pval, wqa, filetime));
    }

    public void AddTag()
    {
      // all default user group
      tom.Opcsrv.opcsrv_addtag("r_i32", "des_ri32", "unit_ri32", (ushort)tom.TagType.OPC_i4, 0); //  int32, readonly
      // The last argument is 0 for a readonly tag and 1 for a writeable one; the w_ tags are never
      // updated by SimuVal.
      tom.Opcsrv.opcsrv_addtag("r_i64", "des_ri64", "unit_ri64", (ushort)tom.TagType.OPC_i8, 0); // int64, readonly
      tom.Opcsrv.opcsrv_addtag("r_f32", "des_rf32", "unit_rf32", (ushort)tom.TagType.OPC_r4, 0); // float, readonly
      tom.Opcsrv.opcsrv_addtag("r_f64", "des_rf64", "unit_rf64", (ushort)tom.TagType.OPC_r8, 0); // double, readonly
      tom.Opcsrv.opcsrv_addtag("r_str", "des_rstr", "unit_rstr", (ushort)tom.TagType.OPC_wstring, 0); // string, readonly
      tom.Opcsrv.opcsrv_addtag("r_blob", "des_rblob", "unit_blob", (ushort)tom.TagType.OPC_blob, 0); // blob, readonly
      tom.Opcsrv.opcsrv_addtag("w_i32", "des_wi32", "unit_wi32", (ushort)tom.TagType.OPC_i4, 1); // int32, writeable
      tom.Opcsrv.opcsrv_addtag("w_i64", "des_wi64", "unit_wi64", (ushort)tom.TagType.OPC_i8, 1); // int64, writeable
      tom.Opcsrv.opcsrv_addtag("w_f32", "des_wf32", "unit_wf32", (ushort)tom.TagType.OPC_r4, 1); // float, writeable
      tom.Opcsrv.opcsrv_addtag("w_f64", "des_wf64", "unit_wf64", (ushort)tom.TagType.OPC_r8, 1); // double, writeable
      tom.Opcsrv.opcsrv_addtag("w_str", "des_wstr", "unit_wstr", (ushort)tom.TagType.OPC_wstring, 1); // string, writeable
      tom.Opcsrv.opcsrv_addtag("w_blob", "des_wblob", "unit_wblob", (ushort)tom.TagType.OPC_blob, 1); // blob, writeable

      // custom user group
      // factory1.device1, readonly
      tom.Opcsrv.opcsrv_addtag("factory1.device1.r_i32", "des_ri32", "unit_ri32", (ushort)tom.TagType.OPC_i4, 0);
      // Dotted names place the tag under factory and device groups. SimuVal must use these exact
      // strings to update them.
      tom.Opcsrv.opcsrv_addtag("factory1.device1.r_f32", "des_rf32", "unit_rf32", (ushort)tom.TagType.OPC_r4, 0);
      // factory1.device2, readonly
      tom.Opcsrv.opcsrv_addtag("factory1.device2.r_i32", "des_ri32", "unit_ri32", (ushort)tom.TagType.OPC_i4, 0);
      tom.Opcsrv.opcsrv_addtag("factory1.device2.r_f32", "des_rf32", "unit_rf32", (ushort)tom.TagType.OPC_r4, 0);

      // factory2.device1, readonly
      tom.Opcsrv.opcsrv_addtag("factory2.device1.r_i32", "des_ri32", "unit_ri32", (ushort)tom.TagType.OPC_i4, 0);
      tom.Opcsrv.opcsrv_addtag("factory2.device1.r_f32", "des_rf32", "unit_rf32", (ushort)tom.TagType.OPC_r4, 0);
      // factory2.device2, readonly
      tom.Opcsrv.opcsrv_addtag("factory2.device2.r_i32", "des_ri32", "unit_ri32", (ushort)tom.TagType.OPC_i4, 0);
      tom.Opcsrv.opcsrv_addtag("factory2.device2.r_f32", "des_rf32", "unit_rf32", (ushort)tom.TagType.OPC_r4, 0);
    }

    // simulate tag value
    public void SimuVal(long t)
    {
      // The same boxed variable is reassigned for each type. Each opcsrv_setval call must follow
      // the assignment whose type matches that tag.
      object val;

      // all default user group
      val = (int)(t % 10000);
      // int32, readonly
      tom.Opcsrv.opcsrv_setval("r_i32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // custom user group
      tom.Opcsrv.opcsrv_setval("factory1.device1.r_i32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      // All grouped r_i32 tags share one value. For example, t = 1700000123 gives 1700000123 %
      // 10000 = 123.
      tom.Opcsrv.opcsrv_setval("factory1.device2.r_i32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      tom.Opcsrv.opcsrv_setval("factory2.device1.r_i32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      tom.Opcsrv.opcsrv_setval("factory2.device2.r_i32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // all default user group
      val = (float)((t % 10000) / 100.0); // float is a 32-bit IEEE 754 single-precision
      // float, readonly
      tom.Opcsrv.opcsrv_setval("r_f32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // custom user group
      tom.Opcsrv.opcsrv_setval("factory1.device1.r_f32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      // The same t gives 123 / 100.0 = 1.23 as a float.
      tom.Opcsrv.opcsrv_setval("factory1.device2.r_f32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      tom.Opcsrv.opcsrv_setval("factory2.device1.r_f32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
      tom.Opcsrv.opcsrv_setval("factory2.device2.r_f32", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // all default user group
      val = t;
      // int64, readonly
      tom.Opcsrv.opcsrv_setval("r_i64", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // all default user group
      val = ((t % 1000000) / 1000.0);
      // double, readonly
      tom.Opcsrv.opcsrv_setval("r_f64", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // all default user group
      string sdate = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
      // Local time text, not derived from t, so it can differ from the numeric tags around a
      // second boundary.
      val = sdate;
      // sting, reaadonly
      tom.Opcsrv.opcsrv_setval("r_str", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);

      // The blob carries the same text as r_str, encoded as UTF-8 bytes.
      val = System.Text.Encoding.UTF8.GetBytes(sdate);
      // blob, readonly
      tom.Opcsrv.opcsrv_setval("r_blob", ref val, (ushort)tom.Quality.QUALITY_GOOD, 0);
    }
  }
}
