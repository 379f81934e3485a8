''' <summary>
''' Runs a test OPC DA server through the opcsrv_da wrapper. If the trimmed command line is exactly
''' "-reg"/"/reg" or "-unreg"/"/unreg", it registers or unregisters the server under the fixed class
''' ID and identity strings, shows the result and ends. Otherwise it adds two tags and starts the
''' server with onSetItemVal as the write callback. isopcrun is set only after a successful start,
''' and it gates the timer updates and the stop call on close.
''' </summary>
Public Class Form1
    Dim isopcrun As Integer = 0
    dim g_sClsID as String = "{7ADCBB57-943C-4D32-B4D6-365221DEF221}"
    dim g_sVendor as String = "samplevendor"
    dim g_sDrivername as String = "opctst_vbw32"
    dim g_sVersion as String = "1"
    dim g_sOpcServerDes as String = "opc server dll test use vb"

    ''' <summary>
    ''' Client writes arrive here and are stored back into the tag. It returns True whatever
    ''' opcsrv_setval does.
    ''' </summary>
    Public Function onSetItemVal(ByVal sTagName As String, ByRef pval As Object, ByVal wqa As UShort, ByVal filetime As Long, ByVal pCallBackArg As IntPtr) As Boolean
        opcsrv_da.fun.opcsrv_setval(sTagName, pval, wqa, filetime)
        Return True
    End Function

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Dim cmdline As String
        ' Arguments with extra words, such as "-reg x", match no switch and fall through to a
        ' normal start.
        cmdline = Command()
        cmdline = Trim(cmdline)
        If cmdline = "-reg" Or cmdline = "/reg" Then
            Dim retval As Integer
            retval = opcsrv_da.fun.opcsvr_reg(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes, 0)
            If retval <> 0 Then
                MsgBox("reg error")
            Else
                MsgBox("reg success")
            End If
            End
        End If

        If cmdline = "-unreg" Or cmdline = "/unreg" Then
            Dim retval As Integer
            retval = opcsrv_da.fun.opcsvr_unreg(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes)
            If retval <> 0 Then
                MsgBox("unreg error")
            Else
                MsgBox("unreg success")
            End If
            End
        End If

        opcsrv_da.fun.opcsrv_addtag("tst.r_f32", "test read tag", "Kw", opcsrv_da.vt.vt_f32, 0)
        opcsrv_da.fun.opcsrv_addtag("tst.w_i32", "test rw tag", "Kw", opcsrv_da.vt.vt_i32, 1)
        Dim retval2 As Integer
        ' A nonzero result means the start failed, and the process ends before isopcrun is set.
        retval2 = opcsrv_da.fun.opcsrv_start(g_sClsID, g_sVendor, g_sDrivername, g_sVersion, g_sOpcServerDes, AddressOf onSetItemVal, 0, 0)
        If retval2 <> 0 Then
            MsgBox("opcsrv_start failed!")
            End
        End If
        isopcrun = 1
    End Sub

    Private Sub Form1_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If isopcrun <> 0 Then
            opcsrv_da.fun.opcsrv_stop()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        if isopcrun <> 0 Then
            Dim r_f32 As Double
            ' The value rises by 0.1 each second and wraps each minute. For example, at second 37
            ' it is 3.7.
            r_f32 = System.DateTime.UtcNow.Second * 0.1
            ' The value is marked good quality and stamped with the current UTC time as a Windows
            ' file time.
            opcsrv_da.fun.opcsrv_setval("tst.r_f32", r_f32, opcsrv_da.vq.vq_gd, System.DateTime.UtcNow.ToFileTime())
        End If
    End Sub
End Class
