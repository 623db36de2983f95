Imports System.Xml

Namespace _Comunes

    ''' <summary>
    ''' Lectura de atributos y nodos de los XML de definición (formularios, campos, cálculos,
    ''' licencias). Todo es Shared: también se importa (Imports _Comunes.cUtilXML).
    ''' </summary>
    Public NotInheritable Class cUtilXML

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Valor del atributo aNombre de aNodo, o aDefecto si el nodo no lo tiene (o no es un
        ''' elemento). El nombre se busca tal cual y, si no está, sin distinguir mayúsculas.
        ''' </summary>
        Public Shared Function strAttribute(ByVal aNodo As XmlNode, ByVal aNombre As String, Optional ByVal aDefecto As String = "") As String
            Dim Atributo As XmlAttribute = pAtributo(aNodo, aNombre)
            If Atributo Is Nothing Then Return aDefecto
            Return Atributo.Value
        End Function

        ''' <summary>Valor entero del atributo, o aDefecto si falta o no es un número entero.</summary>
        Public Shared Function IntAttribute(ByVal aNodo As XmlNode, ByVal aNombre As String, Optional ByVal aDefecto As Integer = 0) As Integer
            Dim Atributo As XmlAttribute = pAtributo(aNodo, aNombre)
            If Atributo Is Nothing Then Return aDefecto
            Return cUtilCadena.Str2Int(Atributo.Value, aDefecto)
        End Function

        ''' <summary>Valor booleano del atributo (1/0, true/false, si/no...), o aDefecto si falta o no se entiende.</summary>
        Public Shared Function BoolAttribute(ByVal aNodo As XmlNode, ByVal aNombre As String, Optional ByVal aDefecto As Boolean = False) As Boolean
            Dim Atributo As XmlAttribute = pAtributo(aNodo, aNombre)
            If Atributo Is Nothing Then Return aDefecto
            Return cUtilCadena.Str2Bool(Atributo.Value, aDefecto)
        End Function

        ''' <summary>Primer hijo de aNodo llamado aNombre (sin distinguir mayúsculas), o Nothing.</summary>
        Public Shared Function GetNodoHijoXNombre(ByVal aNodo As XmlNode, ByVal aNombre As String) As XmlNode
            If aNodo Is Nothing OrElse aNombre Is Nothing Then Return Nothing
            For Each Hijo As XmlNode In aNodo.ChildNodes
                If String.Equals(Hijo.Name, aNombre, StringComparison.OrdinalIgnoreCase) Then Return Hijo
            Next
            Return Nothing
        End Function

        Private Shared Function pAtributo(ByVal aNodo As XmlNode, ByVal aNombre As String) As XmlAttribute
            If aNodo Is Nothing OrElse aNodo.Attributes Is Nothing OrElse aNombre Is Nothing Then Return Nothing
            Dim Atributo As XmlAttribute = aNodo.Attributes(aNombre)
            If Atributo IsNot Nothing Then Return Atributo
            For Each A As XmlAttribute In aNodo.Attributes
                If String.Equals(A.Name, aNombre, StringComparison.OrdinalIgnoreCase) Then Return A
            Next
            Return Nothing
        End Function

    End Class

End Namespace
