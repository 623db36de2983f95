' Shared logic for date and time fields: reading the stored value as a Date, turning loose inputs
' into a Date for comparison, and formatting for display. The comparison methods convert the
' argument with pObj2Date and compare it with Fecha, so an empty field and an argument that cannot
' be converted both become the default Date. Display goes through the ToStringSolo methods, which
' take a format from MiCom when CONFIG_CULTURA is enabled and a fixed pattern otherwise, and can
' move the time into the employee's time zone. sHorario builds time-of-day slots keyed by minutes
' since midnight.
Imports _Comunes
''' <summary>
''' Base class for date and time fields. A field is valid only when it is empty or holds a
''' cALVAVEXFechaBase, and comparisons and formatting work on that wrapper's Fecha.
''' </summary>
<Serializable()> _
Public Class cDatoProcesoFechaBase
    Inherits cDatoProceso

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    ''' <summary>
    ''' A raw Date in ObjValor counts as invalid here, although Fecha can still read it.
    ''' </summary>
    Public Overrides ReadOnly Property EsValido() As Boolean
        Get
            If ObjValor Is Nothing Then Return True
            If ObjValor Is DBNull.Value Then Return True
            If TypeOf ObjValor Is cALVAVEXFechaBase Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' An empty or unrecognised value returns Nothing, which for Date is Date.MinValue; that is the
    ''' same result pObj2Date gives for input it cannot convert.
    ''' </summary>
    Public Overridable ReadOnly Property Fecha() As Date
        Get
            If ObjValor Is DBNull.Value OrElse ObjValor Is Nothing Then
                Return Nothing
            ElseIf TypeOf ObjValor Is cALVAVEXFechaBase Then
                Return DirectCast(ObjValor, cALVAVEXFechaBase).Fecha
            ElseIf TypeOf ObjValor Is Date Then
                Return CDate(ObjValor)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tests run in this order: Date, the four wrapper types, then strings and numbers. A numeric
    ''' string becomes a Long, and a non-numeric string is parsed with CDate if IsDate accepts it.
    ''' Numbers are then sorted by digit count into a wrapper, and the function calls itself on that
    ''' wrapper to read its Fecha. Anything else, including Nothing, returns the default Date.
    ''' </summary>
    Protected Function pObj2Date(ByVal Obj As Object) As Date
        Dim MiObj = Obj
        If TypeOf MiObj Is Date Then
            Return MiObj
        ElseIf TypeOf MiObj Is cALVAVEXFecha Then
            Return DirectCast(MiObj, cALVAVEXFecha).Fecha
        ElseIf TypeOf MiObj Is cALVAVEXFechaHora Then
            Return DirectCast(MiObj, cALVAVEXFechaHora).Fecha
        ElseIf TypeOf MiObj Is cALVAVEXFechaHoraSegundos Then
            Return DirectCast(MiObj, cALVAVEXFechaHoraSegundos).Fecha
        ElseIf TypeOf MiObj Is cALVAVEXHora Then
            Return DirectCast(MiObj, cALVAVEXHora).Fecha
        Else
            If TypeOf MiObj Is String Then
                If IsNumeric(MiObj) Then
                    MiObj = CLng(MiObj)
                ElseIf IsDate(MiObj) Then
                    Return CDate(MiObj)
                End If
            End If

            ' A non-string number has no leading zeros, so the Long 930 has 3 digits, matches no
            ' case and returns the default Date.
            If IsNumeric(MiObj) Then
                ' The digit count decides the type. For a string it is taken from the
                ' original text, so "0930" keeps 4 digits and is read as a time.
                Select Case If(TypeOf Obj Is String, CStr(Obj).Trim.Length, CLng(MiObj).ToString.Length)
                    ' 4 digits go to cALVAVEXHora, 8 to cALVAVEXFecha, 12 to cALVAVEXFechaHora and
                    ' 14 to cALVAVEXFechaHoraSegundos; any other length falls through to the
                    ' default Date.
                    Case 4
                        Return pObj2Date(New cALVAVEXHora(CLng(MiObj)))
                    Case 8
                        Return pObj2Date(New cALVAVEXFecha(CLng(MiObj)))
                    Case 12
                        Return pObj2Date(New cALVAVEXFechaHora(CLng(MiObj)))
                    Case 14
                        Return pObj2Date(New cALVAVEXFechaHoraSegundos(CLng(MiObj)))
                End Select
            End If
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Another cDatoProceso is unwrapped to its ObjValor and compared again. An empty field reads
    ''' as the default Date, so it equals any argument that pObj2Date cannot convert.
    ''' </summary>
    Public Overrides Function SoyIgualQue(ByVal Obj As Object) As Boolean
        If Obj Is Nothing And ObjValor Is Nothing Then
            Return True
        ElseIf TypeOf Obj Is cDatoProceso Then
            Return SoyIgualQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            Dim ObjDate As Date = pObj2Date(Obj)
            Try
                Return (Date.Compare(Fecha, ObjDate) = 0)
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function
    Public Overrides Function SoyMayorQue(ByVal Obj As Object) As Boolean
        ' Two Nothing values are equal, so they return False here, as they do in SoyMenorQue.
        If Obj Is Nothing And ObjValor Is Nothing Then
            Return False
        ElseIf TypeOf Obj Is cDatoProceso Then
            Return SoyMayorQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            ' Works like SoyIgualQue, with a strict greater-than on the converted Date.
            Dim ObjDate As Date = pObj2Date(Obj)
            Try
                Return (Date.Compare(Fecha, ObjDate) > 0)
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Mirror of SoyMayorQue, with a strict less-than.
    ''' </summary>
    Public Overrides Function SoyMenorQue(ByVal Obj As Object) As Boolean
        If Obj Is Nothing And ObjValor Is Nothing Then
            Return False
        ElseIf TypeOf Obj Is cDatoProceso Then
            Return SoyMenorQue(DirectCast(Obj, cDatoProceso).ObjValor)
        Else
            Dim ObjDate As Date = pObj2Date(Obj)
            Try
                Return (Date.Compare(Fecha, ObjDate) < 0)
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string when the value is missing, is an empty wrapper, or is not a
    ''' cALVAVEXFechaBase. Without conversion the wrapper formats itself. With conversion, the
    ''' stored Fecha is taken as a time in cTimeZoneInfo.LocalTimeZoneInfo, moved to UTC and then to
    ''' the zone of MiCom.MiEmpleadoObject, and the resulting Date is formatted.
    ''' </summary>
    Protected Overridable Function pToStringPreCulture(ByVal Formato As String, ByVal ConvertirAZonaHoraria As Boolean) As String
        Dim Fecha As cALVAVEXFechaBase
        If ObjValor Is Nothing OrElse ObjValor Is DBNull.Value Then
            Return String.Empty
        ElseIf TypeOf ObjValor Is cALVAVEXFechaBase Then
            Fecha = DirectCast(ObjValor, cALVAVEXFechaBase)
            If Fecha.IsNothing Then Return String.Empty
            If ConvertirAZonaHoraria Then
                Dim UTCTime As Date 'La fecha UTC
                Dim Utc As Date  'la Fecha empleado sobre el UTC
                UTCTime = Fecha.Fecha
                '1º tenemos que normalizar a UTC 
                Utc = cTimeZoneInfo.LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(UTCTime)
                '2º Convertimos la hora a MiZona Horaria
                Return MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(Utc).ToString(Formato)
            Else
                Return Fecha.ToString(Formato)
            End If
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Same steps as pToStringPreCulture; callers pass a format from MiCom here and a fixed pattern
    ''' there.
    ''' </summary>
    Protected Overridable Function pToStringByCulture(ByVal Formato As String, ByVal ConvertirAZonaHoraria As Boolean) As String
        Dim Fecha As cALVAVEXFechaBase
        If ObjValor Is Nothing OrElse ObjValor Is DBNull.Value Then
            Return String.Empty
        ElseIf TypeOf ObjValor Is cALVAVEXFechaBase Then
            Fecha = DirectCast(ObjValor, cALVAVEXFechaBase)
            If Fecha.IsNothing Then Return String.Empty
            'Comprobar si Convertir a la hora del empleado
            If ConvertirAZonaHoraria Then

                Dim UTCTime As Date 'La fecha UTC
                Dim Utc As Date 'la Fecha empleado sobre el UTC

                UTCTime = Fecha.Fecha
                '1º tenemos que normalizar a UTC 
                Utc = cTimeZoneInfo.LocalTimeZoneInfo.ConvertTimeZoneDateToUTC(UTCTime)
                '2º Convertimos la hora a MiZona Horaria
                Return MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(Utc).ToString(Formato)
            Else
                Return (Fecha.ToString(Formato))
            End If

        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' With CONFIG_CULTURA the format comes from MiCom, otherwise the fixed day/month/year pattern
    ''' is used; the hour methods below use the same switch.
    ''' </summary>
    Public Overridable Function ToStringSoloFecha(ByVal ConvertirAZonaHoraria As Boolean) As String
        If MiCom.Habilitado("CONFIG_CULTURA") Then

            Return pToStringByCulture(MiCom.FormatoFecha, ConvertirAZonaHoraria)
        Else
            Return pToStringPreCulture("dd/MM/yyyy", ConvertirAZonaHoraria)
        End If

    End Function

    Public Overridable Function ToStringSoloHora(ByVal ConvertirAZonaHoraria As Boolean) As String
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            Return pToStringByCulture(MiCom.FormatoHora, ConvertirAZonaHoraria)
        Else
            Return pToStringPreCulture("HH:mm", ConvertirAZonaHoraria)
        End If


    End Function
    Public Overridable Function ToStringSoloHoraConSegundos(ByVal ConvertirAZonaHoraria As Boolean) As String
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            Return pToStringByCulture(MiCom.FormatoHoraSegundos, ConvertirAZonaHoraria)
        Else
            Return pToStringPreCulture("HH:mm:ss", ConvertirAZonaHoraria)
        End If
    End Function
    Public Overridable Function Horario(ByVal Lapse As Integer, ByVal minvalueMinutes As Integer, ByVal maxvalueMinutes As Integer) As Dictionary(Of Integer, String)
        ' Labels the slots with the hour format taken from MiCom.
        Return sHorario(Lapse, minvalueMinutes, maxvalueMinutes, MiCom.FormatoHora)
    End Function
    ''' <summary>
    ''' Keys are minutes after midnight and values are the slot formatted with FormatoHora. For
    ''' example, Lapse 30 with no bounds gives EndValue 1415 and keys 0, 30 … 1410: 48 slots, the
    ''' last at 23:30. Bounds 480 and 1080 with Lapse 60 give 11 slots, from 08:00 to 18:00.
    ''' </summary>
    Public Shared Function sHorario(ByVal Lapse As Integer, ByVal minvalueMinutes As Integer, ByVal maxvalueMinutes As Integer, FormatoHora As String) As Dictionary(Of Integer, String)
        Dim Hdo As New Dictionary(Of Integer, String)
        ' A non-positive step falls back to 10 minutes. A step over 1443 becomes 1444, which
        ' leaves EndValue at 1 and yields only the slot at 0.
        If Lapse <= 0 Then Lapse = 10
        If Lapse > 1443 Then Lapse = 1444 ' asegurarnos que ponemos algo 
        Dim StartValue As Integer = 0
        Dim EndValue As Integer = 1445 - Lapse
        ' Bounds in the wrong order are both dropped; a bound of 0 or less, or one not below
        ' EndValue, is also ignored.
        If minvalueMinutes > 0 And maxvalueMinutes > 0 And minvalueMinutes > maxvalueMinutes Then
            minvalueMinutes = -1
            maxvalueMinutes = -1
        End If
        If minvalueMinutes > 0 And minvalueMinutes < EndValue Then StartValue = minvalueMinutes
        If maxvalueMinutes > 0 And maxvalueMinutes < EndValue Then EndValue = maxvalueMinutes
        For Time As Integer = StartValue To EndValue Step Lapse
            Dim Fecha As Date
            ' Nothing here is midnight of the default Date, so AddMinutes yields just the time of
            ' day.
            Fecha = Nothing
            'Coger la cultura del Objeto que lo invoca
            Hdo.Add(Time, (Fecha.AddMinutes(Time)).ToString(FormatoHora))
        Next
        Return Hdo
    End Function
End Class
