''' <summary>
''' Does the host's part: holds the control, calls Init with the settings of App.config, then
''' GetCheckDetails with the reservation GUIDs given on the command line.
''' </summary>
Public Class ExampleHost
    Inherits Form

    Private ReadOnly ctlDetails As New frmInteropShowCheckDetails.InteropUserControl
    Private ReadOnly m_sList As String

    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New ExampleHost(String.Join(",", args)))
    End Sub

    Public Sub New(ByVal sList As String)
        m_sList = sList
        Text = "Check Details"
        ClientSize = ctlDetails.Size
        Controls.Add(ctlDetails)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Dim oSettings = ConfigurationManager.AppSettings
        ctlDetails.Init(Environment.CurrentDirectory & "\", oSettings("LogPath"), CInt(oSettings("ArchivePeriod")), CInt(oSettings("LogLevel")), _
            oSettings("AppName"), oSettings("WebServiceUrl"), CInt(oSettings("WebServiceTimeout")))
        ctlDetails.GetCheckDetails(m_sList)
    End Sub

End Class
