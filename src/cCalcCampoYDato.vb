' Exposes a process field and its data to scripts as one object with lowercase properties. A field
' entry (pC) and its data (pD) are paired, and either constructor fills the missing side from the
' one it is given. Getters read from pC or pD, and fall back to fixed defaults when that side is
' Nothing. Setters write to the same object and copy the value into the associated result
' (pResultadoAsociado) when there is one; when the side is Nothing they do nothing. The
' Spanish-named properties at the end only delegate to the English ones, so both names behave the
' same.
Imports System.Web.Script.Serialization
Imports _Comunes


Public Class cCalcCampoYDato
    Protected pC As cCatalogProcesoCampo
    Protected pD As cDatoProceso
    Protected pResultadoAsociado As cCalcResultadoScript_Campo

    ''' <summary>
    ''' pD comes from the field's MiDatoProceso; with a Nothing field both sides stay Nothing, so
    ''' value reads Nothing and isNull reads True.
    ''' </summary>
    Sub New(ByVal aCampo As cCatalogProcesoCampo, ByRef aResultadoCampo As cCalcResultadoScript_Campo)
        pC = aCampo
        pResultadoAsociado = aResultadoCampo
        If pC IsNot Nothing Then pD = pC.MiDatoProceso
    End Sub
    Sub New(ByVal aDato As cDatoProceso, ByVal aResultadoCampo As cCalcResultadoScript_Campo)
        pD = aDato
        pResultadoAsociado = aResultadoCampo
        ' When no field is found, label, enabled, visible and required return their defaults and
        ' ignore writes, while value and isNull still work through pD.
        If pD IsNot Nothing Then pC = pD.IntentaEncontrarElCampo
        'Es que no existe el Campo!!! Seguro que es un valor tipo: @xxxx
    End Sub

    Public ReadOnly Property haschange() As Boolean
        Get
            ' Reads pD with no Nothing check, so it needs an instance whose pD was set by a
            ' constructor.
            Return pD.check_HaCambiado()
        End Get
    End Property

    Public Property value() As Object
        Get
            If pD Is Nothing Then
                Return Nothing
            Else
                ' Reads pObj2JSvalue, which is a different member from the ObjValor that the
                ' setter writes.
                Return pD.pObj2JSvalue
            End If
        End Get
        Set(ByVal valor As Object)
            If pD Is Nothing Then
            Else
                ' The raw assigned value goes both to the data and to the result, so the result
                ' records exactly what the script assigned.
                pD.ObjValor = valor
                If pResultadoAsociado IsNot Nothing Then
                    pResultadoAsociado.value = valor
                End If
            End If
        End Set
    End Property

    Public Property label() As String
        Get
            If pC Is Nothing Then
                Return String.Empty
            Else
                Return pC.Titulo
            End If
        End Get
        Set(ByVal valor As String)
            If pC Is Nothing Then
            Else
                pC.Titulo = valor
                If pResultadoAsociado IsNot Nothing Then
                    pResultadoAsociado.label = valor
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property isNull() As Boolean
        Get
            If pD Is Nothing Then
                Return True
            Else
                Return pD.IsNull
            End If
        End Get
    End Property

    Public Property enabled() As Boolean
        Get
            If pC Is Nothing Then
                Return True
            Else
                ' The getter reads Sololectura_, while the setter writes SoloLecturaCalculo.
                Return Not pC.Sololectura_  'Devuelve el valor final q se indica,,, será el Calculo
            End If
        End Get
        Set(ByVal valor As Boolean)
            If pC Is Nothing Then
            Else
                ' Inverted on the way in: enabled = False stores SoloLecturaCalculo = True, and
                ' the result receives False.
                pC.SoloLecturaCalculo = Not valor
                If pResultadoAsociado IsNot Nothing Then
                    pResultadoAsociado.enabled = valor
                End If
            End If
        End Set
    End Property

    Public Property visible() As Boolean
        Get
            If pC Is Nothing Then
                Return True
            Else
                ' Reads Visible_, while the setter writes VisibleCalculo.
                Return pC.Visible_
            End If
        End Get
        Set(ByVal valor As Boolean)
            If pC Is Nothing Then
            Else
                pC.VisibleCalculo = valor
                If pResultadoAsociado IsNot Nothing Then
                    pResultadoAsociado.visible = valor
                End If
            End If
        End Set
    End Property

    Public Property required() As Boolean
        Get
            If pC Is Nothing Then
                ' With no field, required reads True, the same default as enabled and visible.
                Return True
            Else
                Return pC.Obligatorio_
            End If
        End Get
        Set(ByVal valor As Boolean)
            If pC Is Nothing Then
            Else
                pC.SetObligatorio_ = valor
                If pResultadoAsociado IsNot Nothing Then
                    pResultadoAsociado.required = valor
                End If
            End If
        End Set
    End Property

    Public Property alertLevel() As Integer
        Get
            ' alertLevel and alert live only in the result; with no result they read 0 and empty,
            ' and writes are dropped.
            If pResultadoAsociado IsNot Nothing Then
                Return pResultadoAsociado.alertLevel
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If pResultadoAsociado IsNot Nothing Then
                pResultadoAsociado.alertLevel = value
            End If
        End Set
    End Property
    Public Property alert() As String
        Get
            If pResultadoAsociado IsNot Nothing Then
                Return pResultadoAsociado.alert
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            If pResultadoAsociado IsNot Nothing Then
                ' Nothing becomes an empty string, so this setter never stores Nothing in the
                ' result.
                pResultadoAsociado.alert = CStr(IIf(value Is Nothing, String.Empty, value))
            End If
        End Set
    End Property

    '---Mantenemos algunas propiedaes antiguas se quedarán como MSG para Compatibilidad
    Public Property mensaje() As String
        Get
            Return alert
        End Get
        Set(ByVal value As String)
            alert = value
        End Set
    End Property

    Public Property soloLectura() As Boolean
        Get
            ' Inverse of enabled: soloLectura = True sets enabled False, which stores
            ' SoloLecturaCalculo = True.
            Return Not enabled
        End Get
        Set(ByVal valor As Boolean)
            enabled = Not valor
        End Set
    End Property

    Public Property obligatorio() As Boolean
        Get
            Return required
        End Get
        Set(ByVal valor As Boolean)
            required = valor
        End Set
    End Property

    Public Property nivelError() As Integer
        Get
            Return alertLevel
        End Get

        Set(ByVal valor As Integer)
            alertLevel = valor
        End Set
    End Property

End Class
