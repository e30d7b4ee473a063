' Stand-in for the CAD host's colour types (Autodesk.AutoCAD.Colors): a colour is by layer, by
' block, an index (ACI 0..256) or a true RGB colour.
Namespace Autodesk.AutoCAD.Colors

    ''' <summary>
    ''' The values present match the library enum, but its ByPen, LayerOff and LayerFrozen members
    ''' are absent from this stub.
    ''' </summary>
    Public Enum ColorMethod
        ByBlock = 193
        ByLayer = 192
        ByColor = 194
        ByAci = 195
        Foreground = 197
        None = 200
    End Enum

    ''' <summary>
    ''' The library class also exposes Red, Green, Blue and ColorValue, but this stub keeps the RGB
    ''' parts private and reveals them only through ToString.
    ''' </summary>
    Public NotInheritable Class Color
        Private mvarMethod As ColorMethod
        Private mvarIndex As Short
        Private mvarRed, mvarGreen, mvarBlue As Byte

        Private Sub New()
        End Sub

        Public Shared Function FromColorIndex(ByVal method As ColorMethod, ByVal index As Short) As Color
            Dim c As New Color()
            c.mvarIndex = index
            Select Case index
                Case 0 : c.mvarMethod = ColorMethod.ByBlock
                Case 256 : c.mvarMethod = ColorMethod.ByLayer
                Case Else : c.mvarMethod = If(method = ColorMethod.ByLayer OrElse method = ColorMethod.ByBlock, method, ColorMethod.ByAci)
            End Select
            Return c
        End Function
        Public Shared Function FromRgb(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Color
            Dim c As New Color()
            c.mvarMethod = ColorMethod.ByColor
            c.mvarRed = red : c.mvarGreen = green : c.mvarBlue = blue
            c.mvarIndex = -1
            Return c
        End Function
        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return mvarMethod
            End Get
        End Property
        ''' <summary>ACI index: 256 by layer, 0 by block, -1 for a true colour.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                Select Case mvarMethod
                    Case ColorMethod.ByLayer : Return 256
                    Case ColorMethod.ByBlock : Return 0
                    Case Else : Return mvarIndex
                End Select
            End Get
        End Property
        ''' <summary>Text form used by the drawing file: "BYLAYER", "BYBLOCK", an index, or "r,g,b".</summary>
        Public Overrides Function ToString() As String
            Select Case mvarMethod
                Case ColorMethod.ByLayer : Return "BYLAYER"
                Case ColorMethod.ByBlock : Return "BYBLOCK"
                Case ColorMethod.ByColor : Return mvarRed & "," & mvarGreen & "," & mvarBlue
                Case Else : Return mvarIndex.ToString()
            End Select
        End Function
        Friend Shared Function Parse(ByVal s As String) As Color
            Select Case s.ToUpperInvariant()
                Case "BYLAYER" : Return FromColorIndex(ColorMethod.ByLayer, 256)
                Case "BYBLOCK" : Return FromColorIndex(ColorMethod.ByBlock, 0)
            End Select
            Dim parts As String() = s.Split(","c)
            If parts.Length = 3 Then Return FromRgb(CByte(parts(0)), CByte(parts(1)), CByte(parts(2)))
            Return FromColorIndex(ColorMethod.ByAci, CShort(s))
        End Function
        Public Shared Operator =(ByVal a As Color, ByVal b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.ToString() = b.ToString()
        End Operator
        Public Shared Operator <>(ByVal a As Color, ByVal b As Color) As Boolean
            Return Not a = b
        End Operator
    End Class

End Namespace
