' Stand-in for the CAD host's .NET API: entity and layer colours.
Namespace Teigha.Colors

    Public Enum ColorMethod
        ByLayer
        ByBlock
        ByColor
        ByAci
    End Enum

    ''' <summary>
    ''' A true colour, a colour index (ACI) or ByLayer/ByBlock, which have no RGB of their own (0, 0, 0).
    ''' </summary>
    <Serializable>
    Public Class Color
        Private pMethod As ColorMethod
        Private pR, pG, pB As Byte

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color With {.pMethod = ColorMethod.ByColor, .pR = red, .pG = green, .pB = blue}
        End Function

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Dim c As New Color With {.pMethod = method}
            If method = ColorMethod.ByAci Then
                Dim rgb() As Integer = AciRgb(index)
                c.pR = CByte(rgb(0)) : c.pG = CByte(rgb(1)) : c.pB = CByte(rgb(2))
            End If
            Return c
        End Function

        ''' <summary>
        ''' Indexes 1-9 and the greys 250-255 as in the standard palette; 10-249 run through the hues
        ''' in steps of 15 degrees, even indexes full and odd ones half saturated, darker towards the
        ''' end of each ten (an approximation of the standard palette).
        ''' </summary>
        Private Shared Function AciRgb(i As Integer) As Integer()
            Select Case i
                Case 1 To 9
                    Dim t As Integer() = {255, 0, 0, 255, 255, 0, 0, 255, 0, 0, 255, 255, 0, 0, 255,
                                          255, 0, 255, 255, 255, 255, 128, 128, 128, 192, 192, 192}
                    Return {t(3 * i - 3), t(3 * i - 2), t(3 * i - 1)}
                Case 250 To 255
                    Dim g As Integer = {51, 91, 132, 173, 214, 255}(i - 250)
                    Return {g, g, g}
                Case 10 To 249
                    Dim h As Double = ((i \ 10) - 1) * 15 / 60.0
                    Dim v As Double = {1, 1, 0.8, 0.8, 0.6, 0.6, 0.5, 0.5, 0.3, 0.3}(i Mod 10) * 255
                    Dim s As Double = If(i Mod 2 = 0, 1, 0.5)
                    Dim f As Double = h - Math.Floor(h)
                    Dim p = v * (1 - s), q = v * (1 - s * f), t = v * (1 - s * (1 - f))
                    Dim k As Integer = (CInt(Math.Floor(h)) Mod 6) * 3
                    Dim rgb As Double() = {v, t, p, q, v, p, p, v, t, p, q, v, t, p, v, v, p, q}
                    Return {CInt(rgb(k)), CInt(rgb(k + 1)), CInt(rgb(k + 2))}
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(i), "Colour index " & i & " is not in the palette")
            End Select
        End Function

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return pMethod = ColorMethod.ByLayer
            End Get
        End Property
        Public ReadOnly Property Red As Byte
            Get
                Return pR
            End Get
        End Property
        Public ReadOnly Property Green As Byte
            Get
                Return pG
            End Get
        End Property
        Public ReadOnly Property Blue As Byte
            Get
                Return pB
            End Get
        End Property
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return System.Drawing.Color.FromArgb(pR, pG, pB)
            End Get
        End Property
    End Class

End Namespace
