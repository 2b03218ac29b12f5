' Client proxy for a SOAP service: Service sends GetItemDetails a string array and a DataSet, and
' gets back a string result and a replacement DataSet. The endpoint comes from application
' settings when the object is built. The shadowing Url and UseDefaultCredentials properties share
' a flag, so default credentials that were switched on automatically for a localhost endpoint are
' dropped again when the URL moves elsewhere. The asynchronous path goes through InvokeAsync to a
' cached callback, which wraps the raw results in GetItemDetailsCompletedEventArgs and raises
' GetItemDetailsCompleted; reading that object's properties rethrows any error or cancellation.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace INFOWebSvr
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://quameza.com/infowebservices/")>  _
    Partial Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first asynchronous call and reused afterwards, so every InvokeAsync for
        ''' this operation ends in the same handler.
        ''' </summary>
        Private GetItemDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the endpoint was not local
        ''' at construction; while it is False, the Url setter may switch default credentials off
        ''' again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = Global.frmInteropShowCheckDetails.My.MySettings.Default.frmInteropShowCheckDetails_INFOWebSvr_Service
            ' A localhost endpoint gets the current Windows credentials, but the flag stays False
            ' so that a later non-local URL can undo the choice.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are switched off only when they were set automatically: the current
                ' URL is local, nobody has assigned UseDefaultCredentials, and the new URL is not
                ' local. Moving from localhost on port 8080 to a remote host drops them; moving
                ' between two local URLs keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetItemDetailsCompleted As GetItemDetailsCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://quameza.com/infowebservices/GetItemDetails", RequestNamespace:="http://quameza.com/infowebservices/", ResponseNamespace:="http://quameza.com/infowebservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetItemDetails(ByVal resvGUIDList() As String, ByRef dsData As DataSet) As String
            ' Invoke returns the return value at index 0 and the ByRef DataSet at index 1, and the
            ' caller's reference is then replaced by the DataSet from the response.
            Dim results() As Object = Me.Invoke("GetItemDetails", New Object() {resvGUIDList, dsData})
            dsData = CType(results(1),DataSet)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetItemDetailsAsync(ByVal resvGUIDList() As String, ByVal dsData As DataSet)
            Me.GetItemDetailsAsync(resvGUIDList, dsData, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetItemDetailsAsync(ByVal resvGUIDList() As String, ByVal dsData As DataSet, ByVal userState As Object)
            If (Me.GetItemDetailsOperationCompleted Is Nothing) Then
                Me.GetItemDetailsOperationCompleted = AddressOf Me.OnGetItemDetailsOperationCompleted
            End If
            ' Unlike the synchronous call, the updated DataSet is not written back to the caller;
            ' it arrives only through dsData on the event arguments. userState identifies the call
            ' for CancelAsync.
            Me.InvokeAsync("GetItemDetails", New Object() {resvGUIDList, dsData}, Me.GetItemDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetItemDetailsOperationCompleted(ByVal arg As Object)
            ' The completion is raised only when something is subscribed; with no subscribers,
            ' results and errors are dropped.
            If (Not (Me.GetItemDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetItemDetailsCompleted(Me, New GetItemDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' A URL counts as local when its host is localhost in any letter case and its port is 1024
        ''' or higher; localhost on the default port 80 gives False. Nothing and String.Empty give
        ''' False before parsing, while any other string that is not an absolute URI makes the Uri
        ''' constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetItemDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetItemDetailsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetItemDetailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This throws if the call failed or was cancelled, so the results array is read
                ' only after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property dsData() As DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),DataSet)
            End Get
        End Property
    End Class
End Namespace
