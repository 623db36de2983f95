''' <summary>
''' Button catalogue layered over pNivelSuperior. A local button with the same KeyTipo overrides
''' the inherited one.
''' </summary>
<Serializable()> Public Class cCatalogBotonesBase
    Inherits cClaseBaseConCCom

    Protected pProcesosBotones As New Collection
    Protected pNivelSuperior As cCatalogProcesoBotones = Nothing


    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' If the key is inherited and not yet local, the button is linked to the inherited one and
    ''' added. If it is already local, the call is silently ignored. Otherwise it is added
    ''' plainly.
    ''' </summary>
    Public Sub Add(ByVal PA As cCatalogProcesoBoton)
        Try
            'Se considera que si no existe en la Coleccion del Superior,
            '   o si ya existe en nuestra colección, es que se pretende
            '   modificar su valor. Pero si existe en nuestra Coleccion
            '   y no en la del Superior hay un problema
            Dim MiSuperior As Collection = Me.Get_TodosLosBotones
            If MiSuperior.Contains(PA.KeyTipo) Then
                If Not pProcesosBotones.Contains(PA.KeyTipo) Then
                    'Afortunadamente, nos es relativamente sondillo
                    '   Pues no hemos personalizado el botón original ni de cerca ni de lejos, mera duplicidad
                    PA.pBotonSuperior = CType(MiSuperior.Item(PA.KeyTipo), cCatalogProcesoBoton)
                    pProcesosBotones.Add(PA, PA.KeyTipo)
                End If
            Else
                pProcesosBotones.Add(PA, PA.KeyTipo)
            End If
        Catch ex As Exception
            TrataError(ex, "Add", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Like Add, but an existing local entry is replaced. The replaced entry becomes the new
    ''' button's pBotonSuperior.
    ''' </summary>
    Public Sub Reemplazar(ByVal PA As cCatalogProcesoBoton)
        Try
            'Se considera que si no existe en la Coleccion del Superior,
            '   o si ya existe en nuestra colección, es que se pretende
            '   modificar su valor. Pero si existe en nuestra Coleccion
            '   y no en la del Superior hay un problema
            Dim MiSuperior As Collection = Me.Get_TodosLosBotones
            If MiSuperior.Contains(PA.KeyTipo) Then
                If Not pProcesosBotones.Contains(PA.KeyTipo) Then
                    'Afortunadamente, nos es relativamente sondillo
                    '   Pues no hemos personalizado el botón original ni de cerca ni de lejos, mera duplicidad
                    PA.pBotonSuperior = CType(MiSuperior.Item(PA.KeyTipo), cCatalogProcesoBoton)
                    pProcesosBotones.Add(PA, PA.KeyTipo)
                Else
                    '1-Queremos remplazar una opción que ya existe por una opcion personalizada de la misma clase
                    Dim OpcionReemplazada As cCatalogProcesoBoton
                    OpcionReemplazada = CType(pProcesosBotones.Item(PA.KeyTipo), cCatalogProcesoBoton)
                    pProcesosBotones.Remove(PA.KeyTipo)
                    If Not pProcesosBotones.Contains(PA.KeyTipo) Then
                        pProcesosBotones.Add(PA, PA.KeyTipo)
                    End If
                    PA.pBotonSuperior = OpcionReemplazada
                End If
            Else
                pProcesosBotones.Add(PA, CType(PA.IdTipo, String))
            End If
        Catch ex As Exception
            TrataError(ex, "Reemplazar", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the merged set, including inherited buttons after overrides.
    ''' </summary>
    ReadOnly Property Count() As Integer
        Get
            Return Me.Get_TodosLosBotones.Count
        End Get
    End Property
    Public Function Get_TodosLosBotones() As Collection
        Dim Col As New Collection
        If pNivelSuperior IsNot Nothing Then
            Col = pNivelSuperior.Get_TodosLosBotones
        End If
        For Each BA As cCatalogProcesoBoton In pProcesosBotones
            ' The inherited entry is removed and the local one re-added at the end, so an
            ' overridden button moves to the end of the order.
            If Col.Contains(BA.KeyTipo) Then 'Este elemento es una reedefinicion de uno heredado. 
                Col.Remove(BA.KeyTipo)
            End If
            Col.Add(BA, BA.KeyTipo)
        Next
        Return Col
    End Function
    Public Function Get_GruposDeBotones() As SortedList
        Return Get_GruposDeBotones(Nothing)
    End Function
    ''' <summary>
    ''' Returns a SortedList keyed by Grupo, where each value is an ArrayList ordered by Orden
    ''' ascending. Equal Orden keeps arrival order. Arrival orders 3, 1, 3 give 1, 3, 3, with
    ''' the first 3 still ahead of the second.
    ''' </summary>
    Public Function Get_GruposDeBotones(ByVal ColeccionDeBotones As Collection) As SortedList
        Try
            'Estructura de Datos:
            '   En <Col> cada elemento es una ArrayList de cCatalogProcesoBoton ordenados por orden
            '   Cada Key de la collection representa un <Grupo>
            '
            Dim Col As New SortedList
            Dim Ite As cCatalogProcesoBoton
            Dim Items As System.Collections.ArrayList
            If ColeccionDeBotones Is Nothing Then ColeccionDeBotones = Me.Get_TodosLosBotones

            For Each Ite In ColeccionDeBotones
                Items = Nothing
                If Col.Contains(Ite.Grupo) Then
                    'Ya existe esta categoria y sabemos que no es la primera
                    '   posición habrá que insertar k de las X posiciones en las que actualmente existe.
                    Items = CType(Col(Ite.Grupo), System.Collections.ArrayList)
                Else
                    'Todavía no existe este grupo en el onjeto colector
                    Items = New System.Collections.ArrayList
                    Col.Add(Ite.Grupo, Items)
                End If
                'Antes de insertar el elemento natural, verificar que se mete en la posición adecuada
                Dim Inserted As Boolean = False
                For Each btn As cCatalogProcesoBoton In Items
                    'Todas las categorias heredadas se consideran más importantes-prioritarias
                    '   las locales se personalizan por orden dentro de cada una
                    If btn.Orden > Ite.Orden Then
                        ' Exit For right after Insert stops the enumerator from advancing over
                        ' the changed list.
                        Items.Insert(Items.IndexOf(btn), Ite)
                        Inserted = True
                        Exit For
                    End If
                Next
                If Not Inserted Then
                    Items.Add(Ite)
                End If
            Next
            Return Col
        Catch ex As Exception
            TrataError(ex, "Get_GruposDeBotones", "", False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a SortedList keyed by SeccionParaAgrupar, each value being that section's group
    ''' SortedList. Two buttons with the same IdTipo in one section throw, and the whole call
    ''' then returns Nothing.
    ''' </summary>
    Public Function Get_SeccionesDeBotones() As SortedList
        Try
            Dim Col As New SortedList
            Dim LGrupos As SortedList
            Dim Ite As cCatalogProcesoBoton
            Dim Coleccion As Collection
            Dim ColeccionPrincipal As Collection
            ColeccionPrincipal = Me.Get_TodosLosBotones

            For Each Ite In ColeccionPrincipal
                Coleccion = Nothing
                If Col.Contains(Ite.SeccionParaAgrupar) Then
                    'Ya existe esta seccion
                    Coleccion = CType(Col(Ite.SeccionParaAgrupar), Collection)
                Else
                    'Todavía no existe esta seccion en el onjeto colector
                    Coleccion = New Collection
                    Col.Add(Ite.SeccionParaAgrupar, Coleccion)
                End If
                Coleccion.Add(Ite, CStr(Ite.IdTipo))
            Next

            Dim ColSec As New SortedList
            ' Keys are cast to eBotonSeccion, so SeccionParaAgrupar values must be of that
            ' enum.
            For Each Key As cCatalogProcesoBoton.eBotonSeccion In Col.Keys
                LGrupos = Get_GruposDeBotones(CType(Col.Item(Key), Collection))
                ColSec.Add(Key, LGrupos)
            Next
            Return ColSec
        Catch ex As Exception
            TrataError(ex, "Get_GruposDeBotones", "", False)
            Return Nothing
        End Try
    End Function


End Class
