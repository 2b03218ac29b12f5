' Windows Forms user control exposed to COM as an ActiveX control that fetches item details from a
' web service wrapper and shows them in a read-only grid with three filter combo boxes and CSV
' export. The host calls Init first, which stores the logging settings and web location and
' creates clsWebSvrInterface. It then calls GetCheckDetails, which passes the service's DataSet to
' SetView to fill the filters. RetrieveRecord then applies the filters and sort to the first
' table's DefaultView and binds it to the grid through DataViewReadOnly. Errors are logged through
' WriteLog in each method's On Error handler, not raised to the host.
Imports System
Imports Microsoft.VisualBasic.ComClassAttribute
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The three GUIDs are the class, interface and events identifiers seen by COM clients, and they
''' are repeated in the constants below, so both places must change together.
''' </summary>
<ComClass("87b09cbe-2197-4ff2-9163-e3c2fe49b123", "b46e9386-5c8b-41e7-b56e-a4124e3c5fc3", "607f7e17-d4f3-4d29-960f-fa01a2c82387")> Public Class InteropUserControl
    Public Const ClassId As String = "87b09cbe-2197-4ff2-9163-e3c2fe49b123"
    Public Const InterfaceId As String = "b46e9386-5c8b-41e7-b56e-a4124e3c5fc3"
    Public Const EventsId As String = "607f7e17-d4f3-4d29-960f-fa01a2c82387"

    <ComRegisterFunction()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ' Runs when the assembly is registered for COM and passes the control's type to
        ' ComRegistration for the ActiveX registry entries; Unregister below undoes it.
        ComRegistration.RegisterControl(t)
    End Sub

    <ComUnregisterFunction()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ''' <summary>
    ''' These Shadows events take no arguments, so the COM events interface exposes plain Click and
    ''' DblClick that the handlers below raise from the base WinForms events.
    ''' </summary>
    Public Shadows Event Click()
    Public Shadows Event DblClick()
    ''' <summary>
    ''' Stays Nothing until Init gets a non-blank web location, so GetCheckDetails called before a
    ''' successful Init fails inside its own error handler.
    ''' </summary>
    Private g_oWebInterface As clsWebSvrInterface
    ''' <summary>
    ''' Holds the last DataSet that had at least one table; RetrieveRecord and the export both read
    ''' its first table's DefaultView, so the filter and sort set there carry into the exported
    ''' file.
    ''' </summary>
    Private g_dsResult As DataSet
    ''' <summary>
    ''' False until the first SetView succeeds, so the combo change events raised while SetView
    ''' fills the combos on the first load do not call RetrieveRecord before g_dsResult exists.
    ''' </summary>
    Private m_bInitView As Boolean
    Private m_sWebSvrLoc As String
    Private m_lWebSvrTimeout As Long

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Public Shadows Property ForegroundColor() As Integer
        Get
            ' COM hosts pass colors as OLE color integers, so both color properties convert to and
            ' from the .NET Color on each get and set.
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal oleColor As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(oleColor)
        End Set
    End Property

    Public Shadows Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal oleColor As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(oleColor)
        End Set
    End Property

    Public Overrides Property BackgroundImage() As Image
        Get
            ' The getter always returns Nothing, and any non-null image given to the setter only
            ' triggers a message before the base image is cleared.
            Return Nothing
        End Get
        Set(ByVal Image As Image)
            If (Image IsNot Nothing) Then
                MsgBox("Setting the background image of an Interop UserControl is not " + _
                            "supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    Public Sub New()
        InitializeComponent()

        'NOTE: The OnCreateControl() method has been added to the UserControl to solve
        'focus issues under Interop scenarios.  In order for this to be invoked and
        'work properly, the following line must be the last statement in the constructor
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' Turns raw focus messages into Enter events, which pair with the Leave and validation raised
    ''' by ValidationHandler; every message, handled or not, still reaches the base WndProc at the
    ''' end.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, UnmanagedCode:=True)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        If (m.Msg = 7) Then ' WM_SETFOCUS
            Me.OnEnter(New EventArgs())
        ElseIf (m.Msg = &H210) _
                Then ' WM_PARENTNOTIFY
            ' Only a left or right mouse-down on a child counts, and Enter is skipped when focus
            ' is already inside the control, so one click does not raise Enter twice.
            If ((m.WParam.ToInt32() = &H201) OrElse (m.WParam.ToInt32() = &H204)) Then ' WM_LBUTTONDOWN, WM_RBUTTONDOWN
                If (Not Me.ContainsFocus) Then
                    Me.OnEnter(New EventArgs())
                End If
            End If
        ElseIf (m.Msg = 2) Then ' WM_DESTROY
            ' When the host destroys the window, the control disposes itself once, guarded so a
            ' dispose already in progress is not re-entered.
            If (Not Me.IsDisposed AndAlso Not Me.Disposing) Then
                Me.Dispose()
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Every child added to the control is passed to the helper with ValidationHandler, so a
        ' child losing focus can start the control's own Leave and validation.
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Does nothing while focus is still on one of the control's own children. Otherwise it raises
    ''' Leave, then Validating if CausesValidation is set. A cancelled Validating moves focus back
    ''' to the active child when there is one, and any other outcome raises Validated.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
        If (Me.ContainsFocus) Then Return
        Me.OnLeave(e)

        If (Me.CausesValidation) Then
            Dim args As New ComponentModel.CancelEventArgs()
            Me.OnValidating(args)

            If (args.Cancel AndAlso Me.ActiveControl IsNot Nothing) Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If
    End Sub

    Private Sub InteropUserControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error GoTo L0
        Exit Sub
L0:
        ' Load does no work of its own and only logs if an error reaches this handler.
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Sub

    Public Sub Init(sAppPath As String, sLogPath As String, iArchivePeriod As Integer, iLogLevel As Integer, sAppName As String, sWebSvrLoc As String, lWebSvrTimeOut As Integer)
        On Error GoTo L0
        ' Must run before GetCheckDetails; the logging values are stored first so the WriteLog
        ' calls below already use the new settings.
        m_sAppPath = sAppPath
        m_sLogPath = sLogPath
        m_iArchiveLogPeriod = iArchivePeriod
        m_iLogLevel = iLogLevel
        m_sAppName = sAppName
        m_sWebSvrLoc = sWebSvrLoc
        m_lWebSvrTimeout = lWebSvrTimeOut


        ' A blank or whitespace-only location leaves the service object Nothing and returns after
        ' a message, while a Nothing location raises an error on Trim and goes to the L0 log
        ' instead.
        If m_sWebSvrLoc.Trim().Length = 0 Then
            g_oWebInterface = Nothing
            MsgBox("Fail to init the control", MsgBoxStyle.Critical)
            WriteLog("Web Location is empty", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, _
                EventLogType.InformationType, LogLevel.LV_LOG_ERROR)

            Exit Sub
        End If

        WriteLog("Connecting to " & m_sWebSvrLoc & " and timeout limit = " & m_lWebSvrTimeout.ToString, _
            Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.InformationType, LogLevel.LV_LOG_ERROR)
        ' The Integer timeout was widened to Long when stored and is passed unchanged to the
        ' service wrapper.
        g_oWebInterface = New clsWebSvrInterface(m_sWebSvrLoc, m_lWebSvrTimeout)
        WriteLog("Success to new the INFO web service object", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, _
                EventLogType.InformationType, LogLevel.LV_LOG_ERROR)

        Exit Sub
L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Sub

    ''' <summary>
    ''' Returns True only when the service returns a DataSet with at least one table and the view is
    ''' built. sList is passed to ShowItemDetailByResvGUID as is, and the wait cursor is shown
    ''' during the call.
    ''' </summary>
    Public Function GetCheckDetails(sList As String) As Boolean
        On Error GoTo L0
        GetCheckDetails = False
        Dim ds As DataSet = Nothing
        Dim bytCursor As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        WriteLog("Ready for calling ShowItemDetail from INFO web service object", _
            Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.InformationType, LogLevel.LV_LOG_ERROR)
        ds = g_oWebInterface.ShowItemDetailByResvGUID(sList)

        If (ds Is Nothing) Then
            ' A Nothing result logs the wrapper's own error text, tells the user, and clears the
            ' grid and record count.
            WriteLog(g_oWebInterface.GetErrDescription(), Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
            MsgBox("No Data is retrieved", MsgBoxStyle.Information)
            DataViewReadOnly(Nothing)
            GetCheckDetails = False
            WriteLog("No data show to the grid", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.InformationType, LogLevel.LV_LOG_ERROR)

        ElseIf ds.Tables.Count = 0 Then
            ' A DataSet with no tables leaves the grid and filters as they were and returns False.
            WriteLog("No data show to the grid", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.InformationType, LogLevel.LV_LOG_ERROR)
            Exit Function
        Else
            WriteLog("Success for calling ShowItemDetail from INFO web service object for ReserveGUID: " & sList, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, _
                EventLogType.InformationType, LogLevel.LV_LOG_ERROR)

            ' Order matters: SetView resets all three combos to ALL, g_dsResult is assigned, then
            ' RetrieveRecord reads both, so the first display is unfiltered and sorted by
            ' quantity.
            m_bInitView = SetView(ds)
            g_dsResult = ds
            RetrieveRecord()

            GetCheckDetails = True
            WriteLog("Success for show data to the grid", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, _
                EventLogType.InformationType, LogLevel.LV_LOG_ERROR)

        End If
        Cursor.Current = bytCursor
        Exit Function

L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
        Cursor.Current = bytCursor
    End Function

    ''' <summary>
    ''' Passing Nothing empties the grid and shows a count of 0. With a view, column 0 is hidden and
    ''' columns 1 and 2 are right-aligned with two decimals, e.g. 1234567.5 shows as 1,234,567.50. A
    ''' view with fewer than three columns fails into the log.
    ''' </summary>
    Private Sub DataViewReadOnly(dv As DataView)
        On Error GoTo L0
        Dim DataG As DataGridView = DataGridViewer

        If dv Is Nothing Then
            DataG.ReadOnly = True
            DataG.DataSource = Nothing
            labSummary.Text = "Total Records: 0"
        Else
            DataG.ReadOnly = True
            DataG.DataSource = dv

            DataG.Columns(0).Visible = False
            DataG.Columns(1).DefaultCellStyle.Format = "###,###,##0.00"
            DataG.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataG.Columns(2).DefaultCellStyle.Format = "###,###,##0.00"
            DataG.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight


            ' dv.Count is the number of rows left after the row filter, not the size of the whole
            ' table.
            labSummary.Text = "Total Records: " & dv.Count.ToString
        End If
        DataG = Nothing
        Exit Sub
L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Sub

    ''' <summary>
    ''' For each filter column, ToTable with distinct set copies the unique values in sorted order
    ''' and puts ALL at the top, e.g. Class_Desc1 values B, A, B give ALL, A, B. It returns True
    ''' only if all three combos are filled, and an error leaves it False.
    ''' </summary>
    Private Function SetView(ds As DataSet) As Boolean
        On Error GoTo L0
        SetView = False
        Dim dvMain As DataView = New DataView(ds.Tables(0))
        Dim dt As DataTable 'Define main table
        Dim drNew As DataRow 'Define the row data

        With Me.cboClassFilter
            dvMain.Sort = "Class_Desc1"
            dt = dvMain.ToTable(True, "Class_Desc1")

            drNew = dt.NewRow()
            drNew.Item(0) = "ALL"
            dt.Rows.InsertAt(drNew, 0)
            dt.AcceptChanges()

            .DataSource = dt
            .ValueMember = "Class_Desc1"
            ' Index 0 is always ALL, which RetrieveRecord treats as no filter because it only
            ' filters on an index above 0.
            .SelectedIndex = 0
        End With

        With Me.cboCategoryFilter
            dvMain.Sort = "Cat_Desc1"
            dt = dvMain.ToTable(True, "Cat_Desc1")

            drNew = dt.NewRow()
            drNew.Item(0) = "ALL"
            dt.Rows.InsertAt(drNew, 0)
            dt.AcceptChanges()

            .DataSource = dt
            .ValueMember = "Cat_Desc1"
            .SelectedIndex = 0
        End With

        With Me.cboDeptFilter
            dvMain.Sort = "Dept_Desc1"
            dt = dvMain.ToTable(True, "Dept_Desc1")

            drNew = dt.NewRow()
            drNew.Item(0) = "ALL"
            dt.Rows.InsertAt(drNew, 0)
            dt.AcceptChanges()

            .DataSource = dt
            .ValueMember = "Dept_Desc1"
            .SelectedIndex = 0
        End With

        SetView = True

        Exit Function

L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Function


    ''' <summary>
    ''' Each combo with a real value adds an AND clause, with single quotes doubled for the DataView
    ''' expression, and adds its column to the sort. The filter is set on the shared DefaultView
    ''' before it is bound to the grid.
    ''' </summary>
    Private Sub RetrieveRecord()
        On Error GoTo L0
        Dim sbRowFilter As StringBuilder = New StringBuilder()
        Dim sbSortFilter As StringBuilder = New StringBuilder()
        Dim dv As DataView

        If (cboCategoryFilter.SelectedIndex > 0) Then
            sbRowFilter.Append(" AND Cat_Desc1 = '" & cboCategoryFilter.Text.Replace("'", "''") & "' ")
            sbSortFilter.Append(", Cat_Desc1 ")
        End If

        If (cboClassFilter.SelectedIndex > 0) Then
            sbRowFilter.Append(" AND Class_Desc1 = '" & Me.cboClassFilter.Text.Replace("'", "''") & "' ")
            sbSortFilter.Append(", Class_Desc1 ")
        End If

        If (cboDeptFilter.SelectedIndex > 0) Then
            sbRowFilter.Append(" AND Dept_Desc1 = '" & Me.cboDeptFilter.Text.Replace("'", "''") & "' ")
            sbSortFilter.Append(", Dept_Desc1")
        End If

        dv = Me.g_dsResult.Tables(0).DefaultView
        ' Cleared first so that combos set back to ALL drop any filter left from an earlier call.
        dv.RowFilter = ""
        If (sbRowFilter.Length > 0) Then
            ' Removes the leading four-character " AND", e.g. " AND Cat_Desc1 = 'Food'  AND
            ' Dept_Desc1 = 'Bar' " becomes "Cat_Desc1 = 'Food'  AND Dept_Desc1 = 'Bar' ".
            sbRowFilter = sbRowFilter.Remove(0, 4)
            dv.RowFilter = sbRowFilter.ToString
        End If

        sbSortFilter.Append(", Quantity Desc")

        ' Drops the leading comma, so with only category filtered ", Cat_Desc1 , Quantity Desc"
        ' sorts by Cat_Desc1 then Quantity descending, and with no filter the sort is Quantity
        ' descending.
        sbSortFilter = sbSortFilter.Remove(0, 1)
        dv.Sort = sbSortFilter.ToString

        DataViewReadOnly(dv)


        Exit Sub

L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Sub

    Private Sub cboClassFilter_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboClassFilter.SelectedValueChanged
        ' All three combo handlers refilter only after the first view is built; the class combo
        ' listens to SelectedValueChanged and the other two to SelectedIndexChanged.
        If Me.m_bInitView Then
            RetrieveRecord()
        End If
    End Sub

    Private Sub cboCategoryFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCategoryFilter.SelectedIndexChanged
        If Me.m_bInitView Then
            RetrieveRecord()
        End If
    End Sub

    Private Sub cboDeptFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDeptFilter.SelectedIndexChanged
        If Me.m_bInitView Then
            RetrieveRecord()
        End If
    End Sub

    Private Sub butExport_Click(sender As Object, e As EventArgs) Handles butExport.Click
        On Error GoTo L0
        Dim sSavePath As String
        Dim colInvisible As Collection = New Collection
        Dim SFD0 As SaveFileDialog = Me.SFD

        SFD0.Filter = "csv files (*.csv)|*.csv"

        If SFD0.ShowDialog = Windows.Forms.DialogResult.OK Then

            SFD0.RestoreDirectory = True
            sSavePath = SFD0.FileName

            ' Collection keys are strings, so item 0 is stored under key "0" and the integer
            ' column index is looked up the same way; only column 0 is skipped, matching the
            ' column hidden in the grid.
            colInvisible.Add(0, 0)

            ' Exports the default view as currently filtered and sorted, not the whole result
            ' table.
            ExportToCSV(ViewToTable(g_dsResult.Tables(0).DefaultView), sSavePath, colInvisible)
        End If
        SFD0 = Nothing

        Exit Sub

L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Sub

    Private Function ViewToTable(dv As DataView) As DataTable
        On Error GoTo L0

        ' ToTable copies only the rows the view shows, in view order; on error the function
        ' returns Nothing after logging.
        ViewToTable = dv.ToTable

        Exit Function

L0:
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
    End Function

    ''' <summary>
    ''' Builds the whole file in memory: a header of quoted column names, then one line per row.
    ''' Each field is quoted with inner quotes doubled, e.g. He said "hi" becomes "He said ""hi""".
    ''' Columns whose index is in oColInvisible are left out.
    ''' </summary>
    Private Function ExportToCSV(dt As DataTable, sSavePath As String, oColInvisible As Collection) As Boolean
        On Error GoTo L0
        Dim bytCurrentCursor As Cursor = Cursor.Current
        Dim sw As System.IO.StreamWriter
        Dim sbData As StringBuilder = New StringBuilder()
        Dim sbColumnDef As StringBuilder = New StringBuilder()
        Dim sColumns As String

        bytCurrentCursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        'First append column name
        For intColIndex As Integer = 0 To dt.Columns.Count - 1
            If oColInvisible.Count > 0 And oColInvisible.Contains(intColIndex) Then
                Continue For
            Else
                sbColumnDef.Append(",""")
                sbColumnDef.Append(dt.Columns(intColIndex).ColumnName)
                sbColumnDef.Append("""")
            End If
        Next

        If sbColumnDef.Length > 0 Then
            ' Strips the comma placed before the first header name and ends the header line; each
            ' data line is trimmed the same way below.
            sbColumnDef = sbColumnDef.Remove(0, 1).Append(vbCrLf)
        End If

        'Second append data
        For intRowIndex As Integer = 0 To dt.Rows.Count - 1
            sColumns = ""

            For intColIndex As Integer = 0 To dt.Columns.Count - 1
                If (oColInvisible.Count > 0 And oColInvisible.Contains(intColIndex)) Then
                    Continue For
                Else
                    sColumns = sColumns & ",""" & dt.Rows(intRowIndex).Item(intColIndex).ToString.Replace("""", """""") & """"
                End If
            Next

            If sColumns.Length > 0 Then
                sColumns = sColumns.Substring(1)
            End If

            sbData.Append(sColumns & vbCrLf)
        Next

        ' Append False overwrites any existing file, and Encoding.Unicode writes UTF-16 text with
        ' a byte order mark.
        sw = New System.IO.StreamWriter(sSavePath, False, System.Text.Encoding.Unicode)

        sw.Write(sbColumnDef.ToString)
        sw.Write(sbData.ToString)

        sw.Close()

        Cursor.Current = bytCurrentCursor
        MsgBox("Export Success", MsgBoxStyle.Information)
        Exit Function

L0:
        ' Any failure while building or writing lands here, restoring the cursor and reporting the
        ' failure to the user after logging.
        WriteLog(Err.Description, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod().Name, EventLogType.ErrorType, LogLevel.LV_LOG_ERROR)
        Cursor.Current = bytCurrentCursor
        MsgBox("Export Failuire", MsgBoxStyle.Information)
    End Function
End Class
