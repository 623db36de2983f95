' Holds the structure side of a catalog form: its collections of fields, data values, tabs,
' blocks, design elements and calculations, the SQL hook texts run around loading, inserting,
' saving and deleting, and the queries that read the form's data row. Most public getters hand the
' request to FormularioCondicional when one is set. Otherwise they load the structure through
' CargarEstructuraFormulario on first use while EstadoDecarga is at or before ContruyendoDatos,
' then return the private field. The matching underscore-prefixed members read or write those
' fields directly, so they can be filled or inspected without triggering a load.
' ModificarPropiedad_Calculo is the write path from a designer property into these hook fields,
' and InicializarEstructuraformularioFormulario prepares empty containers before a load fills
' them.
Imports _Comunes
Imports _Comunes.cTablaAbstract
Imports _Comunes.cUtilCom

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports VB = Microsoft.VisualBasic


Partial Public Class cCatalogFormulario
    Inherits cCatalogComponentePlan ' Apunte

#Region "Datos"

#End Region
#Region "Atributos: Estructura"
    


#Region "Campos formulario"

#End Region
#Region "Datos"


#End Region
#Region "Estructura formulario"


#End Region

#Region "Datos"


#End Region

#Region "Calculos"

#End Region

#End Region

    ''' <summary>
    ''' Applies one designer edit of a form-level calculation or SQL hook, marks the property's
    ''' state and persists it through Prop.Save, whose result is returned. An empty value marks the
    ''' property Eliminado without touching the stored hook text. A non-empty value starts as Nuevo,
    ''' becomes Modificado when the target slot already held text, and then overwrites the slot. An
    ''' event type not listed below stays Nuevo and stores nothing on the form.
    ''' </summary>
    Public Overrides Function ModificarPropiedad_Calculo(ByVal P As cPropiedad) As Boolean

        ' The assignment narrows P, so at run time P must be a cPropiedad_CalculoFormulario or a
        ' type derived from it.
        Dim Prop As cPropiedad_CalculoFormulario = P
        ' The property records which form it belongs to, by this form's Nombre, before it is
        ' saved.
        Prop.CatalogFormularioDesigner = Nombre


        If cUtilCadena.IsNull(Prop.Valor) Then
            Prop.Estado = eEstadoModificacion.Eliminado
        Else
            Prop.Estado = eEstadoModificacion.Nuevo
            Select Case Prop.TipoEvento
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Calculo_General_Del_formulario
                    ' The public getter is read first, which can load the structure. The check,
                    ' creation and the write then go to this form's own field.
                    Dim CalculoCargado As cCalculo_GeneralDelFormulario = Me.CalculoGeneralDelFormulario
                    If Me.pCalculoGeneralDelFormulario Is Nothing Then Me.pCalculoGeneralDelFormulario = New cCalculo_GeneralDelFormulario(Me.MiCom)
                    If cUtilCadena.IsNotNull(Me.pCalculoGeneralDelFormulario.StrCalculo) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me.pCalculoGeneralDelFormulario.StrCalculo = Prop.Valor


                ' Each remaining hook checks the raw private field rather than the public getter,
                ' so these comparisons never trigger a structure load; an empty slot leaves the
                ' state Nuevo, while a slot that already holds text turns it into Modificado.
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_cargar_datos
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoAntesDeCargarDatos) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoAntesDeCargarDatos = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_cargar_datos
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoDespuesDeCargarDatos) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoDespuesDeCargarDatos = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_insertar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoAntesDeInsertar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoAntesDeInsertar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_guardar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoAntesDeGuardar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoAntesDeGuardar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_vez_de_guardar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoEnVezDeGuardar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoEnVezDeGuardar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Insertar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoEnVezDeInsertar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoEnVezDeInsertar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_En_Vez_de_Borrar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoEnVezDeBorrar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoEnVezDeBorrar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Insertar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoDespuesDeInsertar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoDespuesDeInsertar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_guardar
                    ' The after-save hook is checked on its backing field and written through the
                    ' pSQLCalculoDespuesDeGuardar property, which stores into that same field.
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoDespuesDeGuardar_) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me.pSQLCalculoDespuesDeGuardar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Antes_de_Borrar
                    ' The before-delete slot is the validator field, but it follows the same
                    ' Nuevo/Modificado rule as the calculation hooks.
                    If cUtilCadena.IsNotNull(Me.pSQLValidadorAntesDeBorrar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLValidadorAntesDeBorrar = Prop.Valor
                Case cFormularioEventoCampo.eTipoEventoCampo.Formulario_Despues_de_Borrar
                    If cUtilCadena.IsNotNull(Me.pSQLCalculoDespuesDeBorrar) Then Prop.Estado = eEstadoModificacion.Modificado
                    Me._SQLCalculoDespuesDeBorrar = Prop.Valor
            End Select
        End If
        ' Save runs in every branch, including Eliminado, so a deletion is persisted as well.
        Return Prop.Save(Me)
    End Function

#Region "Sql"

    ''' <summary>
    ''' Returns the assigned query text when it is non-empty, otherwise a default query. For table
    ''' CLIENTES, ID column ID and IdRegistroDatos "42", the default is SELECT *  FROM CLIENTES
    ''' WHERE ID = -(42), which selects the row whose id is the negated record id.
    ''' </summary>
    Public Property SQLCamposComparacion() As String
        Get
            If cUtilCadena.IsNull(Me.pSQLCamposComparacion) Then
                ' IdRegistroDatos goes through LiteralNumericoId, so a non-numeric id raises
                ' FormatException here instead of being written into the SQL text.
                Return "SELECT *  FROM " & TablaDatos _
                & " WHERE " & Me.NbCampoID & " = -(" & LiteralNumericoId(Me.IdRegistroDatos) & ")"
            Else
                Return pSQLCamposComparacion
            End If
        End Get
        Set(ByVal value As String)
            pSQLCamposComparacion = value
        End Set
    End Property

    ''' <summary>
    ''' Turns an id string into a number literal in invariant format: it trims, parses with
    ''' NumberStyles.Float under the invariant culture and prints the Decimal back, so " 42 "
    ''' becomes "42" and "-3.5" stays "-3.5". Nothing, empty or unparsable input such as "12;x"
    ''' raises FormatException with the message IdRegistroDatos, so only a parsed number is ever
    ''' concatenated into the query.
    ''' </summary>
    Private Shared Function LiteralNumericoId(ByVal Id As String) As String
        Dim Valor As Decimal
        If Id Is Nothing OrElse Not Decimal.TryParse(Id.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, Valor) Then
            Throw New FormatException("IdRegistroDatos")
        End If
        Return Valor.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds the SELECT for the form's data row with cQueryGen. The ID column of TablaDatos goes
    ''' first, then each field of CamposFormulario adds its own columns through Add2SQLCamposVista.
    ''' Reading CamposFormulario can load the structure, and a field named like the ID column sets
    ''' ColumnaRenombradaPorCoincidirConElId as a side effect.
    ''' </summary>
    Public ReadOnly Property SQLCamposVista_NEW() As String
        Get
            Dim Culutra As Boolean = MiCom.Habilitado("CONFIG_CULTURA")
            Dim Q As cQueryGen = Me.NewQueryGen
            Q.Table = Me.TablaDatos
            Q.Columnas.Add(New cQueryGen.cExpCol(Me.NbCampoID.ToUpper, , Me.TablaDatos))

            For Each C As cCatalogProcesoCampo In Me.CamposFormulario
                Dim NbAlias As String = Nothing

                ' A field whose column matches the ID column, ignoring case and outer spaces,
                ' would duplicate the ID column already added, so it gets an alias.
                If C.ColumnName.ToUpper.Trim = Me.NbCampoID.ToUpper.Trim Then
                    Dim NewIdCol As String = Nothing
                    ' The alias is the first of R1 to R100 that is not a key in CamposFormulario;
                    ' if fields R1 and R2 exist, the alias is R3. If all hundred are taken,
                    ' NbAlias stays Nothing.
                    For i As Integer = 1 To 100
                        NewIdCol = "R" & i.ToString
                        If Not Me.CamposFormulario.Contains(NewIdCol) Then
                            Me.ColumnaRenombradaPorCoincidirConElId = NewIdCol
                            NbAlias = NewIdCol
                            Exit For
                        End If
                    Next
                End If
                C.Add2SQLCamposVista(Q, NbAlias)
            Next

            Dim SS As cSelect_ = Q.Build_SQL

            ' The text ends in an open comparison, so the caller must append the id value; for
            ' table PEDIDOS with ID column ID it ends in " WHERE PEDIDOS.ID=".
            Return SS.Query & " WHERE " & Me.TablaDatos & "." & Me.NbCampoID & "="
        End Get
    End Property
    'Para que no se use el metodo viejo 
    Public Function SqlCamposVista(ByVal GenerarSqlcamposVista As Boolean) As String
        ' True builds the query from the current structure; False returns whatever text was last
        ' stored through SqlCamposVista_OLD.
        If GenerarSqlcamposVista Then
            Return Me.SQLCamposVista_NEW
        Else
            Return Me.pSqlCamposVista_OLD
        End If

    End Function

    'Solo se usa cuando carga los datos qu no son del sql (datos no donfiguaradpos de forma temporal) 
    WriteOnly Property SqlCamposVista_OLD() As String
        Set(ByVal value As String)
            pSqlCamposVista_OLD = value
        End Set
    End Property

    'Para que no se use el metodo viejo, Ya que e esta funcion suT=Ustituida por pTrazaParaDebug 

    Public ReadOnly Property SqlCamposVista_OLD_ParaPrimerVistazo() As String
        Get
            Return pSqlCamposVista_OLD
        End Get
    End Property
#End Region

    ''' <summary>
    ''' A form counts as empty when its conditional form says so, or otherwise when every data value
    ''' IsNull; with no data values at all it reports True. It iterates the raw field, so it never
    ''' loads the structure.
    ''' </summary>
    Public Overridable ReadOnly Property IsNull() As Boolean
        Get
            If Not FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.IsNull
            Else
                For Each C As cDatoProceso In Me.pDatosFormulario
                    If Not C.IsNull Then Return False
                Next
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resets each data value's change tracking; it goes through DatosFormulario, so it can load
    ''' the structure first.
    ''' </summary>
    Public Sub InicializarEstadoCambioa()
        For Each D As cDatoProceso In Me.DatosFormulario
            D.InicializarEstado()
        Next
    End Sub
    ''' <summary>
    ''' True as soon as any data value reports a change, stopping at the first one; False for an
    ''' empty collection. InicializarEstadoCambioa resets the same values' state.
    ''' </summary>
    Public ReadOnly Property check_HaCambiado() As Boolean
        Get
            For Each d As cDatoProceso In Me.DatosFormulario
                Dim haCambiado As Boolean = d.check_HaCambiado
                If haCambiado Then Return True
            Next
            Return False
        End Get
    End Property

    Public Overridable Property LoHanTocado() As Boolean
        Get
            Return pLoHanTocado
        End Get
        Set(ByVal Value As Boolean)
            pLoHanTocado = Value
        End Set
    End Property

#Region "Nombre Columnas Padre y Id"
    ''' <summary>
    ''' Parent id column name, always upper case. An unset or empty name falls back to PADREID in
    ''' both the getter and the setter, and the setter trims, so setting " padre_id " stores
    ''' PADRE_ID.
    ''' </summary>
    Public Overridable Property NombreColumnaPadreId() As String
        Get
            If cUtilCadena.IsNull(pNombrecolumnaPadreId) Then
                Return "PADREID"
            Else
                Return pNombrecolumnaPadreId.ToUpper
            End If
        End Get
        Set(ByVal Value As String)
            If cUtilCadena.IsNull(Value) Then
                Me.pNombrecolumnaPadreId = "PADREID"
            Else
                pNombrecolumnaPadreId = Value.Trim.ToUpper
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter upper-cases the name and the getter upper-cases it again on read; the getter
    ''' calls ToUpper on the field, so a non-Nothing name must be set before it is read.
    ''' </summary>
    Public Property TablaDatos() As String
        Get
            Return pTablaDatos.ToUpper
        End Get
        Set(ByVal Value As String)
            pTablaDatos = Value
            If pTablaDatos IsNot Nothing Then pTablaDatos = pTablaDatos.ToUpper
        End Set
    End Property

    ''' <summary>
    ''' Same storage rule as TablaDatos: upper-cased on write and on read, and the name must be set
    ''' before it is read.
    ''' </summary>
    Public Property NbTablaOriginal() As String
        Get
            Return pNbTablaOriginal.ToUpper
        End Get
        Set(ByVal Value As String)
            pNbTablaOriginal = Value
            If pNbTablaOriginal IsNot Nothing Then pNbTablaOriginal = pNbTablaOriginal.ToUpper
        End Set
    End Property

    ''' <summary>
    ''' Same storage rule as TablaDatos; SQLCamposVista_NEW and SQLCamposComparacion build their
    ''' WHERE clauses from this name.
    ''' </summary>
    Public Property NbCampoID() As String
        Get
            Return pNbCampoId.ToUpper
        End Get
        Set(ByVal Value As String)
            pNbCampoId = Value
            If pNbCampoId IsNot Nothing Then pNbCampoId = pNbCampoId.ToUpper
        End Set
    End Property

#End Region

#Region "Datos"


    ''' <summary>
    ''' Collection of the form's data values. A set FormularioCondicional takes over entirely.
    ''' Otherwise the structure is loaded on first access, and a failed load returns Nothing. Any
    ''' exception is reported through TrataError, clears pDatosFormulario and returns Nothing, so
    ''' callers must handle Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property DatosFormulario() As Collection
        Get
            Try
                If Not Me.FormularioCondicional Is Nothing Then
                    Return Me.FormularioCondicional.DatosFormulario
                End If

                ' The load is attempted only when the field is empty and loading has not passed
                ' ContruyendoDatos; after that stage an empty field is returned as Nothing without
                ' loading.
                If Me.pDatosFormulario Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                    If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
                End If
            Catch ex As Exception
                Me.pDatosFormulario = Nothing
                TrataError(ex, "DatosFormulario", "", False)
            End Try
            Return Me.pDatosFormulario
        End Get
    End Property




    ''' <summary>
    ''' Raw access to the data collection, with no delegation, no load and no error handling.
    ''' </summary>
    Public Overridable ReadOnly Property _DatosFormulario() As Collection
        Get
            Return Me.pDatosFormulario
        End Get
    End Property


    ''' <summary>
    ''' Same delegation and lazy load as DatosFormulario, but without the error trap, so an
    ''' exception from the load reaches the caller.
    ''' </summary>
    Public Overridable ReadOnly Property CamposFormulario() As Collection
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.CamposFormulario
            End If
            If Me.pCamposFormulario Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pCamposFormulario
        End Get
    End Property

    Public Overridable ReadOnly Property _CamposFormulario() As Collection
        Get
            Return pCamposFormulario
        End Get
    End Property


    ''' <summary>
    ''' Same lazy pattern; returns Nothing when the load reports failure or the load leaves the
    ''' field empty.
    ''' </summary>
    Public Overridable ReadOnly Property CamposTipoFormulario() As Collection
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.CamposTipoFormulario
            End If
            If Me.pCamposTipoFormulario Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If

            Return Me.pCamposTipoFormulario
        End Get
    End Property

    Public Overridable ReadOnly Property _CamposTipoFormulario() As Collection
        Get
            Return pCamposTipoFormulario
        End Get
    End Property

#End Region

#Region "Traza Debug Text"
    ''' <summary>
    ''' Two-line trace text: the form name, then the ID column and record id, each shown only once
    ''' loading has reached its stage. For form F1 with ID column ID, record 42 and loading past
    ''' RelanzandoQueryYMontandoRegistros, it yields F1, a newline, ID=42 and a newline; before
    ''' ContruyendoDatos the second line is empty.
    ''' </summary>
    Public ReadOnly Property TrazaParaDebug() As String
        Get
            Dim Txt As String = Nombre & vbNewLine
            If Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.ContruyendoDatos Then Txt &= Me.pNbCampoId & "="
            If Me.EstadoDecarga >= eEstadoDeCargaDelFormulario.RelanzandoQueryYMontandoRegistros Then Txt &= Me.IdRegistroDatos
            Txt &= vbNewLine
            Return Txt
        End Get
    End Property
#End Region

#Region "Estructura"
    ''' <summary>
    ''' Prepares empty containers before the structure is filled. Each collection is created only if
    ''' missing, so existing contents survive a second call, while pCamposYBotones is always
    ''' cleared.
    ''' </summary>
    Public Sub InicializarEstructuraformularioFormulario()
        If pCamposFormulario Is Nothing Then pCamposFormulario = New Collection
        If pDatosFormulario Is Nothing Then pDatosFormulario = New Collection

        If pCamposTipoFormulario Is Nothing Then pCamposTipoFormulario = New Collection

        If pTabs Is Nothing Then pTabs = New Collection
        If pBloques Is Nothing Then pBloques = New Collection

        If pElementosDiseno Is Nothing Then pElementosDiseno = New Collection

        If pCalculos Is Nothing Then pCalculos = New Collection

        pCamposYBotones = Nothing

        ' Before LeyendoPlantillaOriginal, five hook texts are reset to empty strings, and the
        ' insert and delete hooks are left as they are. The lazy getters load only when a field Is
        ' Nothing, so after this reset those five getters return the empty string without
        ' triggering a load.
        If Me.EstadoDecarga < eEstadoDeCargaDelFormulario.LeyendoPlantillaOriginal Then

            Me.pSQLCalculoAntesDeCargarDatos = String.Empty
            Me.pSQLCalculoDespuesDeCargarDatos = String.Empty
            Me.pSQLCalculoAntesDeGuardar = String.Empty
            Me.pSQLCalculoEnVezDeGuardar = String.Empty
            Me.pSQLCalculoDespuesDeGuardar = String.Empty
        End If

    End Sub


    ''' <summary>
    ''' Calculation collection, with the same delegation and lazy load as CamposFormulario.
    ''' </summary>
    Public Overridable ReadOnly Property Calculos() As Collection
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.Calculos
            End If
            If Me.pCalculos Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If

            Return Me.pCalculos

        End Get
    End Property

    Public Overridable ReadOnly Property _Calculos() As Collection
        Get
            Return pCalculos
        End Get
    End Property

    ''' <summary>
    ''' Same pattern; Nothing comes back either after a failed load or when the load left the field
    ''' empty, which is why ModificarPropiedad_Calculo creates the object itself.
    ''' </summary>
    Public Overridable ReadOnly Property CalculoGeneralDelFormulario() As cCalculo_GeneralDelFormulario
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.CalculoGeneralDelFormulario
            End If
            If Me.pCalculoGeneralDelFormulario Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If

            Return Me.pCalculoGeneralDelFormulario

        End Get
    End Property
    ''' <summary>
    ''' Unlike most underscore members this one is writable, and it replaces the general calculation
    ''' without any load or delegation.
    ''' </summary>
    Public Overridable Property _CalculoGeneralDelFormulario() As cCalculo_GeneralDelFormulario
        Get
            Return pCalculoGeneralDelFormulario
        End Get
        Set(ByVal Value As cCalculo_GeneralDelFormulario)
            pCalculoGeneralDelFormulario = Value
        End Set
    End Property


    ''' <summary>
    ''' Each SQL hook getter follows one pattern: delegate to FormularioCondicional, load when the
    ''' field Is Nothing and loading has not passed ContruyendoDatos, then return the field, which
    ''' may be empty. The paired underscore property reads and writes the field directly.
    ''' </summary>
    Public Overridable ReadOnly Property SQLCalculoAntesDeCargarDatos() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoAntesDeCargarDatos
            End If
            If Me.pSQLCalculoAntesDeCargarDatos Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoAntesDeCargarDatos
        End Get
    End Property

    Public Overridable Property _SQLCalculoAntesDeCargarDatos() As String
        Get
            Return pSQLCalculoAntesDeCargarDatos
        End Get
        Set(ByVal value As String)
            pSQLCalculoAntesDeCargarDatos = value
        End Set
    End Property


    Public Overridable ReadOnly Property SQLCalculoDespuesDeCargarDatos() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoDespuesDeCargarDatos
            End If
            If Me.pSQLCalculoDespuesDeCargarDatos Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoDespuesDeCargarDatos
        End Get
    End Property

    Public Overridable Property _SQLCalculoDespuesDeCargarDatos() As String
        Get
            Return pSQLCalculoDespuesDeCargarDatos
        End Get
        Set(ByVal value As String)
            pSQLCalculoDespuesDeCargarDatos = value
        End Set
    End Property


    Public Overridable ReadOnly Property SQLCalculoAntesDeInsertar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoAntesDeInsertar
            End If
            If Me.pSQLCalculoAntesDeInsertar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoAntesDeInsertar
        End Get
    End Property
    Public Overridable Property _SQLCalculoAntesDeInsertar() As String
        Get
            Return pSQLCalculoAntesDeInsertar
        End Get
        Set(ByVal value As String)
            pSQLCalculoAntesDeInsertar = value
        End Set
    End Property

    Public Overridable ReadOnly Property SQLCalculoAntesDeGuardar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoAntesDeGuardar
            End If
            If Me.pSQLCalculoAntesDeGuardar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoAntesDeGuardar
        End Get
    End Property
    Public Overridable Property _SQLCalculoAntesDeGuardar() As String
        Get
            Return pSQLCalculoAntesDeGuardar
        End Get
        Set(ByVal value As String)
            pSQLCalculoAntesDeGuardar = value
        End Set
    End Property

    ''' <summary>
    ''' The getter name lacks a t, but it reads and loads the EnVezDeInsertar field that
    ''' _SQLCalculoEnVezDeInsertar writes.
    ''' </summary>
    Public Overridable ReadOnly Property SQLCalculoEnVezDeInserar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoEnVezDeInserar
            End If
            If Me.pSQLCalculoEnVezDeInsertar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoEnVezDeInsertar
        End Get
    End Property

    Public Overridable Property _SQLCalculoEnVezDeInsertar() As String
        Get
            Return pSQLCalculoEnVezDeInsertar
        End Get
        Set(ByVal value As String)
            pSQLCalculoEnVezDeInsertar = value
        End Set
    End Property


    Public Overridable ReadOnly Property SQLCalculoEnVezDeGuardar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoEnVezDeGuardar
            End If
            If Me.pSQLCalculoEnVezDeGuardar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoEnVezDeGuardar
        End Get
    End Property

    Public Overridable Property _SQLCalculoEnVezDeGuardar() As String
        Get
            Return pSQLCalculoEnVezDeGuardar
        End Get
        Set(ByVal value As String)
            pSQLCalculoEnVezDeGuardar = value
        End Set
    End Property


    Public Overridable ReadOnly Property SQLCalculoDespuesInsertar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoDespuesInsertar
            End If
            If Me.pSQLCalculoDespuesDeInsertar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoDespuesDeInsertar
        End Get
    End Property

    Public Overridable Property _SQLCalculoDespuesDeInsertar() As String
        Get
            Return pSQLCalculoDespuesDeInsertar
        End Get
        Set(ByVal Value As String)
            pSQLCalculoDespuesDeInsertar = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads go through the pSQLCalculoDespuesDeGuardar property, which wraps the
    ''' pSQLCalculoDespuesDeGuardar_ field, so both names always hold the same text.
    ''' </summary>
    Public Overridable ReadOnly Property SQLCalculoDespuesDeGuardar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoDespuesDeGuardar
            End If
            If Me.pSQLCalculoDespuesDeGuardar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoDespuesDeGuardar
        End Get
    End Property

    Public Overridable Property _SQLCalculoDespuesDeGuardar() As String
        Get
            Return pSQLCalculoDespuesDeGuardar
        End Get
        Set(ByVal Value As String)
            pSQLCalculoDespuesDeGuardar = Value
        End Set
    End Property


    'Idem que la de arriba , N bd Becheck

    Public Overridable Property pSQLCalculoDespuesDeGuardar() As String
        Get
            ' Both accessors pass straight to the field with the trailing underscore;
            ' InicializarEstructuraformularioFormulario and ModificarPropiedad_Calculo write
            ' through this property.
            Return Me.pSQLCalculoDespuesDeGuardar_
        End Get
        Set(ByVal Value As String)
            Me.pSQLCalculoDespuesDeGuardar_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Before-delete validator text, with the same delegation and lazy load as the calculation
    ''' hooks.
    ''' </summary>
    Public Overridable ReadOnly Property SQLValidadorAntesDeBorrar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLValidadorAntesDeBorrar
            End If
            If Me.pSQLValidadorAntesDeBorrar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLValidadorAntesDeBorrar
        End Get
    End Property
    Public Overridable Property _SQLValidadorAntesDeBorrar() As String
        Get
            Return pSQLValidadorAntesDeBorrar
        End Get
        Set(ByVal value As String)
            pSQLValidadorAntesDeBorrar = value
        End Set
    End Property

    Public Overridable ReadOnly Property SQLCalculoEnVezDeBorrar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoEnVezDeBorrar
            End If
            If Me.pSQLCalculoEnVezDeBorrar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoEnVezDeBorrar
        End Get
    End Property
    Public Overridable Property _SQLCalculoEnVezDeBorrar() As String
        Get
            Return pSQLCalculoEnVezDeBorrar
        End Get
        Set(ByVal Value As String)
            pSQLCalculoEnVezDeBorrar = Value
        End Set
    End Property

    Public Overridable ReadOnly Property SQLCalculoDespuesDeBorrar() As String
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.SQLCalculoDespuesDeBorrar
            End If
            If Me.pSQLCalculoDespuesDeBorrar Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pSQLCalculoDespuesDeBorrar
        End Get
    End Property
    Public Overridable Property _SQLCalculoDespuesDeBorrar() As String
        Get
            Return pSQLCalculoDespuesDeBorrar
        End Get
        Set(ByVal Value As String)
            pSQLCalculoDespuesDeBorrar = Value
        End Set
    End Property


    ''' <summary>
    ''' Tabs use the same lazy pattern, but TabXCampo and TabXElemDis read pTabs directly and never
    ''' load.
    ''' </summary>
    Public Overridable ReadOnly Property Tabs() As Collection
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.Tabs
            End If
            If Me.pTabs Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pTabs
        End Get
    End Property
    Public Overridable ReadOnly Property _Tabs() As Collection
        Get
            Return Me.pTabs
        End Get
    End Property

    Public Overridable ReadOnly Property Bloques() As Collection
        Get
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.Bloques
            End If
            If Me.pBloques Is Nothing And Me.EstadoDecarga <= eEstadoDeCargaDelFormulario.ContruyendoDatos Then
                If Me.CargarEstructuraFormulario(False, Nothing) = False Then Return Nothing
            End If
            Return Me.pBloques
        End Get
    End Property

    Public Overridable ReadOnly Property _Bloques() As Collection
        Get
            Return Me.pBloques
        End Get
    End Property

    ''' <summary>
    ''' The base form has no owning process: the getter returns Nothing and the setter discards the
    ''' value, and both are Overridable.
    ''' </summary>
    Public Overridable Property MiCatalogProceso() As cCatalogProceso
        Get
            Return Nothing
        End Get
        Set(ByVal Value As cCatalogProceso)

        End Set
    End Property

    Public Overridable ReadOnly Property MiProceso() As cProceso
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Empty in this class; it does something only where a derived class overrides it.
    ''' </summary>
    Public Overridable Sub EjecutarCalculosYReOrdenarTabs()

    End Sub

#End Region

    ''' <summary>
    ''' Finds the first tab, in pTabs order, that holds the named field. In responsive rendering the
    ''' tab searches its fields by column name; otherwise the name must be a key of the tab's Campos
    ''' collection. Returns Nothing when no tab matches or the tabs were never built, since pTabs is
    ''' read without a load.
    ''' </summary>
    Public Overridable Function TabXCampo(ByVal NbCampo As String) As cCatalogFormularioTab
        If pTabs Is Nothing Then Return Nothing
        For Each T As cCatalogFormularioTab In pTabs

            If Me.Modorenderizacion = eModoRenderizacion.Responsive Then
                If T.BuscarCampoXNBColumn(NbCampo) IsNot Nothing Then
                    Return T
                End If
                ' Continue For skips the key lookup below for responsive forms, even when the
                ' column search found nothing.
                Continue For
            End If

            If T.Campos.Contains(NbCampo) Then Return T
        Next
        Return Nothing
    End Function

    Public Overridable Function TabXElemDis(ByVal IdElement As String) As cCatalogFormularioTab
        If pTabs Is Nothing Then Return Nothing
        For Each T As cCatalogFormularioTab In pTabs
            If T.ElementosDiseno.Contains(IdElement) Then Return T
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string when no tab holds the field, so callers get a string instead of
    ''' Nothing.
    ''' </summary>
    Public Overridable Function idTabXCampo(ByVal NbCampo As String) As String
        Dim T As cCatalogFormularioTab = Me.TabXCampo(NbCampo)
        If T Is Nothing Then
            Return String.Empty
        Else
            Return T.Id
        End If
    End Function

    ''' <summary>
    ''' Same as idTabXCampo, for design elements looked up by key in each tab's ElementosDiseno.
    ''' </summary>
    Public Overridable Function idTabXElemDis(ByVal IdElement As String) As String
        Dim T As cCatalogFormularioTab = Me.TabXElemDis(IdElement)
        If T Is Nothing Then Return ""
        Return T.Id
    End Function


#Region "Elementos Diseño"

    ''' <summary>
    ''' Builds a new collection on each read holding only the sub-form elements, keyed by element
    ''' Id. Two sub-forms with the same Id would make Collection.Add throw, and a missing element
    ''' list gives an empty collection.
    ''' </summary>
    Public Overridable ReadOnly Property SubFormulariosIncrustados() As Collection
        Get
            Dim ColFormularios As New Collection
            If Me.ElementosDiseno Is Nothing Then Return ColFormularios
            For Each E As cCatalogFormularioElementoDiseno In Me.ElementosDiseno
                If TypeOf E Is cCatalogFormularioElementoDiseno_SubFormulario Then
                    ColFormularios.Add(E, E.Id)
                End If
            Next
            Return ColFormularios
        End Get
    End Property

    Public Overridable ReadOnly Property ElementosDiseno() As Collection
        Get
            ' The order differs from the other getters: the load is attempted first, only before
            ' LeyendoPlantillaOriginal, its result is ignored, and the conditional form is
            ' consulted afterwards.
            If Me.pElementosDiseno Is Nothing AndAlso Me.EstadoDecarga < eEstadoDeCargaDelFormulario.LeyendoPlantillaOriginal Then
                Me.CargarEstructuraFormulario(False, Nothing)
            End If
            If Not Me.FormularioCondicional Is Nothing Then
                Return Me.FormularioCondicional.ElementosDiseno
            ElseIf Me.pElementosDiseno Is Nothing Then
                Return New Collection
            End If
            Return Me.pElementosDiseno
        End Get
    End Property

    Public Overridable ReadOnly Property _ElementosDiseno() As Collection
        Get
            Return Me.pElementosDiseno
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads the data row for an id through pCargarDatosDelformularioXId. The fifth argument is
    ''' True only when the form is neither being rebuilt nor refreshed: with both False it is True,
    ''' and with either one True it is False.
    ''' </summary>
    Public Overridable Function CargarDatosDelformularioXId(ByVal aIdRegistro As String, Optional ByVal CargarSoloLosCamposDeLaUnion As Boolean = False, Optional ByVal ReconstruyendoElFormulario As Boolean = False, Optional ByVal RefrescadoElFormulario As Boolean = False) As Boolean
        Return pCargarDatosDelformularioXId(aIdRegistro, CargarSoloLosCamposDeLaUnion, ReconstruyendoElFormulario, RefrescadoElFormulario, CBool(IIf(ReconstruyendoElFormulario Or RefrescadoElFormulario, False, True)))
    End Function

End Class
