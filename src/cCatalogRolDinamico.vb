''' <summary>
''' Provides a role whose contracts are worked out at run time from the current process's agenda.
''' The role Id is read as an eTipoRolDinamico. Each case picks one responsible person: the agenda
''' creator, the head of an area, a project responsible, or a product responsible. At most one
''' contract is added per call. Ids not listed in the cases, or people that cannot be resolved,
''' leave the contract collection empty.
''' </summary>
<Serializable()> _
Public Class cCatalogRolDinamico
    Inherits cCatalogRol
    Public Sub New(ByVal acom As cComunArea)
        MyBase.New(acom)
    End Sub

    Public Sub New(ByRef OtroRol As cCatalogRol)
        MyBase.New(OtroRol)
    End Sub

    Protected Overrides Sub Leer_Roles()
        'Los roles dinamicos necesitan ciertos datos del formulario
        Try

            ' MiProceso and its Agenda must be set. An exception here is reported before
            ' pContratosRol is reset, so its earlier contents remain.
            Dim aAgenda As cAgenda = MiProceso.Agenda

            Dim idCreador As String = aAgenda.DNICreador

            ' This is True when the current user's DNI equals the DNI of the agenda's creator.
            Dim AccedoPorCreador As Boolean = (MiCom.MiDNI = aAgenda.DNICreador)
            Dim mSeleccion As String = String.Empty

            'Los contratos de los roles
            Dim mTarea As String = String.Empty
            Dim mIdArea As String = String.Empty

            ' The collection is reset before branching, so an unresolved case yields an empty
            ' collection rather than Nothing.
            pContratosRol = New Collection

            Dim MiRolDinamico As eTipoRolDinamico = Id

            Select Case MiRolDinamico

                Case eTipoRolDinamico.ROL_CREADOR
                    ' The creator and area-head cases use the role's own Peso, while the project
                    ' and product cases always use weight 1.
                    Me.AddContrato(aAgenda.Creador.IDContrato, Peso)

                Case eTipoRolDinamico.ROL_JEFE_AREA
                    'Caso del Jefe de área 
                    ' En primer lugar localizamos la estructura que sirve a las peticiones y su icono
                    Dim mArea As cArea = Nothing

                    ' The area is taken from the current user's employee object when that user
                    ' created the agenda, and from the creator's employee object otherwise.
                    ' Nothing is added when the area has no responsible.
                    If AccedoPorCreador Then
                        mArea = MiCom.MiEmpleadoObject.AreaEmpleado
                    Else
                        mArea = aAgenda.Creador.AreaEmpleado
                    End If

                    If _Comunes.cUtilCadena.IsNotNull(mArea.IdResponsable) Then Me.AddContrato(mArea.IdResponsable, Peso)

                Case eTipoRolDinamico.ROL_RESP_PROYECTO, eTipoRolDinamico.ROL_RESPONSABLE_COMERCIAL, eTipoRolDinamico.ROL_RESP_DOCUMENTAL
                    'Caso del Responsable del proyecto
                    ' En primer lugar localizamos la estructura que sirve a las peticiones y su icono
                    Dim mProyecto As cProyecto
                    ' If reading the project throws, Exit Select leaves the collection empty
                    ' without reporting an error.
                    Try
                        mProyecto = MiProceso.Agenda.Proyecto
                    Catch ex As Exception
                        'El proyecto no está seleccionado
                        Exit Select
                    End Try

                    ' The three project roles share one outer case, so the project is fetched once
                    ' and the Id is then switched on again to choose the field.
                    Select Case CType(Me.Id, eTipoRolDinamico)
                        Case eTipoRolDinamico.ROL_RESP_PROYECTO
                            If _Comunes.cUtilCadena.IsNotNull(mProyecto.IdResponsable) Then _
                                        Me.AddContrato(mProyecto.IdResponsable, 1)

                        Case eTipoRolDinamico.ROL_RESP_DOCUMENTAL
                            If _Comunes.cUtilCadena.IsNotNull(mProyecto.IdResponsableDocumental) Then _
                                Me.AddContrato(mProyecto.IdResponsableDocumental, 1)

                        Case eTipoRolDinamico.ROL_RESPONSABLE_COMERCIAL
                            If _Comunes.cUtilCadena.IsNotNull(mProyecto.IdResponsableComercial) Then _
                                Me.AddContrato(mProyecto.IdResponsableComercial, 1)

                    End Select


                Case eTipoRolDinamico.ROL_RESP_TEC_PRODUCTO, eTipoRolDinamico.ROL_RESP_COM_PRODUCTO, _
                        eTipoRolDinamico.ROL_RESP_PREVENTA_PRODUCTO, eTipoRolDinamico.ROL_RESP_FAMILIA_PRODUCTO
                    'Caso de los roles de la estructura de producto
                    'Primero intentamos recuperar el producto seleccionado
                    Dim mProducto As cProducto
                    Try
                        ' Failing to reach the product through the project also ends silently with
                        ' an empty collection.
                        mProducto = MiProceso.Agenda.Proyecto.Producto

                    Catch ex As Exception
                        'NO Hay proyecto
                        Exit Select
                    End Try

                    'Si el producto no existe no se puede determinar el rol
                    If mProducto Is Nothing Then
                        ' A missing product, unlike an exception, is reported, and Exit Try skips
                        ' the rest of the method.
                        TrataError("¬El Producto no existe. No se puede determinar el rol del responsable", "Leer_Roles")
                        Exit Try
                    End If

                    Select Case CType(Me.Id, eTipoRolDinamico)
                        Case eTipoRolDinamico.ROL_RESP_TEC_PRODUCTO

                            If _Comunes.cUtilCadena.IsNotNull(mProducto.ResponsableTecnico) Then _
                                Me.AddContrato(mProducto.ResponsableTecnico, 1)

                        Case eTipoRolDinamico.ROL_RESP_COM_PRODUCTO
                            If _Comunes.cUtilCadena.IsNotNull(mProducto.Responsablecomercial) Then _
                                Me.AddContrato(mProducto.Responsablecomercial, 1)

                        Case eTipoRolDinamico.ROL_RESP_PREVENTA_PRODUCTO
                            If _Comunes.cUtilCadena.IsNotNull(mProducto.ResponsablePreventa) Then _
                                Me.AddContrato(mProducto.ResponsablePreventa, 1)

                        ' The family case does not read mProducto's fields. It queries PROYECTO,
                        ' left-joined to CATALOGPRODUCTO by product and to PRODUCCIONCOMERCIO by
                        ' TIPOCOMERCIO, filtered by the agenda's project and RESPONSABLE=1.
                        Case eTipoRolDinamico.ROL_RESP_FAMILIA_PRODUCTO
                            'Lo recuperamos a través de la familia del producto
                            Dim mSeleccionFamilia As _Comunes.cQueryGen = NewQueryGen

                            mSeleccionFamilia.Table = "PROYECTO"
                            mSeleccionFamilia.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CONTRATO", , "PRODUCCIONCOMERCIO"))
                            mSeleccionFamilia.AddJoin(New _Comunes.cQueryGen.cJoin(, "CATALOGPRODUCTO", _Comunes.cQueryGen.eTipoJoin.cLeftOuter)).OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("PROYECTO." & _
                                                                                                                                                             "PRODUCTO" & _
                                                                                                                                             " = CATALOGPRODUCTO." & _
                                                                                                                                              "ID"))
                            mSeleccionFamilia.AddJoin(New _Comunes.cQueryGen.cJoin(, "PRODUCCIONCOMERCIO", _Comunes.cQueryGen.eTipoJoin.cLeftOuter)).OnCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("CATALOGPRODUCTO." & _
                                                                                                                                                            "TIPOCOMERCIO" & _
                                                                                                                                            " = PRODUCCIONCOMERCIO." & _
                                                                                                                                                            "TIPOCOMERCIO"))
                            mSeleccionFamilia.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.cAnd
                            mSeleccionFamilia.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID", , "PROYECTO"), _
                                                                                               _Comunes.cQueryGen.eTipoCond.cIgual, _
                                                                                               mSeleccionFamilia.AddParam(New _Comunes.cQueryGen.cParam("PRY", CInt(MiProceso.Agenda.IdProyecto), _Comunes.cQueryGen.eTipoDato.cInteger))))
                            mSeleccionFamilia.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("PRODUCCIONCOMERCIO.RESPONSABLE=1"))

                            mSeleccionFamilia.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.cEnDesarrollo
                            mSeleccionFamilia.DbgInfo = DbgInfo("Leer_Roles")

                            Dim aMiSelapoyo As _Comunes.cSelect_ = mSeleccionFamilia.Build_And_Execute_Select()
                            ' Only the first matching row's CONTRATO is used, even if several rows
                            ' match.
                            If Not aMiSelapoyo.EOF Then
                                Me.AddContrato(aMiSelapoyo.Campo("CONTRATO").ToString, 1)
                            End If
                            aMiSelapoyo.Close()


                    End Select

            End Select

        Catch ex As Exception
            TrataError(ex, "Leer_Roles")

        End Try

    End Sub

End Class
