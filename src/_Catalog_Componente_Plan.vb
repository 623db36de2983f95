' Routes one property edit by its storage kind (TipoGuardado). Advanced (PA) properties go to
' PropiedadesAvanzadas. Column and calculation kinds go to overridable hooks that return False in
' this class, so they are accepted only where a subclass overrides them. Modifica_propiedad
' refreshes the in-memory state only after a successful edit, and builds a message otherwise.
' cCatalogFormularioElementoGenerico adds a string identifier that can be read, or written through
' setID.
Imports _Comunes
Imports _Comunes.cUtilCadena
<Serializable>
Public Class cCatalogComponentePlan
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Starts as Nothing. The PA branch of ModificarPropiedad and ClonarPropiedadesDesde both read
    ''' it, so it must be loaded before either runs.
    ''' </summary>
    Public PropiedadesAvanzadas As cPropiedadesAvanzadas = Nothing

#Region "Construir"

    Sub New(ByRef aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
#End Region
    Public Overridable Function Modifica_propiedad(ByRef mensaje As String, ByVal P As cPropiedad) As Boolean
        ' ActualizarEnMemoria runs only after ModificarPropiedad returns True, so a rejected edit
        ' leaves the in-memory state untouched.
        Dim ok = Me.ModificarPropiedad(P)
        If ok Then
            ActualizarEnMemoria(P)
        Else
            mensaje = "El Tipo de propiedad " & P.TipoGuardado & " no admite modificacion "
        End If
        Return ok
    End Function
    Protected Function ModificarPropiedad(P As cPropiedad) As Boolean
        Select Case P.TipoGuardado
            Case cPropiedad.eTipoGuardado.PA
                Return Me.PropiedadesAvanzadas.Modifica_PropiedadAvanzada_Desde_Disenio(P, Me)
            Case cPropiedad.eTipoGuardado.Columna
                Return Me.ModificarPropiedad_CFD(P)
            Case cPropiedad.eTipoGuardado.Calculo
                Return Me.ModificarPropiedad_Calculo(P)
            Case Else
                ' Any other storage kind is rejected, and Modifica_propiedad then reports it in
                ' the message.
                Return False
        End Select
    End Function
    ''' <summary>
    ''' An empty body returns the Boolean default, False, so column-stored properties count as not
    ''' modifiable unless a subclass overrides this.
    ''' </summary>
    Public Overridable Function ModificarPropiedad_CFD(P As cPropiedad) As Boolean

    End Function
    Public Overridable Function ModificarPropiedad_Calculo(P As cPropiedad) As Boolean

    End Function

   

    Public Overridable Function Modificar_PA(P As cPropiedad) As Boolean
    End Function
    Protected Overridable Sub ActualizarEnMemoria(P As cPropiedad)

    End Sub

    ''' <summary>
    ''' Solo lo hace con los PA.... habria que definir en el diseño que que conjunto de propiedades se quiere clonar
    ''' </summary>
    ''' <param name="Origen"></param>
    ''' <remarks></remarks>
    Public Overridable Sub ClonarPropiedadesDesde(Origen As cCatalogComponentePlan)
        Dim K As String
        Dim p As cPropiedad
        ' Only PA entries of the origin are copied, through the same design-time call
        ' Modifica_propiedad uses, with this component as owner. ActualizarEnMemoria is not called
        ' here.
        For Each K In Origen.PropiedadesAvanzadas.Keys
            p = Origen.PropiedadesAvanzadas.Item(K)
            If p.TipoGuardado = cPropiedad.eTipoGuardado.PA Then
                Me.PropiedadesAvanzadas.Modifica_PropiedadAvanzada_Desde_Disenio(p, Me)
            End If
        Next
    End Sub
    Overridable Sub ClonarCalculosDesde(Origen As cCatalogComponentePlan)

    End Sub

End Class

<Serializable>
Public Class cCatalogFormularioElementoGenerico
    Inherits cCatalogComponentePlan

#Region "Construir"
    ''' <summary>
    ''' campo Identificador del Elemento dentro del id formulario.
    ''' </summary>
    ''' <remarks></remarks>
    Protected pId As String = String.Empty

    Sub New(ByRef aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
#End Region
    Public ReadOnly Property Id() As String
        Get
            Return Me.pId
        End Get
    End Property
    ''' <summary>
    ''' Propiedad para Clone
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property setID() As Object
        Set(ByVal value As Object)
            ' The Object value is converted to String when it is stored in pId.
            Me.pId = value
        End Set
    End Property

End Class
