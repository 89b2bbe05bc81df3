' Stand-in for the CAD host's API (Teigha.Colors and Teigha.Runtime): colours and class descriptors.
Namespace Teigha.Colors

    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    <Serializable>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short

        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method
            ColorIndex = index
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(method, index)
        End Function
    End Class

End Namespace

Namespace Teigha.Runtime

    ''' <summary>The run-time class of a drawing object: its class name and DXF name.</summary>
    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String

        Friend Sub New(name As String, dxfName As String)
            Me.Name = name
            Me.DxfName = dxfName
        End Sub
    End Class

End Namespace
