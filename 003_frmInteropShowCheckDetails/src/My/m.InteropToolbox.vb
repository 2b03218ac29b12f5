Namespace My

    ''' <summary>
    ''' Provides the InteropToolbox instance anywhere in the code.
    ''' </summary>
    Friend Module MyInteropToolbox

        Private _toolbox As Microsoft.InteropFormTools.InteropToolbox = New Microsoft.InteropFormTools.InteropToolbox

        ''' <summary>
        ''' Gets the InteropHelper instance.
        ''' </summary>
        Public ReadOnly Property InteropToolbox() As Microsoft.InteropFormTools.InteropToolbox
            Get
                Return _toolbox
            End Get
        End Property
    End Module

End Namespace
