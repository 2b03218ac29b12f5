Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms.ApplicationContext
Imports System.Resources

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.
<Assembly: CLSCompliant(True)> 

' Not not make vb6 component visible but code compliant with MS checking tool .
<Assembly: ComVisible(False)>

''' <summary>
'''   Custom exception class for Com registration errors in Managed components for COM+.
''' </summary>
<Serializable()> Public Class ComRegistrationException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
