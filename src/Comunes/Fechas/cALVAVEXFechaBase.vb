Imports System.Globalization

Namespace _Comunes

    ''' <summary>
    ''' Base of the date and time values. It holds one Date; Date.MinValue (the value of a Date
    ''' set to Nothing) is the empty date, so IsNothing is True for it.
    ''' In the database dates travel as digit stamps whose length gives their form:
    ''' up to 4 digits HHmm (930 is 09:30), 8 yyyyMMdd, 12 yyyyMMddHHmm and 14 yyyyMMddHHmmss.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class cALVAVEXFechaBase

        Protected pFecha As Date = Date.MinValue

        ''' <summary>
        ''' Reads a Date, another date value, a numeric stamp (number or digit text), or a text in
        ''' Formato (optionally followed by " HH:mm" or " HH:mm:ss") or in the Cultura's own form.
        ''' Nothing, DBNull, empty text, 0 and anything that cannot be read give the empty date.
        ''' </summary>
        Protected Sub New(ByVal Valor As Object, ByVal Formato As String, ByVal Cultura As IFormatProvider)
            pFecha = pObj2Fecha(Valor, Formato, Cultura)
        End Sub

        Public Property Fecha() As Date
            Get
                Return pFecha
            End Get
            Set(ByVal value As Date)
                pFecha = value
            End Set
        End Property

        Public ReadOnly Property IsNothing() As Boolean
            Get
                Return pFecha = Date.MinValue
            End Get
        End Property

        ''' <summary>True for Nothing, DBNull and an empty date value.</summary>
        Public Shared Function IsNothingOrNull(ByVal Obj As Object) As Boolean
            If Obj Is Nothing OrElse Obj Is DBNull.Value Then Return True
            If TypeOf Obj Is cALVAVEXFechaBase Then Return DirectCast(Obj, cALVAVEXFechaBase).IsNothing
            Return False
        End Function

        Public ReadOnly Property Dia() As Integer
            Get
                Return pFecha.Day
            End Get
        End Property

        Public ReadOnly Property Mes() As Integer
            Get
                Return pFecha.Month
            End Get
        End Property

        Public ReadOnly Property Anio() As Integer
            Get
                Return pFecha.Year
            End Get
        End Property

        ''' <summary>Setting the hour keeps the day, the minutes and the seconds.</summary>
        Public Property Hora() As Integer
            Get
                Return pFecha.Hour
            End Get
            Set(ByVal value As Integer)
                pFecha = pFecha.Date.Add(New TimeSpan(value, pFecha.Minute, pFecha.Second))
            End Set
        End Property

        Public Property Minuto() As Integer
            Get
                Return pFecha.Minute
            End Get
            Set(ByVal value As Integer)
                pFecha = pFecha.Date.Add(New TimeSpan(pFecha.Hour, value, pFecha.Second))
            End Set
        End Property

        Public ReadOnly Property Segundo() As Integer
            Get
                Return pFecha.Second
            End Get
        End Property

        ''' <summary>The day alone, at midnight.</summary>
        Public Function Truncar() As Date
            Return pFecha.Date
        End Function

        ''' <summary>
        ''' Formats the date as Date.ToString does; the empty date gives an empty string.
        ''' </summary>
        Public Overloads Function ToString(ByVal Formato As String) As String
            If IsNothing Then Return String.Empty
            Return pFecha.ToString(Formato)
        End Function

        ''' <summary>
        ''' Turns a value into a Date following the rules of the constructor.
        ''' </summary>
        Protected Shared Function pObj2Fecha(ByVal Valor As Object, ByVal Formato As String, ByVal Cultura As IFormatProvider) As Date
            If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return Date.MinValue
            If TypeOf Valor Is Date Then Return CDate(Valor)
            If TypeOf Valor Is cALVAVEXFechaBase Then Return DirectCast(Valor, cALVAVEXFechaBase).Fecha
            Select Case Type.GetTypeCode(Valor.GetType)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return pSello2Fecha(Decimal.Truncate(Convert.ToDecimal(Valor)).ToString(CultureInfo.InvariantCulture))
            End Select

            Dim Texto As String = Valor.ToString.Trim
            If Texto = String.Empty Then Return Date.MinValue
            Dim Numero As Long
            If Long.TryParse(Texto, NumberStyles.None, CultureInfo.InvariantCulture, Numero) Then Return pSello2Fecha(Numero.ToString(CultureInfo.InvariantCulture))

            Dim Resultado As Date
            If Cultura Is Nothing Then Cultura = CultureInfo.CurrentCulture
            If Not String.IsNullOrEmpty(Formato) Then
                Dim Formatos() As String = {Formato, Formato & " HH:mm", Formato & " HH:mm:ss"}
                For Each Proveedor As IFormatProvider In New IFormatProvider() {CultureInfo.InvariantCulture, Cultura}
                    If Date.TryParseExact(Texto, Formatos, Proveedor, DateTimeStyles.AllowWhiteSpaces, Resultado) Then Return Resultado
                Next
            End If
            If Date.TryParse(Texto, Cultura, DateTimeStyles.AllowWhiteSpaces, Resultado) Then Return Resultado
            Return Date.MinValue
        End Function

        ''' <summary>
        ''' Reads a digit stamp by its length: up to 4 HHmm (on Date.MinValue's day), 8 yyyyMMdd,
        ''' 12 yyyyMMddHHmm, 14 yyyyMMddHHmmss. Other lengths and impossible dates give Date.MinValue.
        ''' </summary>
        Protected Shared Function pSello2Fecha(ByVal Sello As String) As Date
            Dim Formato As String
            Select Case Sello.Length
                Case Is <= 4 : Sello = Sello.PadLeft(4, "0"c) : Formato = "HHmm"
                Case 8 : Formato = "yyyyMMdd"
                Case 12 : Formato = "yyyyMMddHHmm"
                Case 14 : Formato = "yyyyMMddHHmmss"
                Case Else : Return Date.MinValue
            End Select
            Dim Resultado As Date
            If Date.TryParseExact(Sello, Formato, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, Resultado) Then Return Resultado
            Return Date.MinValue
        End Function

    End Class

End Namespace
