Imports System.Globalization
Imports System.Xml

Namespace _Comunes

    ''' <summary>
    ''' A length of time (TiempoCaducidad, TiempoAviso, TiempoPrevisto of processes and phases),
    ''' kept as text in the XML duration form ("P1DT4H" is one day and four hours). A year counts
    ''' 365 days and a month 30, as XmlConvert reads them. The zero length is the empty value.
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXTimeSpan

        Protected pTimeSpan As System.TimeSpan = System.TimeSpan.Zero

        ''' <summary>
        ''' Reads the XML duration form, or the TimeSpan form "d.hh:mm:ss". Empty or unreadable
        ''' text gives the empty value.
        ''' </summary>
        Public Sub New(ByVal Valor As String)
            If String.IsNullOrEmpty(Valor) Then Return
            Valor = Valor.Trim
            Try
                If Valor.StartsWith("P") OrElse Valor.StartsWith("-P") Then
                    pTimeSpan = XmlConvert.ToTimeSpan(Valor)
                Else
                    System.TimeSpan.TryParse(Valor, CultureInfo.InvariantCulture, pTimeSpan)
                End If
            Catch ex As FormatException
                pTimeSpan = System.TimeSpan.Zero
            End Try
        End Sub

        Public Sub New(ByVal Valor As cALVAVEXTimeSpan)
            If Valor IsNot Nothing Then pTimeSpan = Valor.TimeSpan
        End Sub

        Public Sub New(ByVal Anios As Integer, ByVal Meses As Integer, ByVal Dias As Integer, ByVal Horas As Integer, ByVal Minutos As Integer, ByVal Segundos As Integer)
            pTimeSpan = New System.TimeSpan(Anios * 365 + Meses * 30 + Dias, Horas, Minutos, Segundos)
        End Sub

        Public ReadOnly Property TimeSpan() As System.TimeSpan
            Get
                Return pTimeSpan
            End Get
        End Property

        Public ReadOnly Property IsNothing() As Boolean
            Get
                Return pTimeSpan = System.TimeSpan.Zero
            End Get
        End Property

        ''' <summary>The XML duration text, for example "PT4H" for four hours.</summary>
        Public Function ToXML() As String
            Return XmlConvert.ToString(pTimeSpan)
        End Function

    End Class

End Namespace
