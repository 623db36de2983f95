' A list field whose options come from its advanced properties and are built on the first read of
' Lista. data_origin is either a .NET type name, whose enum values are converted by eEnum2List, or
' one of two constants naming repository enums. When data_origin is empty, data_fixed supplies
' pipe-separated entries.
Imports _Comunes
Imports _Comunes.cUtilCadena


''' <summary>
''' Si un campo deriva de este, es necesario que realice la carga de la coleccion propiedadesAvanzadas.
''' No se carga automaticamente en el constructor ya que en el proceso inicial de PApp se podria saturar pidiendo objetos
''' sin necsitarlos.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class cCatalogProceso_CampoLista
    Inherits cCatalogProcesoCampo

#Region "Construir"


    Sub New(aCom As cComunArea, marcarerrores As Boolean)
        MyBase.New(aCom, marcarerrores)
    End Sub
#End Region

    ''' <summary>
    ''' Nothing until Lista is first read. The result is cached after that, so a later change to the
    ''' advanced properties is not picked up.
    ''' </summary>
    Protected pLista As System.Collections.Generic.SortedList(Of String, String) = Nothing
    ''' <summary>
    ''' These constants are the data_origin values matched by name in CargarLista.
    ''' </summary>
    Public Const TipoRepositorio = "cRepositorio.eTipo"
    Public Const ModoRepositorio = "cRepositorio.eModoPresentacionHijos"
    Public Const TiposDato = "eTipoCampoFormulario"
    Public ReadOnly Property Lista() As System.Collections.Generic.SortedList(Of String, String)
        Get
            If pLista Is Nothing Then Me.CargarLista()
            Return (pLista)
        End Get
    End Property

    Private Sub CargarLista()
        ' The list is created before any source is read, so an unrecognised origin leaves an empty
        ' list that is kept.
        pLista = New SortedList(Of String, String)

        Dim Origin = Me.PropiedadesAvanzadas.ItemValueSTR("data_origin", String.Empty)
        Dim Item As Object
        If Not _Comunes.cUtilCadena.IsNull(Origin) Then
            'Buscar en los enum conocidos?
            Try
                ' Type.GetType returns Nothing for an unknown name. Any exception from it, or from
                ' GetValues on a type that is not an enum, is swallowed and the code falls through
                ' to the constant names.
                Dim T = Type.GetType(Origin)
                If T IsNot Nothing Then
                    Me.pLista = eEnum2List(System.Enum.GetValues(T))
                    Exit Sub
                End If
            Catch

            End Try
            Select Case Origin
                Case cCatalogProceso_CampoLista.TipoRepositorio
                    For Each Item In System.Enum.GetValues(GetType(cRepositorio.eTipo))
                        ' The key is the enum's integer turned into text. Keys sort as strings, so
                        ' "10" comes before "2".
                        Lista.Add(CInt(Item), Item.ToString)
                    Next
                Case cCatalogProceso_CampoLista.ModoRepositorio
                    For Each Item In System.Enum.GetValues(GetType(cRepositorio.eModoPresentacionHijos))
                        Lista.Add(CInt(Item), Item.ToString)
                    Next
                Case Else
                    Exit Sub
            End Select
        Else
            Origin = Me.PropiedadesAvanzadas.ItemValueSTR("data_fixed", String.Empty)
            If Not cUtilCadena.IsNull(Origin) Then
                ' For example, "1~Alta|2~Baja|3" gives keys "1", "2", "3" with values "Alta",
                ' "Baja", "3". Entries whose id is not numeric are skipped, and ids must not
                ' repeat because SortedList.Add throws on a duplicate key.
                Dim x As String() = Origin.Split("|")
                If x.Length = 0 Then Exit Sub
                For Each ApuntaId_ApuntaNb As String In x
                    If ApuntaId_ApuntaNb.Contains("~") Then
                        Dim datos = ApuntaId_ApuntaNb.Split("~")
                        If IsNumeric(datos(0)) Then
                            Dim aInt = CInt(datos(0))
                            Dim aNb = datos(1)
                            Lista.Add(aInt, aNb)
                        End If
                    ElseIf IsNumeric(ApuntaId_ApuntaNb) Then
                        Lista.Add(CInt(ApuntaId_ApuntaNb), ApuntaId_ApuntaNb)
                    End If
                Next
            End If
        End If
    End Sub



    Public Overrides ReadOnly Property Todas_las_propiedades_posibles As cListaDePropiedades
        Get
            Dim x = MyBase.Todas_las_propiedades_posibles
            ' load_snippet is not offered as a property for list fields.
            x.Remove("load_snippet")
            Return x
        End Get
    End Property
End Class
