' Builds the XML documents that describe the current schema and registers each one, by file name,
' on a cSys_EsquemaXML record. It can also save each document into a folder.
' GenerarEsquemaXML_Completo drives the full run: it loads or creates the default schema, then
' adds documents in order: first-glance definitions, the repository list, tree and first-glance
' repositories, forms, processes and script libraries. Form generation is routed by schema version
' to the XML3 or XML4 generators, and process generation reads several workflow catalog tables in
' a fixed order. The extraction routines copy logos, icons and reports into SYS_ESQUEMAXML_ARCHIVO
' with INSERT ... SELECT and write the binaries out to the target folder.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports _Comunes
Imports System.Xml
Imports System.Text
Imports System.IO


''' <summary>
''' Every member is Shared and the class holds no state. Each method gets its database, data model
''' and schema settings only through the cComunArea argument, so calls share nothing except what
''' they write to the database.
''' </summary>
Public Class cEsquemaXMLGenerador
    ''' <summary>
    ''' Placeholder token in the file-name templates below, replaced with String.Replace. For
    ''' example, ARBOL for repository id 7 becomes "_arbol.7.xml", and PROCESO for process id 12
    ''' becomes "_proceso.12.xml".
    ''' </summary>
    Public Const SUSTITUIR As String = "[%SUSTITUIR%]"
    Public Const REPOSITORIOS As String = "_repositorios.xml"
    Public Const ARBOL As String = "_arbol." & SUSTITUIR & ".xml"
    Public Const PROCESO As String = "_proceso." & SUSTITUIR & ".xml"
    ''' <summary>
    ''' Name for the first-glance document that is not tied to a repository. PRIMERVISTAZO_REP is
    ''' the per-repository variant and carries the repository id.
    ''' </summary>
    Public Const PRIMERVISTAZO_DEF As String = "_primer_vistazo.xml"
    Public Const PRIMERVISTAZO_REP As String = "_primer_vistazo." & SUSTITUIR & ".xml"
    Public Const PLAN_PC_GENERARESQUEMAXML As String = "PLAN_PC_GENERARESQUEMAXML"
    Public Const PLAN_PC_GENERARESQUEMAXMLFORMULARIO As String = "PLAN_PC_GENERARESQUEMAXMLFORMULARIO"
    ''' <summary>
    ''' Used to build the "class|method" debug strings passed to the query generator.
    ''' </summary>
    Public Const NombreClase As String = "cEsquemaXMLGenerador"

    ''' <summary>
    ''' Returns True only if every step runs without an exception escaping to the outer Catch.
    ''' Failures while saving or adding a single form or process are trapped per item and collected
    ''' in lErrores, so they do not change the result. Each document is registered on lEsq under the
    ''' same name it would have on disk.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_Completo(ByVal aCom As cComunArea, ByVal RutaXML As String, ByVal IdEsquema As String) As Boolean
        Try
            Dim lWarnings As New System.Text.StringBuilder
            ''xNEXUS-1412
            Dim lEsq As New cSys_EsquemaXML(aCom)
            ' Ensures lEsq refers to a default schema record, loading it or creating it, before
            ' the Clear call and the AddXML calls that follow.
            If Not lEsq.LoadDefault Then
                lEsq.CrearDefault()
            End If
            ' Runs before the first AddXML, so every document added below is added after it.
            ' Moving it later would affect documents already registered in this run.
            lEsq.Clear()
            'end ''xNEXUS-1412

            Dim lSalvarArchivos As Boolean = (Not (cUtilCadena.IsNull(RutaXML)))

            ' ** PREPARACION Y GENERACION **

            Dim lNombreXML As String
            Dim lXML As XmlDocument
            Dim lRepositorios As XmlDocument

            ' No IdRepositorio is set here, so this loads the default first glance. If the
            ' conversion yields Nothing, that document is neither saved nor added.
            Dim lPrimerVistazo As New cPrimerVistazo(aCom)
            lPrimerVistazo.CargarPrimervistazo(aCom)
            lNombreXML = PRIMERVISTAZO_DEF

            lXML = lPrimerVistazo.PrimerVistazo2XML
            If Not lXML Is Nothing Then
                If lSalvarArchivos Then
                    ' Paths are built by joining the folder and the file name with a backslash, so
                    ' RutaXML is expected without a trailing separator.
                    lXML.Save(RutaXML & "\" & lNombreXML)
                End If
                ''xNEXUS-1412
                lEsq.AddXML(lNombreXML, lXML)
                'end ''xNEXUS-1412
            End If

            ' Unlike the other documents, the repository list is saved and added with no Nothing
            ' check.
            lRepositorios = cRepositorio.TodosLosRepositorios2XML(aCom)

            If lSalvarArchivos Then
                lRepositorios.Save(RutaXML & "\" & REPOSITORIOS)
            End If
            ''xNEXUS-1412
            lEsq.AddXML(REPOSITORIOS, lRepositorios)
            'end 

            For Each lRep As cRepositorio In cRepositorio.TodosLosRepositoriosXBBDD(aCom, False, False)
                ' Only Arbol and PrimerVistazo repositories produce a document, and every other
                ' repository type is passed over. A tree repository with id 7 is stored as
                ' "_arbol.7.xml".
                If lRep.Tipo = cRepositorio.eTipo.Arbol Then
                    lXML = lRep.TodosLosElementos2XML
                    If Not lXML Is Nothing Then
                        If lSalvarArchivos Then
                            lXML.Save(RutaXML & "\" & ARBOL.Replace(SUSTITUIR, lRep.Id))
                        End If
                        ''xNEXUS-1412
                        lEsq.AddXML(ARBOL.Replace(SUSTITUIR, lRep.Id), lXML)
                        'end 

                    End If
                ElseIf lRep.Tipo = cRepositorio.eTipo.PrimerVistazo Then
                    ' A fresh cPrimerVistazo is created per repository. IdRepositorio must be set
                    ' before CargarPrimervistazo so the load uses that repository's id, which also
                    ' names the file, for example "_primer_vistazo.7.xml".
                    Dim lRepPrimVistazo As New cPrimerVistazo(aCom)
                    lRepPrimVistazo.IdRepositorio = lRep.Id
                    lRepPrimVistazo.CargarPrimervistazo(aCom)

                    lNombreXML = PRIMERVISTAZO_REP.Replace(SUSTITUIR, lRep.Id)
                    lXML = lRepPrimVistazo.PrimerVistazo2XML
                    If Not lXML Is Nothing Then
                        If lSalvarArchivos Then
                            lXML.Save(RutaXML & "\" & lNombreXML)
                        End If
                        ''xNEXUS-1412
                        lEsq.AddXML(lNombreXML, lXML)
                        'end 
                    End If
                End If
            Next

            Dim lErrores As New StringBuilder
            ' A Nothing form name is passed straight through to the version-specific generators,
            ' together with the _Sindefinir version value.
            Dim lformularios As Microsoft.VisualBasic.Collection = GenerarEsquemaXML_Formularios(aCom, Nothing, cSys_EsquemaXMLBase.eVersionEsquemaXML._Sindefinir)

            lNombreXML = String.Empty
            For Each lForm As cEsquemaXMLGenerador_Formulario In lformularios
                Try
                    ' The file name is the lower-cased form name plus ".xml", so a form named
                    ' "Clientes" becomes "clientes.xml". Forms with the same lower-cased name
                    ' therefore share a file name.
                    lNombreXML = lForm.Nombre.ToLower & ".xml"
                    If lSalvarArchivos Then
                        lForm.Doc.Save(RutaXML & "\" & lNombreXML)
                    End If
                    ''xNEXUS-1412
                    lEsq.AddXML(lNombreXML, lForm.Doc)
                    'Si hay algo en warning no esta ok me guardo el informe
                    If cUtilCadena.IsNotNull(lForm.Warnings.ToString) Then
                        ' Warnings are gathered per form as a name line followed by its warning
                        ' text, but only when the form reports non-empty warnings.
                        lWarnings.AppendLine(lForm.Nombre)
                        lWarnings.AppendLine(lForm.Warnings.ToString)
                    End If
                Catch ex As Exception
                    lErrores.AppendLine("Nombre:" & lNombreXML & " Excepcion: " & ex.Message)
                End Try
            Next

            ' también los archivos de METODOS
            Dim lColProcEsquemas As Collection = GenerarEsquemaXML_Procesos(aCom)
            ' If GenerarEsquemaXML_Procesos caught an exception it returns Nothing. Iterating that
            ' throws into the outer Catch, so the whole run returns False.
            For Each lProc As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 In lColProcEsquemas
                Try

                    ' Each process document is named from its Id through the PROCESO template.
                    lNombreXML = PROCESO.Replace(SUSTITUIR, lProc.Id)
                    If lSalvarArchivos Then
                        lProc.Doc.Save(RutaXML & "\" & lNombreXML)
                    End If
                    ''xNEXUS-1412
                    lEsq.AddXML(lNombreXML, lProc.Doc)
                    'end ''xNEXUS-1412

                Catch ex As Exception
                    lErrores.AppendLine("Nombre:" & lNombreXML & " Excepcion: " & ex.Message)
                End Try

            Next
            'El editor de procesos (EDP) No l va a usar la entidad Esquema por lo que tenemos que generar sus archivos a nosotros
            ''xNEXUS-1412
            '   ESQUEMAXML_LIBRERIAS_USUARIO (solo extraemos ficheros)
            ExtraerLibreriasDeScript(aCom, RutaXML, lEsq)
            '   ESQUEMAXML_ICONO 
            ExtraerFicheroDeIconoARuta(aCom, RutaXML, lEsq.Id)
            '   ESQUEMAXML_Archivo (logo)
            ExtraerFicheroDeLogoARuta(aCom, RutaXML, lEsq.Id)
            '   ESQUEMAXML_Informe
            ExtraerInformeARuta(aCom, RutaXML, lEsq.Id)

            ' Reaching this line means the four extraction calls above also returned. Each traps
            ' its own exceptions, so a failure there leaves the result True.
            GenerarEsquemaXML_Completo = True
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "GenerarEsquemaXML_Completo", False)
            GenerarEsquemaXML_Completo = False

        End Try

    End Function
    ''' <summary>
    ''' Regenerates forms for one name and an optional forced version and merges them into the
    ''' default schema without clearing it. Nothing is written to disk. Exceptions from LoadDefault,
    ''' CrearDefault or the generators are not trapped here and reach the caller. The result is True
    ''' when no single form failed to be added.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_FormularioSimple(ByVal aCom As cComunArea, ByVal NBFormulario As String, ByVal ForzarVersion As cSys_EsquemaXMLBase.eVersionEsquemaXML) As Boolean
        ''xNEXUS-1412
        Dim lEsq As New cSys_EsquemaXML(aCom)
        If Not lEsq.LoadDefault Then
            lEsq.CrearDefault()
        End If
        'end ''xNEXUS-1412

        Dim lWarnings As New System.Text.StringBuilder
        Dim lformularios As Microsoft.VisualBasic.Collection = GenerarEsquemaXML_Formularios(aCom, NBFormulario, ForzarVersion)

        Dim lErrores As New StringBuilder
        Dim lNombreXML As String = String.Empty
        For Each lForm As cEsquemaXMLGenerador_Formulario In lformularios
            Try
                lNombreXML = lForm.Nombre.ToLower & ".xml"
                ''xNEXUS-1412
                lEsq.RemoveXMLXNombre(lNombreXML)
                lEsq.AddXML(lNombreXML, lForm.Doc)
                'end ''xNEXUS-1412
                'Si hay algo en warning no esta ok me guardo el informe
                If cUtilCadena.IsNotNull(lForm.Warnings.ToString) Then
                    lWarnings.AppendLine(lForm.Nombre)
                    lWarnings.AppendLine(lForm.Warnings.ToString)
                End If
            Catch ex As Exception
                lErrores.AppendLine("Nombre:" & lNombreXML & " Excepcion: " & ex.Message)

            End Try
        Next
        ' Only per-form exceptions count toward the result. Warnings are collected but do not make
        ' it False.
        Return lErrores.Length = 0
    End Function


    ''' <summary>
    ''' Runs in two passes over CATALOGFORMULARIODESIGNERELEMENTODISENO rows that have non-null
    ''' DATOS and CATALOGELEMENTODISENO=3. The first pass copies them into SYS_ESQUEMAXML_ARCHIVO.
    ''' The second writes each DATOS blob to a file. A row with ID 45 is stored with NOMBRE "ed45"
    ''' and written as "ed45.jpg". CInt(IdEsquemaXML) throws on a non-numeric id, and the Catch
    ''' reports that.
    ''' </summary>
    Public Shared Sub ExtraerFicheroDeLogoARuta(ByVal aCom As cComunArea, ByVal ruta As String, ByVal IdEsquemaXML As String)
        Try
            ' With no target folder, neither the database copy nor the file export runs.
            If cUtilCadena.IsNull(ruta) Then
                Exit Sub
            End If

            Dim Query As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Query.Table = aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
            ' The first subselect column is a constant holding the schema id, so every copied row
            ' is tagged with IDESQUEMA.
            Query.Columnas.Add(New cQueryGen.cExp(CInt(IdEsquemaXML)))
            ' Builds the NOMBRE value by joining the literal 'ed' with the row ID converted to
            ' text, through the query generator's "&" function.
            Dim expInt2char As New cQueryGen.cExpFuncion("&")
            expInt2char.ParametrosDeFuncion.Add(New cQueryGen.cExp("'ed'"))
            expInt2char.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("INT_TO_CHAR", "ID"))
            Query.Columnas.Add(expInt2char)
            Query.Columnas.Add(New cQueryGen.cExp("DATOS"))

            Query.WhereCondition.Booleancond = cQueryGen.eBooleanCond.and_cond
            ' The filter is NOT (DATOS IS NULL) AND CATALOGELEMENTODISENO=3. The export query
            ' below repeats it so the files written match the rows copied.
            Query.WhereCondition.Condiciones.Add(cQueryGen._NotCond(New cQueryGen.cCond("DATOS", cQueryGen.eTipoCond.IsNullCond, String.Empty)))
            ''NEXUS-3002
            Query.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGELEMENTODISENO=3"))

            Dim SE As New cQueryGen.cExpSubselect(Query)
            Dim QInsert As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            QInsert.TipoOperacion = cQueryGen.eTipoOperacion.InsertSelect
            QInsert.Table = "SYS_ESQUEMAXML_ARCHIVO"
            ' These three columns are filled in order from the subselect's three columns: schema
            ' id, prefixed name, then the DATOS blob.
            QInsert.Columnas = cQueryGen._Str2ListOfColumns("IDESQUEMA,NOMBRE,IMAGEN")
            QInsert.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            QInsert.DbgInfo = "cEsquemaXMLGenerador|ExtraerFicheroDeLogoARuta"
            QInsert.Build_And_Execute_InsertFromSubSelect(SE)


            Dim Q = aCom.BaseDatos.NewQueryGenerator
            Q.Table = (aCom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO)
            Q.Columnas.Add(New cQueryGen.cExp("ID"))
            Q.Columnas.Add(New cQueryGen.cExp("'.jpg'", "IMAGEN"))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.and_cond
            Q.WhereCondition.Condiciones.Add(cQueryGen._NotCond(New cQueryGen.cCond("DATOS", cQueryGen.eTipoCond.IsNullCond, String.Empty)))
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGELEMENTODISENO=3"))

            Q.OrderBy.Add(New cQueryGen.cExp("ID"))
            Q.DbgInfo = "cEsquemaXMLGenerador|ExtraerFicheroDeLogoARuta"
            Q.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA

            Dim sel As cSelect_ = Q.Build_And_Execute_Select

            While Not sel.EOF
                Dim id As String = sel.Campo("ID").ToString
                Dim img As String = sel.Campo("IMAGEN").ToString

                Dim nombre As New System.IO.FileInfo(img)
                ' The output name is built from the ID with a fixed ".jpg" extension and a forward
                ' slash separator, whatever the stored data holds.
                aCom.BaseDatos.LeerArchivo("CATALOGFORMULARIODESIGNERELEMENTODISENO", "DATOS", "WHERE ID=" & id, ruta & "/ed" & id & ".jpg", -1)
                sel.MoveNext()
            End While
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ExtraerFicheroDeLogoARuta", False)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when CATALOGREPORT is missing or no folder is given. Otherwise it copies every
    ''' report row, with no filter, into SYS_ESQUEMAXML_ARCHIVO, using FICHERO as NOMBRE and
    ''' FICHERODATOS as IMAGEN. It then writes each FICHERODATOS blob to the folder under its stored
    ''' FICHERO name.
    ''' </summary>
    Public Shared Sub ExtraerInformeARuta(ByVal aCom As cComunArea, ByVal ruta As String, ByVal IdEsquemaXML As String)
        Try
            If Not aCom.BaseDatos.ExisteTabla("CATALOGREPORT") Then Exit Sub
            If cUtilCadena.IsNull(ruta) Then
                Exit Sub
            End If

            Dim Query As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            Query.Table = "CATALOGREPORT"
            ' Three subselect columns map in order to IDESQUEMA, NOMBRE and IMAGEN of the insert
            ' below.
            Query.Columnas.Add(New cQueryGen.cExp(CInt(IdEsquemaXML)))
            Query.Columnas.Add(New cQueryGen.cExp("FICHERO"))
            Query.Columnas.Add(New cQueryGen.cExp("FICHERODATOS"))
            Dim SE As New cQueryGen.cExpSubselect(Query)

            Dim QInsert As cQueryGen = aCom.BaseDatos.NewQueryGenerator
            QInsert.TipoOperacion = cQueryGen.eTipoOperacion.InsertSelect
            QInsert.Table = "SYS_ESQUEMAXML_ARCHIVO"
            QInsert.Columnas = cQueryGen._Str2ListOfColumns("IDESQUEMA,NOMBRE,IMAGEN")
            QInsert.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            QInsert.DbgInfo = "cEsquemaXMLGenerador|ExtraerInformeARuta"
            QInsert.Build_And_Execute_InsertFromSubSelect(SE)


            Dim Q = aCom.BaseDatos.NewQueryGenerator
            Q.Table = ("CATALOGREPORT")
            ' DISTINCT over ID and FICHERO, ordered by ID. If two rows store the same FICHERO, the
            ' later ID overwrites the earlier file.
            Q.Distinct = True
            Q.Columnas = cQueryGen._Str2ListOfColumns("ID,FICHERO")
            Q.OrderBy.Add(New cQueryGen.cExp("ID"))
            Q.DbgInfo = "cEsquemaXMLGenerador|ExtraerInformeARuta"
            Q.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA

            Dim sel As cSelect_ = Q.Build_And_Execute_Select

            Dim nombresDeFicherosTempo As New Microsoft.VisualBasic.Collection
            While Not sel.EOF
                Dim id As String = sel.Campo("ID").ToString
                Dim nombreFichero As String = sel.Campo("FICHERO").ToString

                Dim infofichero As New System.IO.FileInfo(nombreFichero)
                aCom.BaseDatos.LeerArchivo("CATALOGREPORT", "FICHERODATOS", "WHERE ID=" & id, ruta & "/" & nombreFichero, -1)

                sel.MoveNext()
            End While


        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ExtraerFicheroDeLogoARuta", False)
        End Try
    End Sub

    ''' <summary>
    ''' The INSERT ... SELECT into SYS_ESQUEMAXML_ARCHIVO runs even when ruta is empty; the path is
    ''' only checked before the file export. Icons are named "ico" plus ID plus the extension of
    ''' NOMBRE, so ID 8 with NOMBRE "flecha.png" becomes "ico8.png", and a NOMBRE without an
    ''' extension gives just "ico8".
    ''' </summary>
    Public Shared Sub ExtraerFicheroDeIconoARuta(ByVal aCom As cComunArea, ByVal ruta As String, ByVal IdEsquemaXML As String)
        Try
            ' extraer los iconos:
            Dim Query = aCom.BaseDatos.NewQueryGenerator
            ' For an Oracle database reporting version "11", the sequence's NEXTVAL is added as
            ' the first selected column. The insert column list below adds ID under the same test,
            ' so both lists keep four matching columns.
            If aCom.BaseDatos.type() = "oracle" And aCom.BaseDatos.version() = "11" Then
                Query.Columnas.Add(New cQueryGen.cExp("SYS_ESQUEMAXML_ARCHIVO_ID_SEQ.NEXTVAL"))
            End If
            Query.Columnas.Add(New cQueryGen.cExp(CInt(IdEsquemaXML)))
            Dim expInt2char As New cQueryGen.cExpFuncion("&")
            expInt2char.ParametrosDeFuncion.Add(New cQueryGen.cExp("'ico'"))
            expInt2char.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("INT_TO_CHAR", "ID"))
            Query.Columnas.Add(expInt2char)
            Query.Columnas.Add(New cQueryGen.cExp("ARCHIVO"))
            Query.Table = "CATALOGICONO"
            ' There is a single NOT ARCHIVO IS NULL condition, so the or_cond grouping filters
            ' exactly as and_cond would.
            Query.WhereCondition.Booleancond = cQueryGen.eBooleanCond.or_cond
            Query.WhereCondition.Condiciones.Add(cQueryGen._NotCond(New cQueryGen.cCond(New cQueryGen.cExp("ARCHIVO"), cQueryGen.eTipoCond.IsNullCond, _
                                      New cQueryGen.cExpNull)))


            Dim SubSelect As New cQueryGen.cExpSubselect(Query)

            Dim QInsert = aCom.BaseDatos.NewQueryGenerator
            QInsert.TipoOperacion = cQueryGen.eTipoOperacion.InsertSelect
            QInsert.Table = "SYS_ESQUEMAXML_ARCHIVO"
            If aCom.BaseDatos.type() = "oracle" And aCom.BaseDatos.version() = "11" Then
                QInsert.Columnas.Add(New cQueryGen.cExpCol("ID"))
            End If
            QInsert.Columnas.Add(New cQueryGen.cExpCol("IDESQUEMA"))
            QInsert.Columnas.Add(New cQueryGen.cExpCol("NOMBRE"))
            QInsert.Columnas.Add(New cQueryGen.cExpCol("IMAGEN"))
            QInsert.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            QInsert.DbgInfo = "cEsquemaXMLGenerador|ExtraerFicheroDeIconoARuta"
            QInsert.Build_And_Execute_InsertFromSubSelect(SubSelect)

            Dim Q = aCom.BaseDatos.NewQueryGenerator
            Q.Table = ("CATALOGICONO")
            Q.Distinct = True
            Q.Columnas = cQueryGen._Str2ListOfColumns("ID,NOMBRE")
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.or_cond
            Q.WhereCondition.Condiciones.Add(cQueryGen._NotCond(New cQueryGen.cCond(New cQueryGen.cExp("ARCHIVO"), cQueryGen.eTipoCond.IsNullCond, _
                                                    New cQueryGen.cExpNull)))
            Q.OrderBy.Add(New cQueryGen.cExp("ID"))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            Q.DbgInfo = "cEsquemaXMLGenerador|ExtraerFicheroDeIconoARuta"
            Dim sel As cSelect_ = Q.Build_And_Execute_Select

            ' Only the file export depends on the folder. The database copy above has already run
            ' by this point.
            If cUtilCadena.IsNull(ruta) Then Exit Sub

            While Not sel.EOF
                Dim id As String = sel.Campo("ID").ToString
                Dim iconito As String = sel.Campo("NOMBRE").ToString
                Dim nombre As New System.IO.FileInfo(iconito)
                ' FileInfo.Extension includes the leading dot, or is empty when the name has no
                ' extension.
                Dim ext As String = nombre.Extension
                aCom.BaseDatos.LeerArchivo("CATALOGICONO", "ARCHIVO", "WHERE ID=" & id, ruta & "/ico" & id & ext, -1)
                sel.MoveNext()
            End While
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ExtraerFicheroDeIconoARuta", False)
        End Try
    End Sub
    ''' <summary>
    ''' Skips everything when CATALOGPRO is missing or no folder is given. In that case no
    ''' "_catalogpro_" documents are added to EsqXML either, so a run without a path registers no
    ''' libraries. Each row is loaded into a cCatalogPro, converted, saved as
    ''' "_catalogpro_&lt;Nombre&gt;.xml" and added to EsqXML.
    ''' </summary>
    Public Shared Sub ExtraerLibreriasDeScript(ByVal aCom As cComunArea, ByVal ruta As String, ByVal EsqXML As cSys_EsquemaXML)
        Try
            If Not aCom.BaseDatos.ExisteTabla("CATALOGPRO") Then Exit Sub

            If cUtilCadena.IsNull(ruta) Then Exit Sub

            Dim sel As cSelect_ = aCom.BaseDatos.Select_AllRows("CATALOGPRO", -1, String.Empty, -1, _
                                                                CDebugItem.eTipoCodigo.CONSULTA, _
                                                                "cEsquemaXMLGenerador|ExtraerLibreriasDeScript")

            While Not sel.EOF
                Dim lLib As New cCatalogPro(aCom)
                lLib.LoadXRow(sel)
                Dim lNombreXML As String = "_catalogpro_" & lLib.Nombre & ".xml"
                Dim lXML As XmlDocument = lLib.CatalogPro2XML
                If Not lXML Is Nothing Then
                    lXML.Save(ruta & "\" & lNombreXML)
                    EsqXML.AddXML(lNombreXML, lXML)
                End If
                sel.MoveNext()
            End While
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "ExtraerFicheroDeIconoARuta", False)
        End Try

    End Sub
    ''' <summary>
    ''' Builds one process object per catalog process and then enriches it from dependent tables in
    ''' a fixed order: role types, phases, unbound buttons, answers and notified roles. Keyed VB
    ''' Collections act as lookup indexes: process id to process, role id to role helper, phase id
    ''' to owning process, and answer id to owning process. Each later step needs the index filled
    ''' by an earlier one. Any exception makes the function return Nothing with no error reported.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_Procesos(ByVal acom As cComunArea) As Collection
        Try


            ''xnexus-19630
            '' 0 CARGAMOS TODOS LOS METODOS

            Dim select1 As cSelect_ = acom.BaseDatos.Select_AllRows(acom.DataModel.WF_CATALOGPROCESO _
                                                                         , -1 _
                                                                         , "ID" _
                                                                         , -1 _
                                                                         , CDebugItem.eTipoCodigo.CONSULTA _
                                                                         , cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos")
            Dim lCatProc As New Collection
            Dim lCatFase As New Collection
            Dim lCatFaseResp As New Collection
            Dim lCatRolParam As New Collection
            While Not select1.EOF
                Dim proc As New cEsquemaXMLGenerador_Proceso_DPLAN2XML2(acom)
                Dim id As String = select1.Campo("id").ToString
                ' Collection.Add throws on a duplicate key, so the Contains check keeps only the
                ' first row for each id. Rows that LoadProcXRow rejects are dropped.
                If Not lCatProc.Contains(id) Then
                    If proc.LoadProcXRow(select1) Then
                        lCatProc.Add(proc, proc.Id)
                    End If
                End If

                select1.MoveNext()
            End While
            select1.Close()
            ''cargamos todos los tipos roles y parametros
            Dim Q As cQueryGen = acom.BaseDatos.NewQueryGenerator
            Q.Columnas.Add(New cQueryGen.cExpCol("ID", Nothing, "TR"))
            Q.Columnas.Add(New cQueryGen.cExpCol("DESCRIPCION", Nothing, "TR"))
            Q.Columnas.Add(New cQueryGen.cExpCol("TIPO", Nothing, "TR"))
            Q.Columnas.Add(New cQueryGen.cExpCol("ID_TIPO", Nothing, "TR"))
            ' The PARAM_ aliases keep TRP's ID and other columns apart from TR's in the result
            ' row.
            Q.Columnas.Add(New cQueryGen.cExpCol("ID", "PARAM_ID", "TRP")) ''Alias requerido
            Q.Columnas.Add(New cQueryGen.cExpCol("TXTSQL", "PARAM_TXTSQL", "TRP")) ''Alias requerido 
            Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGPROCESO", "PARAM_CATALOGPROCESO", "TRP"))
            Q.Table = acom.DataModel.WF_CATALOG_TIPOROL
            Q.AliasAs = "TR"
            ' This is a LEFT JOIN with TR.TIPO=8 in the ON clause rather than in WHERE. Every role
            ' type row is returned, and only rows that match both conditions get non-null PARAM_
            ' columns.
            Dim Join As New cQueryGen.cJoin("TRP", acom.DataModel.WF_CATALOGTIPOROLPARAMETRIZABLE, cQueryGen.eTipoJoin.LeftJoin)
            Join.OnCondition.Booleancond = cQueryGen.eBooleanCond.and_cond
            Join.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TRP.ID=TR.ID_TIPO"))
            Join.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TR.TIPO=8"))

            Q.Joins.Add(Join)
            Q.DbgInfo = cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos"
            Q.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            '''end of nexus-19738
            select1 = Q.Build_And_Execute_Select
            While Not select1.EOF

                Dim idTipoRol As String = select1.Campo("id").ToString
                ' Only the first row per role id is kept. Later rows for the same role, such as
                ' extra parameter matches, are ignored.
                If Not lCatRolParam.Contains(idTipoRol) Then
                    Dim rolTipoRol As New cEsquemaXMLGenerador_Proceso_DPLAN2XML2.cDPLAN_AuxTipoRol
                    rolTipoRol.LoadXRow(select1, acom)
                    lCatRolParam.Add(rolTipoRol, idTipoRol)
                End If
                select1.MoveNext()
            End While
            select1.Close()
            '' agregamos las fases
            select1 = acom.BaseDatos.Select_AllRows(acom.DataModel.WF_CATALOGFASE _
                                                  , -1 _
                                                  , "CATALOG_PROCESO" _
                                                  , -1 _
                                                  , CDebugItem.eTipoCodigo.CONSULTA _
                                                  , cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos")

            While Not select1.EOF
                ' Phases whose process was not loaded are skipped. lCatFase maps each phase id to
                ' its owning process object, not to a separate phase object, and the first mapping
                ' wins.
                Dim idFase As String = select1.CampoSiExiste("Id", String.Empty).ToString
                Dim idCatProc As String = select1.CampoSiExiste("Catalog_Proceso", String.Empty).ToString
                ''cargamos el DPLAN en su interior
                If lCatProc.Contains(idCatProc) Then
                    Dim proc As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 = lCatProc(idCatProc)
                    proc.LoadFaseXRow(select1, lCatRolParam)
                    If Not lCatFase.Contains(idFase) Then
                        lCatFase.Add(proc, idFase)
                    End If
                End If
                select1.MoveNext()
            End While
            select1.Close()
            ''0.5 rellenamos las propiedades de los mandatos disponibles. debemos hacerlo primero de las que se puedan transformar a SugMandatosd isponibles
            ''------> ver el codigo de traercatalogprocesobotonxproceso
            Q = acom.BaseDatos.NewQueryGenerator
            Q.Table = acom.DataModel.WF_CATALOGPROCESOBOTON
            ' Loads only buttons not bound to a phase, ordered by process.
            Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("CATALOGFASE IS NULL"))
            Q.OrderBy = cQueryGen._Str2ListOfColumns("CATALOGPROCESO")
            Q.DbgInfo = cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos"
            Q.DbgTipo = CDebugItem.eTipoCodigo.CONSULTA
            select1 = Q.Build_And_Execute_Select
            While Not select1.EOF
                Dim idCatProc As String = select1.CampoSiExiste("CatalogProceso", String.Empty).ToString
                ' A button with no process id is loaded into every process, so it appears in each
                ' process document. Buttons naming an unknown process are ignored.
                If cUtilCadena.IsNull(idCatProc) Then
                    For Each cp As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 In lCatProc
                        cp.LoadBotonXRow(select1)
                    Next
                Else
                    If lCatProc.Contains(idCatProc) Then
                        Dim proc As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 = lCatProc(idCatProc)
                        proc.LoadBotonXRow(select1)
                    End If
                End If
                select1.MoveNext()
            End While
            select1.Close()


            ' Answers are read unordered and attached through the phase index. That index returns
            ' the owning process, so fase below is a process object.
            select1 = acom.BaseDatos.Select_AllRows(acom.DataModel.WF_CATALOGRESPUESTA _
                                                  , -1 _
                                                  , Nothing _
                                                  , -1 _
                                                  , CDebugItem.eTipoCodigo.CONSULTA _
                                                  , cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos")

            While Not select1.EOF
                Dim idRespuesta As String = select1.Campo("id").ToString
                Dim idCatFase As String = select1.CampoSiExiste("Catalog_Fase_Origen", String.Empty).ToString
                ''cargamos el DPLAN en su interior
                If lCatFase.Contains(idCatFase) Then

                    Dim fase As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 = lCatFase(idCatFase)
                    fase.LoadRespuestaXRow(select1)
                    ' An answer is registered in lCatFaseResp only if LoadRespuestaXRow actually
                    ' added it to pRespuestas. Notifications for answers that were not added are
                    ' therefore skipped later.
                    If fase.pRespuestas.Contains(idRespuesta) Then
                        If Not lCatFaseResp.Contains(idRespuesta) Then
                            lCatFaseResp.Add(fase, idRespuesta)
                        End If
                    End If

                End If
                select1.MoveNext()
            End While
            ''Finncalmente llenamos los Roles y otros parametros subtancionales del proceso

            select1 = acom.BaseDatos.Select_AllRows(acom.DataModel.WF_CATALOG_NOTIFICACION_RESPUESTA _
                                                  , -1 _
                                                  , Nothing _
                                                  , -1 _
                                                  , CDebugItem.eTipoCodigo.CONSULTA _
                                                  , cEsquemaXMLGenerador.NombreClase & "|GenerarEsquemaXML_Procesos")

            While Not select1.EOF
                ' Each notification row links an answer to a role type. It is applied only when
                ' both are already indexed, and the role helper built earlier is passed along.
                Dim idCatRespuesta As String = select1.Campo("CATALOG_RESPUESTA").ToString
                Dim idCatRol As String = select1.Campo("CATALOG_TIPOROL").ToString
                ''cargamos el DPLAN en su interior
                If lCatFaseResp.Contains(idCatRespuesta) Then

                    Dim resp As cEsquemaXMLGenerador_Proceso_DPLAN2XML2 = lCatFaseResp(idCatRespuesta)
                    If lCatRolParam.Contains(idCatRol) Then
                        resp.LoadRolNotificadoXFase(idCatRespuesta, lCatRolParam(idCatRol))
                    End If
                End If
                select1.MoveNext()
            End While
            select1.Close()

            ''finalmente

            Return lCatProc

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function GenerarEsquemaXML_Formularios(ByVal acom As cComunArea, _
                                                         ByVal NBFormulario As String, _
                                                         ByVal ForzarVersion As cSys_EsquemaXMLBase.eVersionEsquemaXML) As Collection
        ' A value of 0 falls back to the current schema's version. V1 and V4 both use the XML4
        ' generator, V3 uses the XML3 path, and any other value yields an empty Collection, so
        ' callers add no forms.
        If ForzarVersion = 0 Then ForzarVersion = acom.MiEsquemaXML.Version

        Select Case ForzarVersion
            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V3
                Return GenerarEsquemaXML_Formularios_XML3(acom, NBFormulario)

            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V1
                Return GenerarEsquemaXML_Formularios_XML4(acom, NBFormulario)
            Case cSys_EsquemaXMLBase.eVersionEsquemaXML.V4
                Return GenerarEsquemaXML_Formularios_XML4(acom, NBFormulario)
            Case Else
                Return New Collection

        End Select

    End Function

    ''' <summary>
    ''' Schemas older than V3 always get False. Otherwise the result depends only on the NCOL
    ''' columns existing in the designer tables, and any exception is reported and returns False.
    ''' </summary>
    Public Shared Function ComprobarSiSePuedeconvertirAResponsive(ByVal aCom As cComunArea) As Boolean
        Try
            If aCom.MiEsquemaXML.Version < cSys_EsquemaXMLBase.eVersionEsquemaXML.V3 Then
                Return False
            End If
            Return ComprobarSiElModeloDeDatosEsResponsive(aCom)

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex.Message, aCom, "ComprobarSiSePuedeconvertirAResponsive", False)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' esqXML4 is True unless CONFIG_FORM_USAR_ESQUEMA_XML_DEV is enabled. Responsive forms are
    ''' always returned. Absolute-proportion forms are generated in both cases with that flag, but
    ''' they are merged only when the setting is enabled.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_Formularios_XML4(ByVal acom As cComunArea, _
                                                         ByVal NBFormulario As String) As Collection
        Dim esqXML4 As Boolean = Not (acom.Habilitado("CONFIG_FORM_USAR_ESQUEMA_XML_DEV"))
        Dim colF As Collection = cEsquemaXMLGenerador_Formulario_XML4.GenerarEsquemaXML_Formularios_Responsive(acom, NBFormulario)
        Dim colProporcionesAbsolutas As Collection = cEsquemaXMLGenerador_Formulario.GenerarEsquemaXML_Formularios_ProporcionesAbsolutas(acom, NBFormulario, esqXML4)
        If Not esqXML4 Then
            For Each frm As cEsquemaXMLGenerador_Formulario In colProporcionesAbsolutas
                ' Merging is checked against colF's keys using the form Id. A form whose Id is
                ' already present is skipped, so the responsive form wins.
                If Not colF.Contains(frm.Id) Then
                    colF.Add(frm, frm.Id)
                End If
            Next
        End If
        Return colF
    End Function
    ''' <summary>
    ''' Starts from the forms converted to responsive and then adds natively responsive forms keyed
    ''' by Nombre. On a name clash the converted form is kept, because it was added first.
    ''' </summary>
    Public Shared Function GenerarEsquemaXML_Formularios_XML3(ByVal acom As cComunArea, _
                                                                    ByVal NBFormulario As String) As Collection
        Dim col As New Collection
        Dim colR As New Collection
        col = cEsquemaXMLGenerador_Formulario_XML3.GenerarEsquemaXML_ConvertirAResponsive(acom, NBFormulario)

        'Agregamos los formularios Responsive
        colR = cEsquemaXMLGenerador_Formulario_XML4.GenerarEsquemaXML_Formularios_Responsive(acom, NBFormulario)

        For Each frmR As cEsquemaXMLGenerador_Formulario In colR
            If Not col.Contains(frmR.Nombre) Then
                col.Add(frmR, frmR.Nombre)
            End If
        Next
        Return col
    End Function
    ''' <summary>
    ''' True only when CFD_TAB, CFD_CAMPO and CFD_ED all exist and each has an NCOL column. The
    ''' first failed check returns False.
    ''' </summary>
    Public Shared Function ComprobarSiElModeloDeDatosEsReducido(ByVal aCom As cComunArea) As Boolean
        With aCom.BaseDatos
            If Not .ExisteTabla("CFD_TAB") Then Return False
            If Not .ExisteTabla("CFD_CAMPO") Then Return False
            If Not .ExisteTabla("CFD_ED") Then Return False
            If Not .ExisteColumna("NCOL", "CFD_TAB") Then Return False
            If Not .ExisteColumna("NCOL", "CFD_CAMPO") Then Return False
            If Not .ExisteColumna("NCOL", "CFD_ED") Then Return False

            Return True
        End With
    End Function
    ''' <summary>
    ''' True only when the three designer tables listed all have an NCOL column. The first missing
    ''' one returns False.
    ''' </summary>
    Public Shared Function ComprobarSiElModeloDeDatosEsResponsive(ByVal aCom As cComunArea) As Boolean
        With aCom.BaseDatos
            If Not .ExisteColumna("NCOL", "CATALOGFORMULARIODESIGNER") Then Return False
            If Not .ExisteColumna("NCOL", "CATALOGFORMULARIODESIGNERTABLAANEXATAB") Then Return False
            If Not .ExisteColumna("NCOL", "CATALOGFORMULARIODESIGNERELEMENTODISENO") Then Return False
            Return True
        End With
    End Function
End Class '' End cEsquemaXMLGenerador
