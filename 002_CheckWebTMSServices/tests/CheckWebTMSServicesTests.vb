Public Class CheckWebTMSServicesTests
    Implements IDisposable

    Private Shared ReadOnly Here As String = IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/")
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Private ReadOnly roots As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        roots.ForEach(Sub(r) IO.Directory.Delete(r, True))
    End Sub

    ' A deployed layout in a temp folder: <root>/CheckWebTMSServices (the tool), <root>/site, <root>/log/yyyyMM.
    ' The service log gets one line per given age in seconds, written as the site's log writes them.
    Private Function LayOut(withConfig As Boolean, ParamArray ages() As Integer) As String
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "chk" & Guid.NewGuid().ToString("N"))
        roots.Add(root)
        Dim tool As String = IO.Path.Combine(root, "CheckWebTMSServices")
        IO.Directory.CreateDirectory(tool)
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "site"))
        IO.File.Copy(Here & "CheckWebTMSServices.exe", IO.Path.Combine(tool, "CheckWebTMSServices.exe"))
        If withConfig Then IO.File.Copy(Here & "CheckWebTMSServices.exe.config", IO.Path.Combine(tool, "CheckWebTMSServices.exe.config"))
        If ages.Length > 0 Then
            Dim logDir As String = IO.Path.Combine(root, "log", Now.ToString("yyyyMM"))
            IO.Directory.CreateDirectory(logDir)
            IO.File.WriteAllLines(IO.Path.Combine(logDir, "TMS_" & Now.ToString("yyyyMMdd") & ".log"),
                ages.Select(Function(a) Now.AddSeconds(-a).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv) & " [I] [WebTMSServices:ExtendSession] Return: 61006"))
        End If
        Return tool
    End Function

    ' Runs the tool as its users do, in its folder, and gives back its log's entries (from byte 18).
    Private Shared Function RunTool(tool As String) As String
        Dim psi As New ProcessStartInfo("mono", "CheckWebTMSServices.exe -tr") With {.WorkingDirectory = tool, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(60000))
        End Using
        Return Text.Encoding.Default.GetString(IO.File.ReadAllBytes(IO.Path.Combine(tool, "CheckWebTMS.log")).Skip(17).ToArray())
    End Function

    Private Shared Sub InOrder(text As String, ParamArray parts() As String)
        Dim at As Integer = 0
        For Each part As String In parts
            Dim i As Integer = text.IndexOf(part, at, StringComparison.Ordinal)
            Assert.True(i >= 0, "missing after " & at & ": " & part & vbLf & text)
            at = i + part.Length
        Next
    End Sub

    <Fact>
    Public Sub FreshLastLineIsNormalStatus()
        ' The last line counts, not the first.
        Dim log As String = RunTool(LayOut(True, 600, 5))
        InOrder(log, "-START-", "] WebTMSServices is a normal status." & vbCrLf, "-END-")
        Assert.DoesNotContain("RestartIIS", log)
    End Sub

    <Fact>
    Public Sub StaleOrMissingLogTakesTheRestartPath()
        ' Older than a minute: stale. Here the restart itself fails (no IIS) and the tool logs where.
        InOrder(RunTool(LayOut(True, 90)), "-START-", "long time no write the log", "RestartIIS() -- Check WebTMSServices Error,Message:", "-END-")
        InOrder(RunTool(LayOut(True)), "-START-", "on write log, it is maybe not run.", "RestartIIS() -- Check WebTMSServices Error,Message:", "-END-")
    End Sub

    <Fact>
    Public Sub MissingConfigFilesAreWrittenBackFromResources()
        Dim tool As String = LayOut(False, 5)
        RunTool(tool)
        Assert.Equal(IO.File.ReadAllText(Here & "../../../../src/app.config"), IO.File.ReadAllText(IO.Path.Combine(tool, "CheckWebTMSServices.exe.config")))
        Assert.Equal(IO.File.ReadAllText(Here & "../../../../../001_part/site/Web.config"), IO.File.ReadAllText(IO.Path.Combine(tool, "../site/Web.Config")))
    End Sub

    <Fact>
    Public Sub LogKeepsItsPositionRecordAndAppends()
        Dim tool As String = LayOut(True, 5)
        Dim logFile As String = IO.Path.Combine(tool, "CheckWebTMS.log")
        Dim first As String = RunTool(tool)
        Dim bytes() As Byte = IO.File.ReadAllBytes(logFile)
        ' Bytes 1-8: the next write position (1-based), just past the last entry; 16-17: a newline.
        Assert.Equal(CLng(bytes.Length + 1), BitConverter.ToInt64(bytes, 0))
        Assert.Equal(vbCrLf, Text.Encoding.ASCII.GetString(bytes, 15, 2))
        Dim second As String = RunTool(tool)
        Assert.StartsWith(first, second)
        Assert.Equal(2, second.Split({"-START-"}, StringSplitOptions.None).Length - 1)

        ' Past about 5 MB the position wraps back to byte 18: one run's entries later, it is where the first run's ended.
        Using f As New IO.FileStream(logFile, IO.FileMode.Open)
            f.Write(BitConverter.GetBytes(5000001L), 0, 8)
        End Using
        RunTool(tool)
        Assert.Equal(CLng(bytes.Length + 1), BitConverter.ToInt64(IO.File.ReadAllBytes(logFile), 0))
    End Sub

    <Fact>
    Public Sub ExtendSessionThroughTheToolsProxyAnswers61006()
        ' The address is the tool's own setting, read from its .exe.config.
        Dim setting = XDocument.Load(Here & "CheckWebTMSServices.exe.config").Descendants("setting").
            Single(Function(s) s.Attribute("name").Value = "CheckWebTMSServices_localhost_WebTMSServices")
        Dim svc As New CheckWebTMSServices.localhost.WebTMSServices With {.Url = setting.Element("value").Value}
        Assert.Equal(61006L, svc.ExtendSession(""))
    End Sub
End Class
