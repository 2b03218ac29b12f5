''' <summary>
''' Writes plain-text log files under m_sAppPath and m_sLogPath, with one folder per month and one
''' file per day, and prunes old files. The public fields must be set before any call, because every
''' path, the level filter and the file prefix read them. The wrapper functions only build a message
''' and pass it to WriteLog, which filters by level, creates the folder through CreateFolder and
''' appends one entry; errors go to both a .log and an .err file. WriteLog and WritePacketLog each
''' call ArchiveLog first, and every routine swallows its own I/O errors instead of raising them.
''' </summary>
Module modWriteLog

    ''' <summary>
    ''' Values 1, 2 and 4; WriteLog maps them to the letters E, W and I, and any other value to U.
    ''' </summary>
    Public Enum EventLogType
        ErrorType = 1
        WarningType = 2
        InformationType = 4
    End Enum
    Public m_sAppPath As String
    Public m_sLogPath As String 'Log path
    Public m_iArchiveLogPeriod As Integer
    Public m_iLogLevel As Integer
    Public m_sAppName As String
    Private Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Long
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Ordered 0 to 3, and a message is written only when its level is at or below m_iLogLevel;
    ''' with m_iLogLevel = 1, only LV_LOG_ERROR messages pass.
    ''' </summary>
    Public Enum LogLevel
        LV_LOG_NONE
        LV_LOG_ERROR
        LV_LOG_INFO
        LV_LOG_DETAIL
    End Enum
    Public Function MyGetComputerName() As String
        Dim lpBuffer As String
        Dim nSize As Long
        lpBuffer = Space(256)
        nSize = Len(lpBuffer)
        If (GetComputerName(lpBuffer, nSize) <> 0) Then
            MyGetComputerName = Left(lpBuffer, nSize)
        Else
            MyGetComputerName = ""
        End If
    End Function
    Public Function MyGetUserName() As String
        Dim sBuff As String
        Dim lSize As Integer
        Dim s As String

        'Initialize variables.
        s = ""
        sBuff = ""

        ' The first call, with an empty buffer, only reports through the ByRef size how many
        ' characters the name needs, including the terminating null.
        GetUserName(sBuff, lSize)

        ' If no size comes back, the function returns Nothing; otherwise the second call fills a
        ' buffer of exactly that length.
        If lSize > 0 Then
            'Load buffer with blanks.
            s = Space(lSize)
            'Call API function passing
            'copy of buffer from VB and
            'length of allocated VB bufer
            GetUserName(s, lSize)

            'API function returns username
            'with null character at end.

            'Strip off the null character.
            s = Left(s, lSize - 1)
            'Save for display.
            MyGetUserName = s
        End If

    End Function

    Public Function WriteSessionLog1(ByVal SessionID As String, ByVal ErrNumber As Long, ByVal Description As String, ByVal sModule As String, ByVal FUNCTIONNAME As String, ByVal LogType As EventLogType, Optional ByVal eLevel As LogLevel = LogLevel.LV_LOG_ERROR) As Boolean
        WriteLog("<<" & SessionID & ">> " & ErrNumber & ":" & Description, sModule, FUNCTIONNAME, LogType, eLevel)
    End Function
    Public Function WriteSessionLog(ByVal SessionID As String, ByVal Description As String, ByVal sModule As String, ByVal FUNCTIONNAME As String, ByVal LogType As EventLogType, Optional ByVal eLevel As LogLevel = LogLevel.LV_LOG_ERROR) As Boolean
        WriteLog("<<" & SessionID & ">> " & Description, sModule, FUNCTIONNAME, LogType, eLevel)
    End Function
    Public Function WriteSQLLog(ByVal SQL As String, ByVal Description As String, ByVal sModule As String, ByVal FUNCTIONNAME As String, ByVal LogType As EventLogType, Optional ByVal eLevel As LogLevel = LogLevel.LV_LOG_ERROR) As Boolean
        ' The level passed on is LV_LOG_ERROR whatever eLevel is, so SQL entries pass the filter
        ' whenever m_iLogLevel is at least 1.
        WriteLog(Description & "; SQL=" & SQL, sModule, FUNCTIONNAME, LogType, LogLevel.LV_LOG_ERROR)
    End Function
    Public Function WriteLog1(ByVal ErrNumber As Long, ByVal Description As String, ByVal sModule As String, ByVal FUNCTIONNAME As String, ByVal LogType As EventLogType, Optional ByVal eLevel As LogLevel = LogLevel.LV_LOG_ERROR) As Boolean
        WriteLog(ErrNumber & ":" & Description, sModule, FUNCTIONNAME, LogType, eLevel)
    End Function
    Public Sub WritePacketLog(ByVal sMsg As String)
        On Error GoTo Errhand
        Dim fLogDir As IO.DirectoryInfo
        Dim fsLog As IO.FileInfo
        Dim sLogDir As String
        Dim sLogFN As String
        ArchiveLog(m_iArchiveLogPeriod)
        Dim sPatecketDate As String
        sPatecketDate = Format(Date.Now, "yyyy-MM-dd hh:mm:ss")
        ' Unlike WriteLog, this path puts separators around m_sLogPath, uses a Packet_ file name
        ' and applies no level filter.
        sLogDir = m_sAppPath & "\" & m_sLogPath & "\" & Format(Date.Now, "yyyyMM")
        sLogFN = sLogDir & "\" & "Packet_" & Format(Date.Now, "yyyyMMdd") & ".log"
        fLogDir = New IO.DirectoryInfo(sLogDir)
        If Not fLogDir.Exists Then
            If Not CreateFolder(sLogDir) Then
                Exit Sub
            End If
        End If
        fLogDir = Nothing
        fsLog = New IO.FileInfo(sLogFN)
        If Not fsLog.Exists Then
            fsLog.Create().Close()
        End If
        ' Appends to the daily file; a failure anywhere above jumps to Errhand, and the message is
        ' lost without notice.
        My.Computer.FileSystem.WriteAllText(sLogFN, sPatecketDate & "," & sMsg, True)
        Exit Sub
Errhand:
        fLogDir = Nothing
        fsLog = Nothing
    End Sub
    Public Function WriteLog(ByVal Description As String, ByVal sModule As String, ByVal FUNCTIONNAME As String, ByVal LogType As EventLogType, Optional ByVal eLevel As LogLevel = LogLevel.LV_LOG_ERROR) As Boolean
        Dim ErrLine As Long
        ' Erl is read before On Error GoTo, which clears the error state, so the entry can carry
        ' the line number of the error pending on entry.
        ErrLine = Erl()
        On Error GoTo Errhand
        Dim sLogDir As String
        Dim sErrLogDir As String
        Dim sLogFN As String
        Dim sErrLogFN As String
        Dim StrToWrite As String
        Dim sAppName As String
        Dim sOutPut As String
        Dim sLogDate As String
        ArchiveLog(m_iArchiveLogPeriod)
        ' Filtering comes after ArchiveLog, so pruning still runs for dropped messages, and a
        ' filtered call returns False.
        If eLevel > m_iLogLevel Then Exit Function

        sAppName = "InteropControl_"
        sLogDate = Format(Date.Now, "yyyy-MM-dd hh:mm:ss")
        Dim sFileLogDate As String = Date.Now.Date.ToString("yyyy-MM-dd").Replace("-", "")

        ' m_sAppPath and m_sLogPath are joined with no separator, so one of them must supply it;
        ' the first six characters of the yyyyMMdd date name the month folder.
        sLogDir = m_sAppPath & m_sLogPath & "\" & sFileLogDate.Substring(0, 6)
        sLogFN = sLogDir & "\" & m_sAppName & "_" & sFileLogDate & ".log"
        sErrLogFN = sLogDir & "\" & m_sAppName & "_" & sFileLogDate & ".err"

        If Not System.IO.Directory.Exists(sLogDir) Then
            If Not CreateFolder(sLogDir) Then
                Exit Function
            End If
        End If

        ' Backticks become apostrophes and CRLF pairs become spaces, so every entry stays on a
        ' single line.
        If InStr(Description, "`") > 0 Then
            Description = Replace(Description, "`", "'")
        End If
        If InStr(Description, vbCrLf) > 0 Then
            Description = Replace(Description, vbCrLf, " ")
        End If
        Select Case LogType
            Case EventLogType.ErrorType
                sOutPut = "E"
                sErrLogDir = sLogFN
            Case EventLogType.WarningType
                sOutPut = "W"
                sErrLogDir = sLogFN
            Case EventLogType.InformationType
                sOutPut = "I"
                sErrLogDir = sLogFN
            Case Else
                sOutPut = "U"
                sErrLogDir = sLogFN
        End Select
        ' Example: a warning from module M, function F gives a line break, the timestamp, then ,W,
        ' [InteropControl_M:F]:line:,message.
        StrToWrite = vbNewLine & sLogDate & "," & sOutPut & ", [" & sAppName & sModule & ":" & FUNCTIONNAME & "]:" & ErrLine & ":," & Description
        ' Errors are appended to the .err file as well as the .log, so the .log holds every entry
        ' and the .err only errors.
        If LogType = EventLogType.ErrorType Then
            System.IO.File.AppendAllText(sErrLogFN, StrToWrite & vbNewLine)
            System.IO.File.AppendAllText(sLogFN, StrToWrite & vbNewLine)
        Else
            System.IO.File.AppendAllText(sLogFN, StrToWrite & vbNewLine)
        End If
        Return True
' Any exception lands here, and the function returns False.
Errhand:

    End Function
    Public Function CreateFolder(ByVal sFolder As String) As Boolean
        On Error GoTo crhand
        Dim aryFolder() As String
        Dim idx As Long
        Dim sPath As String
        Dim fso As IO.DirectoryInfo

        'Description: Create the folder in the string

        '-Init
        sPath = ""
        ' Both kinds of slash are accepted. The path is then rebuilt one segment at a time, for
        ' example C:, C:\App, C:\App\Logs, and each missing level is created.
        sFolder = Replace(sFolder, "/", "\")

        '-Get the directory names
        aryFolder = Split(sFolder, "\")

        '-Create the directories one by one
        For idx = 0 To UBound(aryFolder)
            If idx = 0 Then
                sPath = aryFolder(idx)
            Else
                sPath = sPath + "\" & aryFolder(idx)
            End If
            '-Create Directory if not exists
            fso = New IO.DirectoryInfo(sPath & "\")
            If Not fso.Exists Then
                fso.Create()
            End If
        Next
        fso = Nothing
        Return True
' Any creation failure returns False, and callers then skip writing.
crhand:
        Return False
    End Function
    Public Sub ArchiveLog(ByVal iArchivePeriod As Integer)
        On Error GoTo ErrHand
        Dim sArchiveDate As String
        Dim sArchiveLogDir As String
        Dim sPeriodLogDir As String
        Dim sLogDir As String = m_sAppPath & m_sLogPath
        Dim sFN, sLogFN As String
        ' Pruning is skipped when a file named only yyyyMMdd.log for today exists in the current
        ' month folder.
        sLogFN = sLogDir & "\" & Date.Now.Date.ToString("yyyy-MM").Replace("-", "") & "\" & Date.Now.Date.ToString("yyyy-MM-dd").Replace("-", "") & ".log"

        If Not System.IO.File.Exists(sLogFN) Then
            ' The period becomes a negative day count through a string, so 30 turns into -30; the
            ' cutoff is that day written as yyyyMMdd.
            sArchiveDate = Date.Now.AddDays("-" & CStr(iArchivePeriod)).Date.ToString("yyyy-MM-dd").Replace("-", "")

            For Each sPeriodLogDir In System.IO.Directory.GetDirectories(sLogDir)
                For Each sArchiveLogDir In System.IO.Directory.GetFiles(sPeriodLogDir)
                    sFN = IO.Path.GetFileName(sArchiveLogDir)
                    ' Drops the four-character extension and the m_sAppName_ prefix, which leaves
                    ' yyyyMMdd for daily logs. Eight-digit date strings compare in date order, so
                    ' files older than the cutoff are deleted.
                    sFN = Left(sFN, sFN.Length - 4).Replace(m_sAppName & "_", "")
                    If sFN < sArchiveDate Then
                        System.IO.File.Delete(sArchiveLogDir)
                    End If
                Next
                ' Month folders that end up empty are removed as well.
                If System.IO.Directory.GetFiles(sPeriodLogDir).Length = 0 Then System.IO.Directory.Delete(sPeriodLogDir)

            Next
        End If
        Exit Sub
' Errors, such as a missing log folder, stop pruning without notice.
ErrHand:

    End Sub
End Module
