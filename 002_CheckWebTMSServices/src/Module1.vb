''' <summary>
''' Checks a local web service and restarts IIS when it seems down. It first recreates two config
''' files from embedded resources if they are missing. With the "-tr" argument it then reads the
''' service's own daily log and stops early when that log is recent. Otherwise it restarts IIS and
''' calls the service, expecting a fixed return value. Any non-empty argument suppresses message
''' boxes. sRun records the current step so the handler in Main can say where a failure happened,
''' and every step is logged to a rotating file beside the executable.
''' </summary>
Module Module1

    Dim sPara As String
    Dim sRun As String = ""

    Sub Main()
        ' The argument is lowercased and trimmed. An empty value means an interactive run, so
        ' results are also shown in message boxes.
        sPara = Trim(Command().ToLower())

        Try
            WriteLog("-------------------------START---------------------------")
            sRun = " CheckFile()"
            CheckFile()
            CheckConfigFile()

            If sPara = "-tr" Then
                sRun = "CheckLog()"
                If CheckLog() = True Then
                    WriteLog("WebTMSServices is a normal status.")
                    ' Exit Try skips the restart and the service call, but the Finally block still
                    ' writes the END line.
                    Exit Try
                End If
            End If

            sRun = "RestartIIS()"
            RestartIIS()
            sRun = "CheckWebTMSServices()"
            CheckWebTMSServices()

        Catch ex As Exception
            WriteLog(sRun & " -- Check WebTMSServices Error,Message:" & ex.Message)
            If sPara = "" Then
                MsgBox(sRun & " -- Check WebTMSServices Error,Message:" & ex.Message, MsgBoxStyle.Critical, "错误")
            End If
        Finally
            WriteLog("--------------------------END----------------------------")
        End Try
    End Sub

    Private Sub WriteLog(ByVal str As String)
        Dim fNum As Integer = FreeFile()
        Dim lPos As Long = 0
        Dim lSize As Long
        Dim myFile As String

        Try
            myFile = System.AppDomain.CurrentDomain.BaseDirectory() & "CheckWebTMS.log"
            ' The file is opened in binary mode, so record numbers passed to FilePut and FileGet
            ' are 1-based byte positions.
            FileOpen(fNum, myFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)

            lSize = FileLen(myFile)
            ' A Long at position 1 holds the byte offset where the next entry goes, and entries
            ' start at 18. For a new or near-empty file, that offset is set up from scratch.
            If lSize <= 18 Then
                lPos = 18
                Seek(fNum, 16)
                FilePut(fNum, vbNewLine, -1, False)
            Else

                FileGet(fNum, lPos)
                ' Once the stored offset passes 5,000,000, writing wraps back to 18. Old entries
                ' are then overwritten, which caps the file size instead of letting it grow.
                If lPos > 5000000 Then
                    lPos = 18
                    Seek(fNum, 16)
                    FilePut(fNum, vbNewLine, -1, False)
                End If
            End If

            FilePut(fNum, Format(Now(), "[yyyy-MM-dd HH:mm:ss] ") & str & vbNewLine, lPos)

            ' The position just after the new entry is saved back into the header for the next
            ' call. Any error in this method is swallowed, so logging can never abort the check.
            lPos = Seek(fNum)
            Seek(fNum, 1)
            FilePut(fNum, lPos)

            FileClose(fNum)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RestartIIS()
        ' define the WWW service object reference
        Dim sc As System.ServiceProcess.ServiceController = New System.ServiceProcess.ServiceController("W3SVC")

        ' the interface reference for getting the status of the IIS
        Dim W3SVC As System.DirectoryServices.DirectoryEntry
        W3SVC = New System.DirectoryServices.DirectoryEntry("IIS://127.0.0.1/W3SVC")

        ' the IIS state flag, here the default value is "4"
        Dim ServerState As Integer = 4

        ' get the IIS state
        Dim obj As System.DirectoryServices.DirectoryEntry
        For Each obj In W3SVC.Children
            If obj.SchemaClassName = "IIsWebServer" Then
                ServerState = CInt(obj.Properties("ServerState").Value)
                Exit For
            End If
        Next

        '---restarting the IIS service via the following processes-----------------
        WriteLog("Restart the IIS service ...")
        ' Stop is called only when the service is not already stopped. Both WaitForStatus calls
        ' have no timeout, so they block until the state is reached.
        If Not sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
            sc.Stop()
            sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
        End If
        sc.Start()
        sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
        ' Once W3SVC is running again, the ADSI Start method is invoked on the web-server entry
        ' left in obj by the loop.
        obj.Invoke("Start", New Object() {})
    End Sub

    Private Function CheckWebTMSServices() As Boolean
        Dim TMSServices As localhost.WebTMSServices = New localhost.WebTMSServices
        Dim lVersion As Long

        lVersion = TMSServices.ExtendSession("")
        ' ExtendSession with an empty string is expected to return 61006 when the service is
        ' healthy. Main ignores the Boolean result.
        If lVersion = 61006 Then
            WriteLog("WebTMSServices return 61006,it is a normal status.")
            If sPara = "" Then
                MsgBox("WebTMSServices return 61006,it is a normal status.", MsgBoxStyle.Information, "完成")
            End If
            Return True
        Else
            WriteLog("WebTMSServices return is incorrect,it is " & lVersion)
            If sPara = "" Then
                MsgBox("WebTMSServices return is incorrect,it is " & lVersion, MsgBoxStyle.Critical, "完成")
            End If
            Return False
        End If
    End Function

    Private Function CheckLog() As Boolean
        Dim sFullPath As String
        Dim sFiles() As String
        Dim dateValue As DateTime

        ' The path is ..\log\yyyyMM\TMS_yyyyMMdd.log relative to the executable's folder, built
        ' from today's date.
        sFullPath = System.AppDomain.CurrentDomain.BaseDirectory() & "..\log\" & Format(Now(), "yyyyMM") & "\TMS_" & Format(Now(), "yyyyMMdd") & ".log"

        If System.IO.File.Exists(sFullPath) Then
            sFiles = System.IO.File.ReadAllLines(sFullPath)
            ' The first 19 characters of the last line are converted to a DateTime. An empty file
            ' would index -1 and throw, which Main catches.
            dateValue = Left(sFiles(sFiles.Length - 1), 19)
            ' Dividing ticks by 10,000,000 gives seconds. For example, a last entry 90 seconds old
            ' gives 90 > 60, so the method returns False and Main restarts IIS.
            If (Now() - dateValue).Ticks / 10000000 > 60 Then
                WriteLog("WebTMSServices long time no write the log, maybe it was down!")
                Return False
            End If
        Else
            WriteLog("WebTMSServices on write log, it is maybe not run.")
            Return False
        End If

        Return True
    End Function


    Private Sub CheckFile()
        Dim sFullPath As String
        Dim e As Exception

        Try
            sFullPath = System.AppDomain.CurrentDomain.BaseDirectory() & "CheckWebTMSServices.exe.config"
            If Not System.IO.File.Exists(sFullPath) Then
                ' The config is written only when absent, and any failure is ignored.
                System.IO.File.WriteAllText(sFullPath, My.Resources.CheckWebTMSServices_exe)
            End If
        Catch e
            ' Error
        End Try
    End Sub

    Private Sub CheckConfigFile()
        Dim sFullPath As String
        Dim e As Exception

        Try
            sFullPath = System.AppDomain.CurrentDomain.BaseDirectory() & "..\site\Web.Config"
            If Not System.IO.File.Exists(sFullPath) Then
                ' The site's Web.Config is rebuilt from a resource only when absent, and any
                ' failure is ignored.
                System.IO.File.WriteAllText(sFullPath, My.Resources.Web)
            End If
        Catch e
            ' Error
        End Try
    End Sub
End Module
