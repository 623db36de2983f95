Imports _Comunes

''' <summary>
''' Employee selector field. It searches employees by text, optionally limited to the contracts of a
''' role or to ids returned by a configured SQL query.
''' </summary>
<System.Serializable()> Public Class cCatalogProcesoCampo_Empleado
    Inherits cCatalogProcesoCampo

    Public Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
    ''' <summary>
    ''' Builds a comma-separated list of contract ids and passes it, with the search text, the
    ''' include-leavers flag and the result limit, to cEmpleado.EmpleadosXTextoBusqueda.
    ''' selemp_include_ex falls back to the company setting, and autocomplete_maxresults defaults to
    ''' -1.
    ''' </summary>
    Public Overridable Function BuscarEmpleados(ByVal Query As String) As Microsoft.VisualBasic.Collection
        Dim IncludeBaja As Boolean = Me.PropiedadesAvanzadas.ItemValueBool("selemp_include_ex", Me.MiCom.Habilitado("CONFIG_SELECTOR_DE_EMPLEADOS_MOSTRARBAJAS"))

        Dim Max As Integer = Me.PropiedadesAvanzadas.ItemValueInt("autocomplete_maxresults", -1)
        Dim Lista As String = String.Empty

        'comprobamos si hay filtro por ROL/userrol
        Dim rol As String = Me.PropiedadesAvanzadas.ValorXClave("userrol", Me.MiCom, Nothing, Nothing, Nothing)
        Dim SQLRolList As String = Me.PropiedadesAvanzadas.SQLxClave("usersql")

        ' A numeric userrol takes precedence. usersql is used only when the role is empty or not
        ' numeric.
        If Not cUtilCadena.IsNull(rol) And IsNumeric(rol) Then
            Dim p As cProceso = Me.MiFormulario.BuscarProcesoOrigen
            Dim oRol As cCatalogRol = cCatalogRol.GetApropiateRolObject(Me.MiCom, rol, p)
            oRol.LoadXId(rol)

            Dim objStrBuilder As New System.Text.StringBuilder
            Dim punto As String = String.Empty
            ' Joins the contract ids with commas and no trailing comma. For example, contracts 12,
            ' 15 and 20 give "12,15,20".
            For Each oCont As cContratoRolInfo In oRol.ContratosRol
                objStrBuilder.Append(punto & oCont.IdContrato)
                punto = ","
            Next
            Lista = objStrBuilder.ToString
        ElseIf Not cUtilCadena.IsNull(SQLRolList) Then
            Dim objStrBuilder As New System.Text.StringBuilder
            Try
                Dim p As cProceso = Me.MiFormulario.BuscarProcesoOrigen
                Dim a As cAgenda = Nothing
                Dim c As cCatalogProceso = Nothing
                If Not p Is Nothing Then
                    a = p.Agenda
                    c = p.CatalogProceso
                End If
                ' Fills in variables from the origin process's agenda and catalog, which are
                ' Nothing when there is no origin process, together with this form. Values are
                ' inserted without added quotes.
                SQLRolList = cUtilSustituirVariables.SustituirVariables(Me.MiCom, SQLRolList, a, Nothing, c, Me.MiFormulario, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
                Dim sqlSelect As New cSelect_(Me.BaseDatos, SQLRolList)
                Dim punto As String = String.Empty
                Dim iditem As Integer = 0
                Do While Not sqlSelect.EOF
                    ' Reads the first column as a number, with -1 when it is missing. Only ids
                    ' greater than zero are added to the list.
                    iditem = sqlSelect.CampoNumSiExiste(0, -1)
                    If iditem > 0 Then
                        objStrBuilder.Append(punto & iditem.ToString)
                        punto = ","
                    End If
                    sqlSelect.MoveNext()
                Loop
                sqlSelect.Close()
            Catch ex As Exception
                Me.TrataError(ex, "BuscarEmpleados", "", False)
            End Try
            Lista = objStrBuilder.ToString
        End If

        Return cEmpleado.EmpleadosXTextoBusqueda(Me.MiCom, Query, IncludeBaja, Lista, Max, "basic")
    End Function
    ''' <summary>
    ''' Creates a new employee field with the same context and error-marking setting, then lets
    ''' Auxclonar_ copy the rest.
    ''' </summary>
    Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
        Dim c As New cCatalogProcesoCampo_Empleado(Me.MiCom, Me.ConError.Habilitado)
        Return Me.Auxclonar_(c, completo)
    End Function

End Class
