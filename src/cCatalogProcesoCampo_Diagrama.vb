' Configures a diagram-type process field. It clones as its own type, reports that it uses a
' height, and reads its diagram settings from PropiedadesAvanzadas. The stylesheet list and the
' three default topic labels each come from their own key, with a fallback value.
Imports _Comunes
Imports _Comunes.cFormulasComunes
Imports _Comunes.cHTML


<Serializable()>
Public Class cCatalogProcesoCampo_Diagrama
    Inherits cCatalogProcesoCampo

    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub

    Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        ' The copy keeps the same MiCom and the current error-marking flag, so it behaves like the
        ' original; Auxclonar_ fills in the rest according to completo.
        Dim n As New cCatalogProcesoCampo_Diagrama(MiCom, ConError.Habilitado)
        Return Auxclonar_(n, completo)
    End Function
    Public Overrides ReadOnly Property UsarHeight() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property CssFiles() As List(Of String)
        Get
            ' "diagram_css" holds names separated by "|". Entries that fail cUtilCadena.IsNotNull
            ' are dropped and the rest are trimmed. For example, "a.css|b.css " yields "a.css" and
            ' "b.css".
            Dim File() As String = Me.PropiedadesAvanzadas.ItemValueSTR("diagram_css", String.Empty).Split("|"c)
            Dim l As New List(Of String)
            For i As Integer = 0 To File.Length - 1
                If cUtilCadena.IsNotNull(File(i)) Then
                    l.Add(File(i).Trim)
                End If
            Next
            Return l
        End Get
    End Property
    Public ReadOnly Property TemaCentral_X_Defecto() As String
        Get
            Return Me.PropiedadesAvanzadas.ItemValueSTR("diagram_centraltopic", "¬Tema central")
        End Get
    End Property
    Public ReadOnly Property TemaPrincipal_X_Defecto() As String
        Get
            Return Me.PropiedadesAvanzadas.ItemValueSTR("diagram_maintopic", "¬Tema principal")
        End Get
    End Property
    Public ReadOnly Property Tema_X_Defecto() As String
        Get
            Return Me.PropiedadesAvanzadas.ItemValueSTR("diagram_subtopic", "¬Tema")
        End Get
    End Property
End Class
