''' <summary>
''' One instance describes one event bound to a form field: the form, the lowercased column, the
''' SQL or script text and the event kind.
''' </summary>
<Serializable()> Public Class cFormularioEventoCampo
    Inherits cClaseBaseConCCom
    Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
    End Sub

    Public NombreFormulario As String = String.Empty
    Public NombreColumna As String = String.Empty

    Public SQlAccion As String = String.Empty
    Public MiCampo As cCatalogProcesoCampo = Nothing
    Public Tipo As eTipoEventoCampo = eTipoEventoCampo.Calculo
    Public Enum eTipoEventoCampo
        ''' <summary>
        ''' Sits far below every other member, so it never collides with a stored event kind.
        ''' </summary>
        Todos = -9999
        Calculo = 0
        ' LA ACCION ES SQL
        OnChange = 1 ' OJO ESTA FUNCION NO ES NECESITA 
        ''' <summary>
        ''' Shares the value 1 with OnChange, so a stored 1 cannot tell the two apart and either
        ''' name matches it.
        ''' </summary>
        Formula = 1 'Es el formula como calculo que se opera desde la configuracion del pivot
        OnCLick = 2 '  SE USA PARA EJECUTAR UNA FORMULA JAVASCRIPT
        OnLoad = 3 ' SE USA PARA EJECUTAR UNA FORMULA JAVASCRIPT
        OnHover = 4 '  SE USA PARA EJECUTAR UNA FORMULA JAVASCRIPT
        Validate = 5 ' SE USA PARA EJECUTAR UNA FORMULA JAVASCRIPT
        'Cajon Eventos formulario
        Al_Editar_Registro_CampoFormulario = 101
        Al_Editar_Nuevo_Registro_CampoFormulario = 104

        Validar_Antes_De_Guardar_Un_Registro_CampoFormulario = 107
        Validar_Antes_De_Eliminar_Registro_CampoFormulario = 102


        En_Vez_De_Insertar_Un_Registro_CampoFormulario = 110
        En_Vez_De_Modificar_Un_Registro_CampoFormulario = 109
        En_Vez_De_Eliminar_Un_Registro_CampoFormulario = 111

        Despues_De_Insertar_Nuevo_Registro_CampoFormulario = 105
        Despues_De_Modificar_Un_Registro_CampoFormulario = 108
        Despues_De_Eliminar_Registro_CampoFormulario = 103

        Al_Cancelar_La_Edicion_CampoFormulario = 106

        '***************************************************************************
        'El panel de control del Grid
        'Cajones 150
        Validar_Antes_De_Mover_Card = 150 ' >>>> lo que entra
        Al_mover_Kanban_Card = 151 ' >>>> lo que entra
        Despues_De_Mover_Card = 152 ' >>>> lo que entra 
        Formulario_Para_Mover_Card = 153 ' >>>> lo que entra 


        'Cajones 200
        Formulario_Antes_de_cargar_datos = 200
        Formulario_Despues_de_cargar_datos = 201
        Formulario_Calculo_General_Del_formulario = 202
        Formulario_ValidadorDel_formulario = 203 ' >>>> lo que entra
        Formulario_Antes_de_insertar = 204
        Formulario_Antes_de_guardar = 205
        Formulario_En_vez_de_guardar = 206
        Formulario_En_Vez_de_Insertar = 207
        Formulario_En_Vez_de_Borrar = 208
        Formulario_Despues_de_Insertar = 209
        Formulario_Despues_de_guardar = 210
        Formulario_Antes_de_Borrar = 211
        Formulario_Despues_de_Borrar = 212
    End Enum

    ''' <summary>
    ''' Returns False at end of data; on an exception the error goes to TrataError and the
    ''' result is the Boolean default, False.
    ''' </summary>
    Public Overridable Function LoadXRow__(ByRef Sel As _Comunes.cSelect_) As Boolean
        Try
            If Sel.EOF Then Return False
            NombreFormulario = Sel.Campo("CatalogFormularioDesigner").ToString
            NombreColumna = Sel.Campo("Campo").ToString.ToLower
            SQlAccion = Sel.Campo("Calculo").ToString
            ' Calculo is the fallback passed in; CType accepts any integer, even one that
            ' names no member.
            Tipo = CType(Sel.CampoNumSiExiste("Tipo", eTipoEventoCampo.Calculo), eTipoEventoCampo)
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXRow")
        End Try
    End Function
    ''' <summary>
    ''' Attribute names are lowercase here, unlike the row column names. Nothing as input
    ''' returns False.
    ''' </summary>
    Public Overridable Function LoadXXML__(ByRef aXMLCalc As Xml.XmlNode) As Boolean
        Try
            If aXMLCalc Is Nothing Then Return False
            NombreFormulario = _Comunes.cUtilXML.strAttribute(aXMLCalc, "catalogformulariodesigner")
            ' Lowercased like the row loader, so both sources give the same NombreColumna.
            NombreColumna = _Comunes.cUtilXML.strAttribute(aXMLCalc, "campo").ToLower
            SQlAccion = _Comunes.cUtilXML.strAttribute(aXMLCalc, "calculo").ToString
            Tipo = CType(_Comunes.cUtilXML.IntAttribute(aXMLCalc, "tipo", eTipoEventoCampo.Calculo), eTipoEventoCampo)
            'cargar el codigo/formula
            Return True
        Catch ex As Exception
            Me.TrataError(ex, "LoadXXML")
        End Try
    End Function

End Class
