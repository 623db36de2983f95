Imports _Comunes.cUtilCadena
Imports _Comunes.cALVAVEXFecha
Imports System.Management
Imports _Comunes
<Serializable()> Public Class cPropiedad
    Public Nombre As String = Nothing
    Protected pGrupo As String = String.Empty
    Protected pValor As String = Nothing
    Public Titulo As String = String.Empty
    Public Descripcion As String = String.Empty
    Public TipoGuardado As eTipoGuardado = eTipoGuardado.PA
    Public TipoValor As eTipoValor = eTipoValor.Texto
    Public ModificableXDisenio As Boolean = True
    Public Visible As Boolean = True
    Public XDefecto As Boolean = False
    Public ValoresParaCombo As New SortedList(Of String, String)
    Public Estado As eEstadoModificacion = eEstadoModificacion.SinCambios
    Public FuerzaRefresco As Boolean = False


    Sub New(ByVal aProp As String)
        ' Name is stored lowercased and trimmed, so lookups must use the same form. A Nothing
        ' name throws here.
        Me.Nombre = aProp.ToLower.Trim
    End Sub
    ''' <summary>
    ''' Cambia el valor de la propiedad haciendo las transformaciones necesarias para el tipo de Valor seleccionado
    ''' </summary>
    ''' <remarks>Sólo observa las propiedades de tipo PA y NO las de tipo Valor Primario</remarks>
    Public Overridable WriteOnly Property ValorModificado() As String
        Set(ByVal value As String)

            ' Every branch stores through ValorReal, so a value set here always clears
            ' XDefecto.
            Select Case Me.TipoValor
                Case eTipoValor.Booleano
                    If cUtilCadena.IsNull(value) Then
                        Me.ValorReal = String.Empty
                    Else
                        'Si esta valor es AQUI y no en la interface de edicion se realiza pues nos creamos una dependencia de entre interface
                        Me.ValorReal = value
                    End If

                Case eTipoValor.FechaHoraPlan
                    'doy por hecho que el valor siempre viene en formato dd/MM/yyyy HH:mm
                    Me.ValorReal = New cALVAVEXFecha(value, "dd/MM/yyyy").ToString("yyyyMMddHHmm")
                ' Stores the date as yyyyMMdd text, which sorts in date order.
                Case eTipoValor.FechaPlan
                    'doy por hecho que el valor siempre viene en formato dd/MM/yyyy
                    Me.ValorReal = New cALVAVEXFecha(value, "dd/MM/yyyy").ToString("yyyyMMdd")
                Case eTipoValor.NumeroEntero
                    If IsNumeric(value) Then
                        ' CLng rounds any fraction to the nearest even whole number, so "2.5"
                        ' is stored as "2" and "3.6" as "4". IsNumeric and ToString follow the
                        ' current culture.
                        Me.ValorReal = CLng(value).ToString
                    Else 'analizo si no se retorna nada
                        ' Empty input is stored as empty text. Any other non-numeric text is
                        ' stored as 0.
                        Me.ValorReal = IIf(cUtilCadena.IsNull(value), String.Empty, 0)
                    End If
                Case eTipoValor.NumeroDecimal
                    If IsNumeric(value) Then
                        Me.ValorReal = CDbl(value).ToString
                    Else 'analizo si no se retorna nada
                        Me.ValorReal = IIf(cUtilCadena.IsNull(value), String.Empty, 0)
                    End If

                Case Else 'String por defecto
                    Me.ValorReal = value
            End Select
        End Set
    End Property
    Public Overridable ReadOnly Property isNull() As Boolean
        Get
            Return cUtilCadena.IsNull(Me.pValor)
        End Get
    End Property
    Public Overridable WriteOnly Property ValorReal() As String
        'Valor real en el Repositorio...
        Set(ByVal value As String)
            Me.pValor = value
            ' A value set this way is no longer the default.
            Me.XDefecto = False
        End Set
    End Property
    Public Overridable WriteOnly Property ValorXDefecto() As String
        Set(ByVal value As String)
            Me.pValor = value
            ' Unlike ValorReal, this marks the stored value as the default.
            Me.XDefecto = True
        End Set
    End Property
    Public Overridable ReadOnly Property Valor() As String
        Get
            ' Callers never receive Nothing, even when no value was ever set.
            If Me.pValor Is Nothing Then
                Return String.Empty
            Else
                Return Me.pValor
            End If
        End Get
    End Property
    Public Overridable Property Grupo() As String
        Get
            Return Me.pGrupo
        End Get
        Set(ByVal value As String)
            ' An empty group falls back to "¬General". A group that is never assigned stays
            ' String.Empty.
            If cUtilCadena.IsNull(value) Then
                Me.pGrupo = "¬General"
            Else
                Me.pGrupo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Propiedad temporal e interface para definir que hay que refrescar el Pintado de la Prop
    ''' lo ideal sería utilizar un evento, sin embargo, un evento no puede ser clonado
    ''' </summary>
    Public Overridable Property Refrescar() As Boolean
        Get
            Return Me.FuerzaRefresco
        End Get
        Set(ByVal value As Boolean)
            Me.FuerzaRefresco = value
        End Set
    End Property
    Public Overridable Function Clonar() As cPropiedad
        ' Subclasses override pclonar and pass their own new instance, so the base fields are
        ' copied once.
        Return pclonar(New cPropiedad(Me.Nombre))
    End Function
    Protected Overridable Function pclonar(ByVal NewP As cPropiedad) As cPropiedad
        With Me
            NewP.Nombre = .Nombre
            ' The group is written to the field directly and skips the Grupo fallback.
            NewP.pGrupo = .Grupo
            ' A Nothing value is copied as String.Empty, because Valor never returns Nothing.
            NewP.pValor = .Valor
            ' Estado and FuerzaRefresco are not copied, so a clone starts as SinCambios with
            ' no pending refresh.
            NewP.Titulo = .Titulo
            NewP.Descripcion = .Descripcion
            NewP.TipoGuardado = .TipoGuardado
            NewP.TipoValor = .TipoValor
            NewP.ModificableXDisenio = .ModificableXDisenio
            NewP.Visible = .Visible
            NewP.XDefecto = .XDefecto
            ' Entries are added to the clone's own list, so later changes to either list do
            ' not affect the other.
            If Not .ValoresParaCombo Is Nothing Then
                Dim i As String
                For Each i In .ValoresParaCombo.Keys
                    NewP.ValoresParaCombo.Add(i, .ValoresParaCombo(i))
                Next
            End If
        End With
        Return NewP
    End Function
    Public Overridable Function Save(ByVal O As Object) As Boolean
        Dim ok As Boolean = False
        ' SinCambios and any other state return False without touching storage.
        Select Case Me.Estado
            Case eEstadoModificacion.Nuevo
                ok = Me.Insert(O)
            Case eEstadoModificacion.Modificado
                ok = Me.Update(O)
            Case eEstadoModificacion.Eliminado
                ok = Me.Delete(O)
            Case Else
                Return False
        End Select
        ' Estado is reset only on success, so a failed save keeps its state and can be
        ' retried.
        If ok Then
            'vuelvo la propiedad a Sin cambios
            Me.Estado = eEstadoModificacion.SinCambios
        End If
        Return ok
    End Function
    Public Overridable Function Update(ByVal O As Object) As Boolean

    End Function
    Public Overridable Function Delete(ByVal O As Object) As Boolean

    End Function
    Public Overridable Function Insert(ByVal O As Object) As Boolean

    End Function
    Public Enum eTipoEjecucionPropiedad
        SqlEjecucionXUso
        SqlEjecucionXSesion
    End Enum
    Public Enum eTipoGuardado
        NoGuardar = -1
        PA = 0
        Columna = 1
        Subtipo = 2
        Subtipo1 = 3
        Calculo = 4
    End Enum
    Public Enum eTipoValor
        Texto = 0
        Booleano = 1
        NumeroEntero = 2
        NumeroDecimal = 3
        Selector = 4
        SelectorEditable = 40
        Script = 5
        FechaPlan = 6
        FechaHoraPlan = 7
        EdicionParaCampoFormulario = 10
        Imagen = 11
    End Enum
    Public Shared Function CrearPAXDefecto(ByVal Grupo As String, ByVal aNombre As String, ByVal aDefaultValue As String, ByVal aTipoValor As eTipoValor, ByVal aValorModificable As Boolean, ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad
        ' TipoValor is assigned after ValorXDefecto, so the default is stored as given with no
        ' conversion. An empty Grupo becomes "¬General".
        Return New cPropiedad(aNombre) With {.Grupo = Grupo, .XDefecto = True, .Titulo = aTitulo, .Descripcion = aDescripcion, .ValorXDefecto = aDefaultValue, .TipoValor = aTipoValor, .ModificableXDisenio = aValorModificable, .TipoGuardado = eTipoGuardado.NoGuardar}
    End Function

End Class
