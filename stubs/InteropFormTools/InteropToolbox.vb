' Stand-in for the Interop Forms Toolkit runtime (Microsoft.InteropFormTools): only the InteropToolbox that My/m.InteropToolbox.vb creates.
Namespace Microsoft.InteropFormTools

    ''' <summary>
    ''' The toolkit's helper that the control holds as My.InteropToolbox; nothing in the control calls a member of it.
    ''' </summary>
    Public Class InteropToolbox
    End Class

End Namespace
