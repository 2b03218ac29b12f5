' Requests item details from a web service proxy for a comma-separated list, sending a hex
' checksum derived by XOR as the list's final element. The constructor sets the proxy's URL and
' timeout. ShowItemDetailByResvGUID then builds the checksum, splits the list and passes it with a
' DataSet reference to the service. Errors are stored in the message fields and read back through
' GetErrNumber and GetErrDescription, not thrown.
Option Strict Off
Option Explicit On
Imports System.Web.Services

Public Class clsWebSvrInterface

    Private m_oINFOWeb As INFOWebSvr.Service
    Private m_lErrNo As Long
    Private m_sErrDescription As String
    Private m_sKey As String = "YOUR_CHECKSUM_KEY"
    Private Enum ErrNo
        INTERNAL_ERR = -99
        FAIL_TO_GEN_CHECKSUM = 90001
        NO_RECORD_RETRIEVED = 90002
        WEB_LOC_IS_EMPTY = 90003
        INFO_ERR = 90004
    End Enum

    ''' <summary>
    ''' Both arguments are late-bound and converted with CStr and CInt. If a conversion fails, only
    ''' the description is stored and construction still completes, so callers should check
    ''' GetErrDescription.
    ''' </summary>
    Public Sub New( _
            ByVal sWebSvrPath As Object, _
            ByVal lTimeoutLimit As Object)
        On Error GoTo ErrHandler

        If m_oINFOWeb Is Nothing Then
            m_oINFOWeb = New INFOWebSvr.Service
            m_oINFOWeb.Url = CStr(sWebSvrPath)
            'timeout in miliseconds
            m_oINFOWeb.Timeout = CInt(lTimeoutLimit)
        End If
        Exit Sub
        '------------------------------------------------------------
ErrHandler:
        m_sErrDescription = Err.Description
    End Sub

    Public Function ShowItemDetailByResvGUID(ByVal sList As String) As Data.DataSet
        Dim sCheckSum As String
        Dim arrList() As String
        Dim ds As Data.DataSet
        Dim sErrMsg As String

        On Error GoTo ErrHandler

        ds = Nothing

        sCheckSum = CheckSumXor(sList)

        If sCheckSum = "" Then
            MsgBox("Fail to send resv reference no.")
            m_sErrDescription = "Fail to generate the check sum"
            Exit Function
        End If

        ' The checksum becomes the last array item, so "A,B" with checksum "0F0F" splits into
        ' three items.
        sList = sList & "," & sCheckSum

        arrList = sList.Split(",")

        ' The proxy fills ds by reference; the returned message is kept only when ds comes back
        ' Nothing.
        sErrMsg = m_oINFOWeb.GetItemDetails(arrList, ds)

        If ds Is Nothing Then
            If sErrMsg.Length = 0 Then
                m_sErrDescription = "Dataset = nothing is returned by INFO"
            Else
                m_sErrDescription = sErrMsg
            End If
        End If

        Return ds

ErrHandler:
        MsgBox(Err.Description)
        SetErrMsg(Err.Number, Err.Description)

        Return Nothing
    End Function

    Private Function CheckSumXor(ByVal sBody As String) As String
        Dim byBody() As Byte
        Dim byKey() As Byte
        Dim byCheckSum() As Byte
        Dim lLenOfKey As Integer
        Dim lCurrentPosition As Integer
        Dim iKeyIdx As Integer
        Dim bContinue As Boolean

        lLenOfKey = 32
        byBody = System.Text.Encoding.Unicode.GetBytes(sBody)
        byKey = System.Text.Encoding.Unicode.GetBytes(m_sKey)
        ReDim byCheckSum(lLenOfKey)
        lCurrentPosition = 0

        On Error GoTo ErrHandler

        bContinue = True

        While bContinue = True
            ' Each key byte is XORed with the body byte at the same offset in the current
            ' key-length window, so the key array folds the body window by window. With a 4-byte
            ' key and a 6-byte body, bytes 0-3 go into key bytes 0-3, then bytes 4-5 into key
            ' bytes 0-1. An empty body raises an index error, which returns "".
            For iKeyIdx = 0 To byKey.Length - 1
                byKey(iKeyIdx) = Convert.ToByte(Convert.ToInt32(byBody(lCurrentPosition + iKeyIdx)) Xor Convert.ToInt32(byKey(iKeyIdx)))
                If lCurrentPosition + iKeyIdx >= byBody.Length - 1 Then
                    bContinue = 0
                    Exit For
                End If
            Next
            lCurrentPosition = lCurrentPosition + byKey.Length
        End While
        CheckSumXor = Byte2Hex(byKey)
        Exit Function
        '------------------------------------------------------------
ErrHandler:
        CheckSumXor = ""
        m_sErrDescription = Err.Description
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, so 10 gives "0A".
    ''' </summary>
    Private Function Byte2Hex(ByVal bytes() As Byte) As String
        Dim sReturn As String = ""
        For i As Long = 0 To bytes.Length - 1
            sReturn = sReturn & bytes(i).ToString("X2")
        Next i

        Return sReturn
    End Function

    ''' <summary>
    ''' Copies the active Err object's number and description into the fields the getters expose.
    ''' </summary>
    Private Sub SetErrMsg(ByVal lErr As Long, ByVal sErr As String)
        m_lErrNo = Err.Number
        m_sErrDescription = Err.Description
    End Sub

    Public Function GetErrNumber() As Long
        GetErrNumber = m_lErrNo
    End Function

    Public Function GetErrDescription() As String
        GetErrDescription = m_sErrDescription
    End Function


End Class
