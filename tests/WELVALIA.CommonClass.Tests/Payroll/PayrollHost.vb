Imports WELVALIA.CommonClass

Namespace Payroll
    ''' <summary>The payroll system's part: its settings table on the Payment database and a folder for written files.</summary>
    Friend Module PayrollHost
        ''' <summary>
        ''' Empty databases, with the settings every job reads through Param.Current.IsDebug ("-1" keeps it
        ''' from making a Page to find the debug uids) and the given ones (key, value, ...).
        ''' </summary>
        Sub Host(ParamArray settings As String())
            StandIn.Reset()
            StandIn.Settings({"WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1"}.Concat(settings).ToArray())
        End Sub

        ''' <summary>Sets payment settings (key, value, ...) as Param.CurrentForPayment reads them.</summary>
        Sub PaymentSettings(ParamArray pairs As String())
            For i = 0 To pairs.Length - 1 Step 2
                StandIn.Rows("Payment", "WELVALIA.Payment.ConfigSetting_1", "pycfg_key TEXT, pycfg_value TEXT", {pairs(i), pairs(i + 1)})
            Next
            Param.CurrentForPayment.InitApplicationParam()
        End Sub

        ''' <summary>An empty folder for the files a job writes, ending with a separator.</summary>
        Function OutputFolder(name As String) As String
            Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "payroll-out", name)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>The lines of a fixed-width text, split at the line ends the job writes.</summary>
        Function Lines(text As String) As String()
            Return text.Split({vbCrLf}, StringSplitOptions.None)
        End Function

        ''' <summary>The width of a field as the files count it: its bytes in Big5, the code page the bank reads.</summary>
        Function Bytes(text As String) As Integer
            Return StandIn.Big5.GetByteCount(text)
        End Function
    End Module
End Namespace
