' Drives InteropUserControl end to end inside a visible form. Each test gets a fresh form, control
' and temporary folder. It calls Init and then GetCheckDetails through Answering, which closes and
' counts any message box. It then checks the grid, the summary label, the log files in the folder
' and, by reflection, private members such as the CSV export and the checksum. Parallel runs are
' turned off for the assembly because Application.OpenForms is process-wide, so one test's timer
' would close and count another test's forms.
Imports frmInteropShowCheckDetails

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test holds the control in a shown form, as the example host does, and calls Init and
''' GetCheckDetails against the hosted INFO web service stand-in.
''' </summary>
Public Class InteropUserControlTests
    Implements IDisposable

    Private Const GUID_A As String = "6f1c2a9e-3b4d-4e8f-9a01-2b3c4d5e6f70"
    Private Const GUID_B As String = "a7d0e5b2-8c61-4f3a-b9d4-0e1f2a3b4c5d"
    ''' <summary>
    ''' Each test instance gets its own folder, so log files never mix between tests, and Dispose
    ''' deletes the folder with its contents.
    ''' </summary>
    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), "interop-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_oForm As New Form
    Private ReadOnly m_oCtl As New InteropUserControl
    ''' <summary>
    ''' Counts each form Answering closes, which is to say each box the control showed during a
    ''' call.
    ''' </summary>
    Private m_iBoxes As Integer

    Public Sub New()
        Directory.CreateDirectory(m_sDir)
        m_oForm.Controls.Add(m_oCtl)
        ' The form is shown before any call, as the example host does, so the control has a
        ' visible parent.
        m_oForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the form also disposes the control it contains.
        m_oForm.Dispose()
        Directory.Delete(m_sDir, True)
    End Sub

    ' Runs the call while closing every message box it shows, counted in m_iBoxes.
    Private Sub Answering(ByVal oCall As Action)
        ' A Tick event makes this a Windows Forms timer. It fires on the UI thread even while a
        ' modal box runs its own message loop, so open boxes are closed every 100 ms.
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        ' The list is copied first, because closing a form changes
                                        ' Application.OpenForms while the loop runs.
                                        For Each oBox As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If oBox IsNot m_oForm Then oBox.Close() : m_iBoxes += 1
                                        Next
                                    End Sub
            oTimer.Start()
            ' The call runs synchronously, and leaving the Using block disposes the timer, which
            ' stops it.
            oCall()
        End Using
    End Sub

    Private Sub Init(ByVal iLogLevel As Integer, ByVal sUrl As String)
        ' LogText and the pruning test rely on these arguments: the trailing backslash, the "log"
        ' folder, archive period 30 and app name "T".
        Answering(Sub() m_oCtl.Init(m_sDir & "\", "log", 30, iLogLevel, "T", sUrl, 30000))
    End Sub

    Private Function Fetch(ByVal sList As String) As Boolean
        ' The URL comes from the test assembly's own config file, and level 1 makes informational
        ' entries get written.
        Init(1, Configuration.ConfigurationManager.OpenExeConfiguration(GetType(InteropUserControlTests).Assembly.Location).AppSettings.Settings("WebServiceUrl").Value)
        Dim bOk As Boolean
        ' The result is captured in a local variable because Answering only takes an Action.
        Answering(Sub() bOk = m_oCtl.GetCheckDetails(sList))
        Return bOk
    End Function

    Private Function Part(Of T As Control)(ByVal sName As String) As T
        ' Looks up only direct children of the control by name, so a missing name gives Nothing.
        Return CType(m_oCtl.Controls(sName), T)
    End Function

    Private Function LogText(ByVal sExt As String) As String
        ' Builds the path log/<year><month>/T_<year><month><day> plus the extension under the
        ' folder. A file that does not exist reads as empty, so assertions on it still work.
        Dim sFile = Path.Combine(m_sDir, "log", Date.Now.ToString("yyyyMM"), "T_" & Date.Now.ToString("yyyyMMdd") & sExt)
        Return If(File.Exists(sFile), File.ReadAllText(sFile), "")
    End Function

    Private Function Column(ByVal sName As String) As String()
        Dim oGrid = Part(Of DataGridView)("DataGridViewer")
        ' Uses FormattedValue, so cells are compared as the grid shows them, for example 1,234.50.
        Return oGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(sName).FormattedValue)).ToArray()
    End Function

    <Fact>
    Public Sub TwoReservationsFillTheGridByQuantityWithAmountsFormatted()
        Assert.True(Fetch(GUID_A & "," & GUID_B))

        Assert.Equal("Total Records: 7", Part(Of Label)("labSummary").Text)
        ' The two reservations give seven rows, ordered by descending quantity.
        Assert.Equal({"10", "5", "4", "3", "2", "2", "1"}, Column("Quantity"))
        Assert.Contains("1,234.50", Column("Price"))
        Assert.Contains("0.50", Column("Amount"))
        Assert.False(Part(Of DataGridView)("DataGridViewer").Columns(0).Visible)
        Assert.Contains("Success for show data to the grid", LogText(".log"))
        Assert.Equal(0, m_iBoxes)
    End Sub

    <Fact>
    Public Sub FiltersNarrowTheRowsAndAllTakesThemOff()
        Fetch(GUID_A & "," & GUID_B)
        Dim oClass = Part(Of ComboBox)("cboClassFilter")
        Dim oCategory = Part(Of ComboBox)("cboCategoryFilter")
        Dim oDept = Part(Of ComboBox)("cboDeptFilter")

        ' Index 0 is the no-filter entry, so setting all three boxes back to 0 at the end restores
        ' the seven rows. Each filter narrows the rows the previous one left.
        oClass.SelectedIndex = 2
        Assert.Equal("Food", oClass.Text)
        Assert.Equal({"5", "3", "2", "1"}, Column("Quantity"))
        oCategory.SelectedIndex = 2
        Assert.Equal("Dim Sum", oCategory.Text)
        Assert.Equal({"5", "3"}, Column("Quantity"))
        oDept.SelectedIndex = 1
        Assert.Equal("Total Records: 0", Part(Of Label)("labSummary").Text)

        oDept.SelectedIndex = 0
        oClass.SelectedIndex = 0
        oCategory.SelectedIndex = 0
        Assert.Equal("Total Records: 7", Part(Of Label)("labSummary").Text)
    End Sub

    <Fact>
    Public Sub ExportWritesTheShownRowsQuotedInUtf16WithoutTheKey()
        Fetch(GUID_A & "," & GUID_B)
        Part(Of ComboBox)("cboDeptFilter").SelectedIndex = 2
        Dim sFile = Path.Combine(m_sDir, "out.csv")
        Dim oFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' The default view reflects the department filter set above, so only Kitchen rows reach
        ' the export.
        Dim oView = GetType(InteropUserControl).GetField("g_dsResult", oFlags).GetValue(m_oCtl).Tables(0).DefaultView
        Dim oTable = GetType(InteropUserControl).GetMethod("ViewToTable", oFlags).Invoke(m_oCtl, {oView})
        Dim oHidden As New Collection
        ' Lists column 0 as hidden, so the key column is left out of the file.
        oHidden.Add(0, 0)

        Answering(Sub() GetType(InteropUserControl).GetMethod("ExportToCSV", oFlags).Invoke(m_oCtl, {oTable, sFile, oHidden}))

        Dim byFile = File.ReadAllBytes(sFile)
        ' The file starts with the UTF-16 little-endian byte order mark.
        Assert.Equal({&HFF, &HFE}, byFile.Take(2).Select(Function(b) CInt(b)).ToArray())
        ' A quote inside a value is doubled, as in the platter row, and every line, including the
        ' last, ends with CRLF.
        Assert.Equal(String.Join(vbCrLf, {
            """Price"",""Amount"",""Class_Desc1"",""Cat_Desc1"",""Dept_Desc1"",""Quantity""",
            """98"",""490"",""Food"",""Dim Sum"",""Kitchen"",""5""",
            """168"",""504"",""Food"",""Dim Sum"",""Kitchen"",""3""",
            """2280"",""4560"",""Food"",""Seafood 12"""" Platter"",""Kitchen"",""2""",
            """0.5"",""0.5"",""Food"",""Sauce"",""Kitchen"",""1""", ""}), Text.Encoding.Unicode.GetString(byFile, 2, byFile.Length - 2))
    End Sub

    <Fact>
    Public Sub AReservationWithoutItemsRetrievesNoData()
        ' GetCheckDetails returns False for a reservation with no items, shows one box and writes
        ' to the .err file.
        Assert.False(Fetch("00000000-0000-0000-0000-000000000000"))

        Assert.Equal(1, m_iBoxes)
        Assert.Equal("Total Records: 0", Part(Of Label)("labSummary").Text)
        Assert.Contains("No item is found", LogText(".err"))
    End Sub

    <Fact>
    Public Sub AnEmptyWebLocationFailsTheInit()
        Init(1, "")
        Assert.Equal(1, m_iBoxes)
        ' The failed Init shows exactly one box, and the later fetch still returns False and logs
        ' an error.
        Assert.Contains("Web Location is empty", LogText(".log"))

        Answering(Sub() Assert.False(m_oCtl.GetCheckDetails(GUID_A)))
        Assert.NotEqual("", LogText(".err"))
    End Sub

    <Fact>
    Public Sub LogEntriesAboveTheLevelAreLeftOutAndOldFilesPruned()
        Dim sOld = Path.Combine(m_sDir, "log", "200001", "T_20000101.log")
        Directory.CreateDirectory(Path.GetDirectoryName(sOld))
        File.WriteAllText(sOld, "old")

        ' With level 0 no informational entry is written, yet Init still deletes the file from the
        ' old month folder.
        Init(0, "http://127.0.0.1:1/")
        Assert.Equal("", LogText(".log"))
        Assert.False(File.Exists(sOld))

        Init(1, "http://127.0.0.1:1/")
        Assert.Contains("Connecting to http://127.0.0.1:1/", LogText(".log"))
        Assert.Contains("Success to new the INFO web service object", LogText(".log"))
    End Sub

    <Fact>
    Public Sub TheChecksumFoldsTheListOverTheKey()
        Dim oWeb As New clsWebSvrInterface("http://127.0.0.1:1/", 1000)
        Dim oCheckSum = GetType(clsWebSvrInterface).GetMethod("CheckSumXor", BindingFlags.NonPublic Or BindingFlags.Instance)

        ' Both a 36-character list and a one-character list give a result of the same 68-digit
        ' length.
        Assert.Equal("3E0034005D0050005D0013005C0012000C004B00520055004D0047001A0016000700", oCheckSum.Invoke(oWeb, {GUID_A}))
        Assert.Equal("18004F00550052005F0043004800450043004B00530055004D005F004B0045005900", oCheckSum.Invoke(oWeb, {"A"}))
    End Sub

End Class
