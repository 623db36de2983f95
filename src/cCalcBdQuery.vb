Option Explicit On

Imports _Comunes
Imports System.Data.SqlClient
Imports Microsoft.JScript

''' <summary>
''' esta clase se expone en JavaScript como "$dbQuery"
'''   Esta clase simula a una consulta que estamos construyendo. 
'''   Nosotros indicamos el SQL y los parametros mediante el evaluador y desde el codigo estatico, preguntamos
'''   mediante pParams si ya hay parametros introducidos
'''   Al evaluador le pasamos un QueqGen.
''' </summary>
''' <remarks></remarks>
Public Class cCalcBdQuery
    Protected pBd As cbasedatos
    Protected pQuery As String
    ''' <summary>
    ''' Keyed by the lower-cased, trimmed name, so "Id " and "ID" are one entry and the later add
    ''' replaces the earlier.
    ''' </summary>
    Protected pParemeters As New Dictionary(Of String, cQueryGen.cParam)

    Public Sub New(ByVal aBd As cbasedatos)
        pBd = aBd
    End Sub


    Public Property sql() As String
        Get
            Return pQuery
        End Get
        Set(ByVal Value As String)
            pQuery = Value
        End Set
    End Property
    Public ReadOnly Property paramters() As Dictionary(Of String, cQueryGen.cParam)
        Get
            Return pParemeters
        End Get
    End Property
    Public Function addParam(ByVal name As String, ByVal value As Object) As cQueryGen.cParam
        Return addParam(New cQueryGen.cParam(name, value))
    End Function
    Public Function addParam(ByVal param As cQueryGen.cParam) As cQueryGen.cParam
        If param Is Nothing Then
            Return Nothing
        Else
            If cUtilCadena.IsNull(param.Nombre) Then
                Return Nothing
            Else
                ' The name is normalized on the passed object itself, so a caller holding that
                ' cParam sees the changed name. A null or empty name returns Nothing and stores
                ' nothing.
                param.Nombre = param.Nombre.ToLower.Trim
                pParemeters(param.Nombre) = param
                Return param
            End If
        End If
    End Function
    Public Function addParamStr(ByVal name As String, ByVal value As String) As cQueryGen.cParam
        Return addParam(New cQueryGen.cParam(name, value, cQueryGen.eTipoDato.cadena))
    End Function
    Public Function addParamText(ByVal name As String, ByVal value As String) As cQueryGen.cParam
        Return addParam(New cQueryGen.cParam(name, value, cQueryGen.eTipoDato._Memo))
    End Function
    Public Function addParamInt(ByVal name As String, ByVal value As Long) As cQueryGen.cParam
        Return addParam(New cQueryGen.cParam(name, value, cQueryGen.eTipoDato.entero))
    End Function
    Public Function addParamDecimal(ByVal name As String, ByVal value As Double) As cQueryGen.cParam
        ' CDec throws OverflowException for NaN, infinities and values beyond the Decimal range.
        Return addParamDecimal(name, CDec(value))
    End Function
    Public Function addParamDecimal(ByVal name As String, ByVal value As Decimal) As cQueryGen.cParam
        Return addParam(New cQueryGen.cParam(name, value, cQueryGen.eTipoDato.decimales))
    End Function
    Public Function addParamBoolean(ByVal name As String, ByVal value As Boolean) As cQueryGen.cParam
        ' Booleans are stored as entero 1 or 0.
        Return addParam(New cQueryGen.cParam(name, IIf(value, 1, 0), cQueryGen.eTipoDato.entero))
    End Function

    ''' <summary>
    ''' Debe incluir el formato yyyyMMdd y no puede ser de forma preconfigurada. hh:mm:ss
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="value"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function addParamDate(ByVal name As String, ByVal value As Object, ByVal format As String) As cQueryGen.cParam
        Dim _fecha As cALVAVEXFecha

        ' The formatted date becomes a number through CLng, so the format must produce only
        ' digits. Separators such as "-" or ":" make the conversion throw.
        If (cUtilCadena.IsNull(format)) Then format = "yyyyMMdd"
        _fecha = New cALVAVEXFecha(value, "dd/MM/yyyy", Nothing)
        ' The value is a Long: the 14 digits of yyyyMMddHHmmss fit there but would overflow an
        ' Integer.
        Return addParam(New cQueryGen.cParam(name, CLng(_fecha.ToString(format)), cQueryGen.eTipoDato.entero))
    End Function

    Public Function addParamDate(ByVal name As String, ByVal value As Object) As cQueryGen.cParam
        Return addParamDate(name, value, "yyyyMMdd")
    End Function

    Public Function addParamDateHour(ByVal name As String, ByVal value As Object) As cQueryGen.cParam
        Return addParamDate(name, value, "yyyyMMddHHmm")
    End Function

    ''' <summary>
    ''' Incluye segundos. En milesimas no, porque al evaluador javascript solo le pasamos fechas de tipo cCalcFecha y no soporta las milesimas.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function addParamDateHourSeg(ByVal name As String, ByVal value As Object) As cQueryGen.cParam
        Return addParamDate(name, value, "yyyyMMddHHmmss")
    End Function
End Class
