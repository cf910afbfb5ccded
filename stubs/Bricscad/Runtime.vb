' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.Runtime and Teigha.Colors): its exception,
' the attribute that marks a command, and colours.
Namespace Teigha.Runtime

    Public Class Exception
        Inherits System.Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>Marks a method as the command GlobalName, which the host runs by that name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(GlobalName As String)
            Me.GlobalName = GlobalName
        End Sub
    End Class

End Namespace

Namespace Teigha.Colors

    Public Enum ColorMethod
        ByBlock = 193
        ByLayer = 192
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>A colour by layer, by block, by index (ACI) or by red, green and blue.</summary>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

        Public Shared Function FromColorIndex(ColorMethod As ColorMethod, ColorIndex As Short) As Color
            Return New Color With {._ColorMethod = ColorMethod, ._ColorIndex = ColorIndex}
        End Function
        Public Shared Function FromRgb(Red As Byte, Green As Byte, Blue As Byte) As Color
            Return New Color With {._ColorMethod = ColorMethod.ByColor, ._Red = Red, ._Green = Green, ._Blue = Blue}
        End Function
        Public Overrides Function ToString() As String
            Select Case ColorMethod
                Case ColorMethod.ByLayer
                    Return "BYLAYER"
                Case ColorMethod.ByBlock
                    Return "BYBLOCK"
                Case ColorMethod.ByAci
                    Return ColorIndex.ToString
            End Select
            Return Red & "," & Green & "," & Blue
        End Function
    End Class

End Namespace
