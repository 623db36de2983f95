Imports System.Drawing

Namespace _Comunes

    ''' <summary>
    ''' Font and colour of a field, label or design element as the form designer stores them: the
    ''' font as its text and the colour as an OLE colour number (0x00BBGGRR, 0 is black).
    ''' </summary>
    <Serializable()>
    Public Class cUtilFuente

        Protected pFuente As String = String.Empty
        Protected pColor As Nullable(Of Color) = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal aFuente As String)
            pFuente = If(aFuente, String.Empty).Trim
        End Sub

        ''' <summary>
        ''' The font text given to the constructor.
        ''' </summary>
        Public ReadOnly Property Fuente() As String
            Get
                Return pFuente
            End Get
        End Property

        ''' <summary>
        ''' Sets the colour from a stored value: an OLE colour number (or its text), an HTML colour
        ''' ("#RRGGBB" or a colour name). Nothing, DBNull, an empty text or an unreadable value
        ''' leave the font without colour.
        ''' </summary>
        Public WriteOnly Property Set_FontColor() As Object
            Set(ByVal value As Object)
                pColor = Nothing
                If value Is Nothing OrElse value Is DBNull.Value Then Return
                Dim Texto As String = value.ToString.Trim
                If Texto = String.Empty Then Return
                Try
                    If IsNumeric(Texto) Then
                        pColor = ColorTranslator.FromOle(CInt(Val(Texto)))
                    Else
                        pColor = ColorTranslator.FromHtml(Texto)
                    End If
                Catch ex As Exception
                    pColor = Nothing
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The colour, or Nothing when none was set.
        ''' </summary>
        Public ReadOnly Property FontColor() As Nullable(Of Color)
            Get
                Return pColor
            End Get
        End Property

        ''' <summary>
        ''' The colour as the OLE number that is stored; 0 when none was set.
        ''' </summary>
        Public ReadOnly Property int_FontColor() As Integer
            Get
                If Not pColor.HasValue Then Return 0
                Return ColorTranslator.ToOle(pColor.Value)
            End Get
        End Property

    End Class

End Namespace
