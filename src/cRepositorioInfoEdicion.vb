''' <summary>
''' Permissions for one edit form: read level, save button, add and delete. Both levels are clamped
''' to 0..2, and Refresh stays True unless the five-argument constructor or a script sets it.
''' </summary>
<Serializable> Public Class cRepositorioInfoEdicion

    '<-- Campos de la tabla ST_Campos  NbCampoBorrado,  NbCampoAlta,  NbCampoEdicion,  NbCampoOcultacion -->

    ' Sobre el campo NbCampoOcultacion:
    'Ocultar = 0: No lectura ni escritura sobre el campo (se oculta)
    'Ocultar = 1: Lectura sobre el campo
    'Ocultar = 2: Ni lectura ni escritura (SE MUESTRA SOLO EN INFORMES). Puesto una propiedad Oculto=True en ese caso.


    Protected pLectura As Integer = 0 ' Valdrá:   "False"= 0--> No se puede NI VER
    '0= False
    '1= True
    '2= Oculto

    Public Edicion As Integer = 0
    'NOTA: Edicion=Oculta/No el boton de grabar...
    '0= No ver el botón de grabar y no dejar modiificar
    '1= Ver el botón de grabar y dejar modiificar

    Public Alta As Boolean = False 'Campo Acceso:  Permiso Nuevo en el repositorio

    Public Borrado As Boolean = False 'Campo Acceso:  Permiso Borrado en el repositorio

    Public Refresh As Boolean = True        'Valor por defecto...

    Public ReadOnly Property ConBotonDeGrabar() As Boolean
        Get
            Return Edicion = 1
        End Get
    End Property

    Public ReadOnly Property Visible() As Boolean
        Get
            Return pLectura = 1
        End Get
    End Property



    Public ReadOnly Property Oculto() As Boolean
        Get
            Return (pLectura = 2)
        End Get
    End Property


    Public ReadOnly Property Prohibido() As Boolean
        Get
            Return (pLectura <= 0)
        End Get
    End Property

    Public WriteOnly Property SetLectura() As Integer
        Set(ByVal value As Integer)
            ' Clamps to 0..2, so 5 becomes 2 and -3 becomes 0. Prohibido can therefore only mean
            ' exactly 0.
            pLectura = IIf(value <= 0, 0, IIf(value >= 2, 2, value))
        End Set
    End Property


    Public Sub New()

    End Sub

    Public Sub New(ByVal _Lectura As Integer,
                   ByVal _Edicion As Integer,
                   ByVal _Alta As Boolean,
                   ByVal _Borrado As Boolean)

        pLectura = IIf(_Lectura <= 0, 0, IIf(_Lectura >= 2, 2, _Lectura))
        ' Clamped like the read level, but only 1 shows the save button. A value of 2 acts like 0
        ' for ConBotonDeGrabar.
        Edicion = IIf(_Edicion <= 0, 0, IIf(_Edicion >= 2, 2, _Edicion))
        Alta = _Alta
        Borrado = _Borrado

    End Sub

    Public Sub New(ByVal _Lectura As Integer,
                   ByVal _Edicion As Integer,
                   ByVal _Alta As Boolean,
                   ByVal _Borrado As Boolean,
                   ByVal _Refresh As Boolean)
        Call Me.New(_Lectura, _Edicion, _Alta, _Borrado)
        Refresh = _Refresh
    End Sub

    Public Shared Function Bloqueado() As cRepositorioInfoEdicion
        ' Denies reading, editing, adding and deleting. Refresh keeps its default True.
        Dim C As New cRepositorioInfoEdicion(0, 0, False, False)
        Return C
    End Function


End Class
