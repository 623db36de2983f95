' Collects a queue of actions that a script produces as its result, each action being a
' lower-cased, trimmed action type plus optional string parameters. Each VALMELOR overload builds
' an item and returns it, so the caller can still change it. A type that cUtilCadena.IsNull
' rejects makes the overload return Nothing without queuing anything; any other item is appended
' to pAcciones. IsNull reports an empty result until at least one action is queued, and Acciones
' hands out the live list.
Imports _Comunes

Public Class cCalcResultadoScript_ConFuncionesComoResultado
    Inherits cCalcResultadoScript
    Protected pAcciones As New List(Of cCalcResultadoScript_Accion_Item)

    ''' <summary>
    ''' The array is stored as given, not copied, so later edits by the caller show through the
    ''' item; for example, a tipoAccion of " Abrir " is queued as "abrir".
    ''' </summary>
    Public Function VALMELOR(ByVal tipoAccion As String, ByVal parametros As String()) As cCalcResultadoScript_Accion_Item
        Dim lItem As New cCalcResultadoScript_Accion_Item
        If cUtilCadena.IsNull(tipoAccion) Then Return Nothing
        lItem.VALMELORSys = tipoAccion.ToLower.Trim
        lItem.VALMELORSysParam = parametros
        pAcciones.Add(lItem)
        Return lItem
    End Function

    ''' <summary>
    ''' The item is queued before its parameter is set. A Nothing parametro leaves
    ''' VALMELORSysParam unset rather than holding a one-element array.
    ''' </summary>
    Public Function VALMELOR(ByVal tipoAccion As String, ByVal parametro As String) As cCalcResultadoScript_Accion_Item
        Dim lItem As New cCalcResultadoScript_Accion_Item
        If cUtilCadena.IsNull(tipoAccion) Then Return Nothing
        lItem.VALMELORSys = tipoAccion.ToLower.Trim
        pAcciones.Add(lItem)
        If parametro Is Nothing Then Return lItem
        lItem.VALMELORSysParam = New String() {parametro}
        Return lItem
    End Function

    ''' <summary>
    ''' VALMELORSysParam is explicitly Nothing for an action queued without parameters.
    ''' </summary>
    Public Function VALMELOR(ByVal tipoAccion As String) As cCalcResultadoScript_Accion_Item
        Dim lItem As New cCalcResultadoScript_Accion_Item
        If cUtilCadena.IsNull(tipoAccion) Then Return Nothing
        lItem.VALMELORSys = tipoAccion.ToLower.Trim
        lItem.VALMELORSysParam = Nothing
        pAcciones.Add(lItem)
        Return lItem
    End Function

    ''' <summary>
    ''' Returns the same list the overloads append to, so items added or removed through it change
    ''' the result and IsNull.
    ''' </summary>
    Public ReadOnly Property Acciones As List(Of cCalcResultadoScript_Accion_Item)
        Get
            Return pAcciones
        End Get
    End Property

    Public Overrides ReadOnly Property IsNull As Boolean
        Get
            Return pAcciones.Count <= 0
        End Get
    End Property

    Public Class cCalcResultadoScript_Accion_Item
        Protected pTipoAccion As String
        Protected pParametros As String()

        Public Property VALMELORSys As String
            Get
                Return pTipoAccion
            End Get
            Set(value As String)
                pTipoAccion = value
            End Set
        End Property

        Public Property VALMELORSysParam As String()
            Get
                Return pParametros
            End Get
            Set(value As String())
                pParametros = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike VALMELOR, stores both values as given, without lower-casing or trimming the type.
        ''' </summary>
        Public Sub SetValue(ByVal aTipoAccion As String, ByVal aParametros As String())
            VALMELORSys = aTipoAccion
            VALMELORSysParam = aParametros
        End Sub
    End Class
End Class
