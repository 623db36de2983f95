''' <summary>
''' Job position read from CATALOGPUESTO.
''' </summary>
<Serializable()> Public Class cPuesto
    Inherits cClaseBaseConBd
    Sub New(ByVal BD As _Comunes.cbasedatos)
        MyBase.New(BD)
    End Sub

    'Cargado desde CatalogPuesto
    '+-----------------------+--------------+------+-----+---------+-------+
    '| Field                 | Type         | Null | Key | Default | Extra |
    '+-----------------------+--------------+------+-----+---------+-------+
    '| ID                    | int(11)      |      | PRI |         |       |
    '| NOMBRE                | varchar(50)  |      | MUL |         |       |
    '| CatalogFormularioDesigner | varchar(10)  | YES |     |         |       |
    '+-----------------------+--------------+------+-----+---------+-------+

    'El puesto va a indicar entre otras muchas cosas
    'Qué cargo tiene en el lugar de trabajo, en el idioma que haya definido
    'Cuál es es responsable inmediatamente superior
    'Qué página web debe cargarse al lanzar la aplicación para dicho puesto
    Protected pId As String = ""
    Public ReadOnly Property Id As String
        Get
            Return pId
        End Get
    End Property
    Public PanelDeControl As String = ""
    Public Nombre As String = ""
    Public CatalogFormularioDesigner As String = "" 'Páginita para diseñar pantalla diseño puesto específico

    ''' <summary>
    ''' A non-numeric id makes CInt throw; the exception is caught, logged, and gives False.
    ''' </summary>
    Public Function LoadXId(ByVal IdPuesto As String) As Boolean
        Try
            Dim Sel As _Comunes.cSelect_
            Sel = BaseDatos.Select_AllColumnsXId( _
                "CATALOGPUESTO", -1, "ID", CInt(IdPuesto), _Comunes.cQueryGen.eTipoDato.Numero, -1, _Comunes.CDebugItem.eTipoCodigo.Select6, DbgInfo("LoadXId", IdPuesto))
            Return LoadXRow(Sel)
        Catch ex As Exception
            TrataError(ex, "LoadXId", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False on Nothing or EOF. A read error partway leaves the fields already read
    ''' updated.
    ''' </summary>
    Function LoadXRow(ByVal sel As _Comunes.cSelect_) As Boolean
        Try
            If sel Is Nothing Then Return False
            If sel.EOF Then Return False
            pId = sel.Campo("Id").ToString
            Nombre = sel.Campo("Nombre").ToString
            CatalogFormularioDesigner = sel.Campo("CatalogFormularioDesigner").ToString
            ' Read from the PanelControl column.
            PanelDeControl = sel.Campo("PanelControl").ToString
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False
        End Try
    End Function

End Class
