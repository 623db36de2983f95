''' <summary>
''' Catalog node; Padre and Hijos link nodes into a tree.
''' </summary>
<Serializable()> Public Class cCatalogItem


    Public Nombre As String = String.Empty 'Es el nombre tal como se obtiene de la base de datos familia {si hubiera icono vendra para DDL con caracteres especiales};
    Public Clave As String = String.Empty
    Public NombreFinal As String = String.Empty 'Es el nombre sin icono
    Public IdIcon As String = String.Empty
    Public ClavePadre As String = String.Empty
    Public Padre As cCatalogItem = Nothing
    Public Hijos As New Collection
    ''' <summary>
    ''' Nullable, so Nothing means neither open nor closed has been set.
    ''' </summary>
    Public Open? As Boolean = Nothing
    Public Enabled As Boolean = True
    Public Grupo As String = String.Empty
    Public cssClass As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Nombre always keeps the raw value. Only the aCom branch hands IdIcon and NombreFinal to
    ''' Grupo_Icono_Idioma; without aCom, IdIcon stays empty and only the icon marker is removed
    ''' from the name.
    ''' </summary>
    Public Sub New(ByVal aClave As String, ByVal aNombre As String, ByVal aCom As cComunArea)
        Nombre = aNombre
        Clave = aClave
        Dim lId_Idioma As String = String.Empty
        Dim lNombre_Idioma As String = String.Empty
        If (aCom IsNot Nothing) Then 'Cuando el catalog original solo así traia el nombre con idicador idioma o icono
            Call cUtilCaracteresEspeciales.Grupo_Icono_Idioma(aCom, aNombre, IdIcon, NombreFinal)
        Else 'Cuando ya viene solo con idioma traducido
            IdIcon = String.Empty
            NombreFinal = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(aNombre)
        End If

    End Sub

    ''' <summary>
    ''' Stores every value as given, without parsing the name.
    ''' </summary>
    Public Sub New(ByVal aClave As String, ByVal aNombre As String, ByVal aNombreFinal As String, ByVal aIdIcon As String, ByVal aClavePadre As String)
        Nombre = aNombre
        Clave = aClave
        NombreFinal = aNombreFinal
        IdIcon = aIdIcon
        ClavePadre = aClavePadre
    End Sub

End Class
