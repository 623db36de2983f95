Imports System.Drawing

''' <summary>
''' The attribute lets the runtime serializer write these objects. It is not inherited, which is why
''' every derived class repeats it. Any field type reachable from these objects must also be
''' serializable.
''' </summary>
<Serializable()> _
Public Class MenuFacilElemento

    ''' <summary>
    ''' Every base field is private and is assigned only in the constructor, so the shared values of
    ''' an element cannot change after creation. Derived classes can set them only through
    ''' MyBase.New.
    ''' </summary>
    Dim _colorBorde As Color
    Public ReadOnly Property ColorBorde() As Color
        Get
            Return _colorBorde
        End Get
    End Property

    Dim _colorFondo As Color
    Public ReadOnly Property ColorFondo() As Color
        Get
            Return _colorFondo
        End Get
    End Property

    ''' <summary>
    ''' -1 means no curvature was stored.
    ''' </summary>
    Dim _curvatura As Integer
    ''' <summary>
    ''' The constructor passes curvatura through without checking it. Code that uses this value as a
    ''' measurement has to test for -1 first.
    ''' </summary>
    Public ReadOnly Property Curvatura() As Integer
        Get
            Return _curvatura
        End Get
    End Property

    Dim _id As Integer
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    Dim _posicionIzquierda As Single
    Public ReadOnly Property PosicionIzquierda() As Single
        Get
            Return _posicionIzquierda
        End Get
    End Property

    Dim _posicionSuperior As Single
    Public ReadOnly Property PosicionSuperior() As Single
        Get
            Return _posicionSuperior
        End Get
    End Property

    ''' <summary>
    ''' Parameters run top before left, and background before border. Each pair shares a type, so
    ''' swapping them still compiles. For example, New(5, 10, 20, …) sets PosicionSuperior to 10 and
    ''' PosicionIzquierda to 20.
    ''' </summary>
    Public Sub New(ByVal id As Integer, _
                   ByVal posicionSuperior As Single, _
                   ByVal posicionIzquierda As Single, _
                   ByVal colorFondo As Color, _
                   ByVal colorBorde As Color, _
                   ByVal curvatura As Integer)
        ' No value is range-checked, so negative positions or an unexpected curvature pass through
        ' unchanged.
        _colorBorde = colorBorde
        _colorFondo = colorFondo
        _curvatura = curvatura
        _id = id
        _posicionIzquierda = posicionIzquierda
        _posicionSuperior = posicionSuperior
    End Sub

End Class

<Serializable()> _
Public Class MenuFacilElementoBoton
    Inherits MenuFacilElemento

    ''' <summary>
    ''' Alto and Ancho are declared separately in each derived type that has them.
    ''' MenuFacilElementoCheck has neither, so code that holds only a MenuFacilElemento cannot read
    ''' a size.
    ''' </summary>
    Dim _alto As Single
    Public ReadOnly Property Alto() As Single
        Get
            Return _alto
        End Get
    End Property

    Dim _ancho As Single
    Public ReadOnly Property Ancho() As Single
        Get
            Return _ancho
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the row had no IdBoton.
    ''' </summary>
    Dim _botonPlan As MenuFacilReferenciaBotonPlan
    Public ReadOnly Property BotonPlan() As MenuFacilReferenciaBotonPlan
        Get
            Return _botonPlan
        End Get
    End Property

    ''' <summary>
    ''' May be Color.Empty when the stored colour was null.
    ''' </summary>
    Dim _colorTexto As Color
    Public ReadOnly Property ColorTexto() As Color
        Get
            Return _colorTexto
        End Get
    End Property

    ''' <summary>
    ''' Serializing a button also serializes the object stored here, so its type must be
    ''' serializable as well.
    ''' </summary>
    Dim _primerVistazoAtributo As cPrimerVistazoAtributo
    Public ReadOnly Property PrimerVistazoAtributo() As cPrimerVistazoAtributo
        Get
            Return _primerVistazoAtributo
        End Get
    End Property

    ''' <summary>
    ''' -1 means no size was stored. The same applies to ValorTamano.
    ''' </summary>
    Dim _textoTamano As Single
    Public ReadOnly Property TextoTamano() As Single
        Get
            Return _textoTamano
        End Get
    End Property

    ''' <summary>
    ''' ValorTamano is stored independently of TextoTamano, so one can be -1 while the other holds a
    ''' size.
    ''' </summary>
    Dim _valorTamano As Single
    Public ReadOnly Property ValorTamano() As Single
        Get
            Return _valorTamano
        End Get
    End Property

    ''' <summary>
    ''' This signature is ordered alphabetically, unlike the base constructor. Here colorBorde comes
    ''' before colorFondo, and posicionIzquierda before posicionSuperior. Arguments copied from
    ''' another element type's call can therefore compile with both pairs swapped.
    ''' </summary>
    Public Sub New(ByVal alto As Single, _
                   ByVal ancho As Single, _
                   ByVal botonPlan As MenuFacilReferenciaBotonPlan, _
                   ByVal colorBorde As Color, _
                   ByVal colorFondo As Color, _
                   ByVal colorTexto As Color, _
                   ByVal curvatura As Integer, _
                   ByVal id As Integer, _
                   ByVal posicionIzquierda As Single, _
                   ByVal posicionSuperior As Single, _
                   ByVal primerVistazoAtributo As cPrimerVistazoAtributo, _
                   ByVal textoTamano As Single, _
                   ByVal valorTamano As Single)
        ' The shared values are forwarded in the base constructor's own order, which swaps the
        ' pairs back. For example, a call with colorBorde Red and colorFondo White still yields
        ' ColorBorde Red and ColorFondo White.
        MyBase.New(id, posicionSuperior, posicionIzquierda, colorFondo, colorBorde, curvatura)
        _alto = alto
        _ancho = ancho
        ' Callers must test BotonPlan for Nothing before reading Id, IdFormulario or IdPadre from
        ' it.
        _botonPlan = botonPlan
        _colorTexto = colorTexto
        _primerVistazoAtributo = primerVistazoAtributo
        _textoTamano = textoTamano
        _valorTamano = valorTamano
    End Sub

End Class

''' <summary>
''' This class does not inherit MenuFacilElemento and carries no position or colour. It only holds
''' the identifiers a button refers to.
''' </summary>
<Serializable()> _
Public Class MenuFacilReferenciaBotonPlan

    Dim _id As Integer
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    Dim _idFormulario As String
    Public ReadOnly Property IdFormulario() As String
        Get
            Return _idFormulario
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the stored parent is null.
    ''' </summary>
    Dim _idPadre As Nullable(Of Integer)
    Public ReadOnly Property IdPadre() As Nullable(Of Integer)
        Get
            Return _idPadre
        End Get
    End Property

    ''' <summary>
    ''' The idBoton argument becomes Id. IdPadre keeps the Nullable exactly as passed, so check
    ''' HasValue before reading Value, which throws when no value is present.
    ''' </summary>
    Public Sub New(ByVal idBoton As Integer, _
                   ByVal idFormulario As String, _
                   ByVal idPadre As Nullable(Of Integer))
        _id = idBoton
        _idFormulario = idFormulario
        ' IdFormulario is stored without a Nothing check, so it may be Nothing if the caller
        ' passes it.
        _idPadre = idPadre
    End Sub

End Class

<Serializable()> _
Public Class MenuFacilElementoTitulo
    Inherits MenuFacilElemento

    Dim _alto As Single
    Public ReadOnly Property Alto() As Single
        Get
            Return _alto
        End Get
    End Property

    Dim _ancho As Single
    Public ReadOnly Property Ancho() As Single
        Get
            Return _ancho
        End Get
    End Property

    Dim _colorTexto As Color
    Public ReadOnly Property ColorTexto() As Color
        Get
            Return _colorTexto
        End Get
    End Property

    Dim _texto As String
    Public ReadOnly Property Texto() As String
        Get
            Return _texto
        End Get
    End Property

    ''' <summary>
    ''' This constructor keeps the base's top-before-left order but places colorTexto between
    ''' colorFondo and colorBorde. All three Color arguments can be rotated without a compile error.
    ''' </summary>
    Public Sub New(ByVal id As Integer, _
                   ByVal posicionSuperior As Single, _
                   ByVal posicionIzquierda As Single, _
                   ByVal alto As Single, _
                   ByVal ancho As Single, _
                   ByVal texto As String, _
                   ByVal colorFondo As Color, _
                   ByVal colorTexto As Color, _
                   ByVal colorBorde As Color, _
                   ByVal curvatura As Integer)
        MyBase.New(id, posicionSuperior, posicionIzquierda, colorFondo, colorBorde, curvatura)
        _alto = alto
        _ancho = ancho
        _colorTexto = colorTexto
        ' Texto is stored without a Nothing check, so it may be Nothing if the caller passes it.
        _texto = texto
    End Sub

End Class

<Serializable()> _
Public Class MenuFacilElementoVentana
    Inherits MenuFacilElemento

    Dim _alto As Single
    Public ReadOnly Property Alto() As Single
        Get
            Return _alto
        End Get
    End Property

    Dim _ancho As Single
    Public ReadOnly Property Ancho() As Single
        Get
            Return _ancho
        End Get
    End Property

    ''' <summary>
    ''' ColorExterno is a third colour kept only by the window type, alongside the base background
    ''' and border colours.
    ''' </summary>
    Dim _colorExterno As Color
    Public ReadOnly Property ColorExterno() As Color
        Get
            Return _colorExterno
        End Get
    End Property

    ''' <summary>
    ''' The colours arrive as colorFondo, colorBorde, then colorExterno. This matches the base's
    ''' background-then-border pair, with the extra colour last.
    ''' </summary>
    Public Sub New(ByVal id As Integer, _
                   ByVal posicionSuperior As Single, _
                   ByVal posicionIzquierda As Single, _
                   ByVal alto As Single, _
                   ByVal ancho As Single, _
                   ByVal colorFondo As Color, _
                   ByVal colorBorde As Color, _
                   ByVal colorExterno As Color, _
                   ByVal curvatura As Integer)
        MyBase.New(id, posicionSuperior, posicionIzquierda, colorFondo, colorBorde, curvatura)
        _alto = alto
        _ancho = ancho
        _colorExterno = colorExterno
    End Sub

End Class

<Serializable()> _
Public Class MenuFacilElementoCheck
    Inherits MenuFacilElemento

    ''' <summary>
    ''' This type has text and colours but no Alto or Ancho, unlike the title and window types.
    ''' </summary>
    Dim _colorTexto As Color
    Public ReadOnly Property ColorTexto() As Color
        Get
            Return _colorTexto
        End Get
    End Property

    ''' <summary>
    ''' SqlCarga and SqlClic are kept as given. This class neither parses nor runs either string.
    ''' </summary>
    Dim _sqlCarga As String
    Public ReadOnly Property SqlCarga() As String
        Get
            Return _sqlCarga
        End Get
    End Property

    Dim _sqlClic As String
    Public ReadOnly Property SqlClic() As String
        Get
            Return _sqlClic
        End Get
    End Property

    Dim _texto As String
    Public ReadOnly Property Texto() As String
        Get
            Return _texto
        End Get
    End Property

    ''' <summary>
    ''' Texto comes before the three colours, which run colorFondo, colorTexto, colorBorde as in the
    ''' title type. The two SQL strings come last, after curvatura. Both are String, so passing
    ''' sqlClic where sqlCarga belongs still compiles.
    ''' </summary>
    Public Sub New(ByVal id As Integer, _
                   ByVal posicionSuperior As Single, _
                   ByVal posicionIzquierda As Single, _
                   ByVal texto As String, _
                   ByVal colorFondo As Color, _
                   ByVal colorTexto As Color, _
                   ByVal colorBorde As Color, _
                   ByVal curvatura As Integer, _
                   ByVal sqlCarga As String, _
                   ByVal sqlClic As String)
        MyBase.New(id, posicionSuperior, posicionIzquierda, colorFondo, colorBorde, curvatura)
        _colorTexto = colorTexto
        _sqlCarga = sqlCarga
        _sqlClic = sqlClic
        _texto = texto
    End Sub

End Class
