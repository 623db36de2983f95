''' <summary>
''' Keeps a serializable list of cPropiedad entries keyed by name and grouped by Grupo. Add removes
''' any entry with the same Nombre and then appends the new one, so names stay unique and a replaced
''' entry moves to the end. Contains, Item and Remove trim and lowercase the requested name and
''' compare it exactly with Nombre, so an entry matches only if its Nombre is already stored trimmed
''' and lowercase. RemoveGroup, Grupos and the default Grupo property compare Grupo exactly, with no
''' trimming or case change.
''' </summary>
<Serializable()> Public Class cListaDePropiedades

    Private pL As List(Of cPropiedad)

    Public Sub New()
        pL = New List(Of cPropiedad)
    End Sub

    Public Function Contains(ByVal Pname As String) As Boolean
        If Pname Is Nothing Then Return False

        Pname = Pname.Trim.ToLower
        For Each p As cPropiedad In pL
            If p.Nombre = Pname Then Return True
        Next

        Return False
    End Function

    Public Overloads Sub Remove(ByVal Pname As String)
        If Pname Is Nothing Then Exit Sub

        Pname = Pname.Trim.ToLower
        Dim p As cPropiedad = Nothing
        ' The loop runs backwards and exits after the first removal, so at most one entry goes.
        ' Add relies on this and keeps at most one entry per name.
        For iP As Integer = pL.Count - 1 To 0 Step -1
            p = pL(iP)
            If p.Nombre = Pname Then
                pL.Remove(p)
                Exit Sub
            End If
        Next

    End Sub

    Public Overloads Sub RemoveGroup(ByVal pGroup As String)
        If pGroup Is Nothing Then Return
        Dim iP As Integer = pL.Count - 1
        Dim p As cPropiedad = Nothing
        ' The loop runs backwards so removing an item does not shift the indexes still to be
        ' visited.
        For iP = pL.Count - 1 To 0 Step -1
            p = pL.Item(iP)
            ' In VB a Nothing string equals an empty string, so RemoveGroup("") also removes
            ' entries whose Grupo is Nothing.
            If p.Grupo = pGroup Then
                pL.Remove(p)
            End If
        Next
    End Sub


    Public Function Item(ByVal Pname As String) As cPropiedad
        If Pname Is Nothing Then
            Return Nothing
        End If

        Pname = Pname.Trim.ToLower

        For Each p As cPropiedad In pL
            If p.Nombre = Pname Then Return p
        Next

        Return Nothing
    End Function

    Public Overloads Sub Add(ByVal Pro As cPropiedad)
        If Pro Is Nothing Then Exit Sub

        Remove(Pro.Nombre)
        pL.Add(Pro)
    End Sub

    Public ReadOnly Property Grupos() As List(Of String)
        Get
            Grupos = New List(Of String)
            ' Each group name is added once, in the order it first appears in the list.
            For Each P As cPropiedad In pL
                If Not Grupos.Contains(P.Grupo) Then
                    Grupos.Add(P.Grupo)
                End If
            Next
            Return Grupos
        End Get
    End Property

    Default Public ReadOnly Property Grupo(ByVal NombreGrupo As String) As List(Of cPropiedad)
        Get
            ' With Nothing turned into "", both Nothing and "" return entries whose Grupo is
            ' Nothing or empty.
            If NombreGrupo Is Nothing Then NombreGrupo = String.Empty

            ' The result is a new list, so adding to it or removing from it leaves the collection
            ' unchanged. The entries themselves are shared.
            Grupo = New List(Of cPropiedad)
            For Each P As cPropiedad In pL
                If P.Grupo = NombreGrupo Then
                    Grupo.Add(P)
                End If
            Next
            Return Grupo
        End Get
    End Property

End Class
