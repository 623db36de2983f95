''' <summary>
''' Holds the settings for one Excel import and answers which source the workbook comes from. The
''' fields are filled from a single '&amp;'-separated key=value string through SetParametros. The
''' source checks read these fields: a form field when form name, field and read id are all set, a
''' query when Selectfichero yields text, or otherwise a file path. Selectfichero returns an
''' explicitly set query or builds one from table, file column, filter column and record id. The row
''' and header fields are read by cInterfaceExcelPlan, which exposes ComenzarPorFila one-based while
''' storing it zero-based.
''' </summary>
Public Class cExcel2PlanInfo
    Public Const DEFAULT_FILACABECERA As Integer = 1
    Public Const DEFAULT_NUMFILAS As Integer = 200
    ''' <summary>
    ''' Zero-based index into the rows returned from the sheet, so 0 means the importer starts at
    ''' the first returned row.
    ''' </summary>
    Public Const DEFAULT_COMENZARPORFILA As Integer = 0
    ''' <summary>
    ''' Number of consecutive blank rows after which the importer stops reading.
    ''' </summary>
    Public Const DEFAULT_FILASCORTARLECTURA As Integer = 5
    '----------------------------------------------------------
    ' LeerFichero: Datos del registro que contiene el fichero
    ' Parametros recibidos para fichero desde hoja de Excel
    '----------------------------------------------------------
    Public RutaFichero As String = String.Empty
    Public NombreFichero As String = String.Empty

    ''' <summary>
    ''' Id used to locate the stored file; the other id is sent to the import procedure as IDPLAN.
    ''' </summary>
    Public IdRegistroLeerFichero As String = String.Empty
    Public IdRegistroImportarDatos As String = String.Empty
    Public EXHojaExcel As String = String.Empty
    Public ExColumnasExcel As String = String.Empty
    Public ExSPImportar As String = String.Empty
    Public FilaCabecera As Integer = DEFAULT_FILACABECERA
    Public UltimaColumna As String = String.Empty

    Public NumFilas As Integer = DEFAULT_NUMFILAS
    Public ComenzarPorFila As Integer = DEFAULT_COMENZARPORFILA
    Public FilasCortarLectura As Integer = DEFAULT_FILASCORTARLECTURA
    Public cerrarNav As String = String.Empty
    ''' <summary>
    ''' Backing value for Selectfichero; when it is empty, the getter builds the query from the NB
    ''' fields instead.
    ''' </summary>
    Protected pSelectFichero As String = String.Empty

    Public NBTabla As String = String.Empty
    Public NBCampoFichero As String = String.Empty
    Public NBCampofiltro As String = String.Empty
    Public FORMNombre As String = String.Empty
    Public FORMCampo As String = String.Empty

    ''' <summary>
    ''' Fallback extension for the temporary copy when the source name gives none; SetParametros
    ''' only ever sets ".xls" or ".xlsx".
    ''' </summary>
    Public Extension As String = ".xls"
    Public WriteOnly Property SetParametros() As String
        Set(ByVal value As String)
            If Not _Comunes.cUtilCadena.IsNull(value) Then

                ' Each value is URI-unescaped before use, so "Hoja%201" becomes "Hoja 1". Keys not
                ' listed below are ignored.
                Dim diccionario As SortedList = _Comunes.cUtilCadena.DobleSplit(value, "&", "=")
                For Each key As String In diccionario.Keys
                    Dim Valor As String = System.Uri.UnescapeDataString(diccionario(key))
                    Select Case key
                        ' "id" fills both ids. Because SortedList walks keys in sorted order, "id"
                        ' is handled before "idfichero" and "idplan", so those specific keys win
                        ' wherever they appear in the string.
                        Case "id"
                            Me.IdRegistroLeerFichero = Valor
                            Me.IdRegistroImportarDatos = Valor
                        Case "idfichero" : Me.IdRegistroLeerFichero = Valor
                        Case "idplan" : Me.IdRegistroImportarDatos = Valor
                        Case "parametrorutafichero", "rutafichero" : Me.RutaFichero = Valor
                        Case "nombreFichero" : Me.NombreFichero = Valor
                        Case "tabla" : Me.NBTabla = Valor
                        Case "campofichero" : Me.NBCampoFichero = Valor
                        Case "campofiltro" : Me.NBCampofiltro = Valor
                        Case "hojaexcel" : Me.EXHojaExcel = Valor
                        Case "columnasexcel" : Me.ExColumnasExcel = Valor
                        Case "spparaimportar" : Me.ExSPImportar = Valor
                        Case "filacabecera"
                            ' Non-numeric values are skipped, so the field keeps its previous or
                            ' default value.
                            If IsNumeric(Valor) Then Me.FilaCabecera = Val(Valor)
                        Case "ultimacolumna" : Me.UltimaColumna = Valor
                        Case "numfilas"
                            If IsNumeric(Valor) Then Me.NumFilas = Val(Valor)
                        Case "comenzarporfila"
                            If IsNumeric(Valor) Then Me.ComenzarPorFila = Val(Valor)
                        Case "filascortarlectura"
                            If IsNumeric(Valor) Then Me.FilasCortarLectura = Val(Valor)
                        Case "selectfichero" : Me.Selectfichero = Valor
                        Case "cerrarnav" : Me.cerrarNav = Valor
                        Case "formulario" : Me.FORMNombre = Valor
                        Case "campo" : Me.FORMCampo = Valor
                        Case "extension"
                            ' The second test covers the first, so any value ending in xlsx, such
                            ' as " XLSX" or "plan.xlsx", gives ".xlsx", and anything else gives
                            ' ".xls".
                            If Valor.ToLower.Trim.EndsWith(".xlsx") Or Valor.ToLower.Trim.EndsWith("xlsx") Then
                                Me.Extension = ".xlsx"
                            Else
                                Me.Extension = ".xls"
                            End If
                    End Select
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' When nothing was set explicitly, builds the query only if table, file column, filter column
    ''' and read id are all non-empty; otherwise it returns Nothing.
    ''' </summary>
    Public Property Selectfichero() As String
        Get
            If Not _Comunes.cUtilCadena.IsNull(Me.pSelectFichero) Then
                Return Me.pSelectFichero
            ElseIf Not _Comunes.cUtilCadena.IsNull(Me.NBTabla) And Not _Comunes.cUtilCadena.IsNull(Me.NBCampoFichero) And Not _Comunes.cUtilCadena.IsNull(Me.NBCampofiltro) And Not _Comunes.cUtilCadena.IsNull(Me.IdRegistroLeerFichero) Then
                ' A numeric id goes unquoted, and text is quoted with apostrophes doubled. For
                ' example, tabla Docs, campofichero Fich, campofiltro Id and id 42 give "SELECT
                ' Fich FROM Docs WHERE Id=42", while id A'1 gives "Id='A''1'".
                Return "SELECT " & Me.NBCampoFichero & " FROM " & Me.NBTabla & " WHERE " & Me.NBCampofiltro & "=" & IIf(IsNumeric(Me.IdRegistroLeerFichero), Me.IdRegistroLeerFichero, "'" & Me.IdRegistroLeerFichero.Replace("'", "''") & "'")
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            Me.pSelectFichero = value
        End Set
    End Property
    '-------------------------------------------------
    ' Indica cual sido la acción que se puede realizar
    '-------------------------------------------------
    Public ReadOnly Property CargarExcel_DesdeRutafichero() As Boolean
        Get
            Return Not _Comunes.cUtilCadena.IsNull(Me.RutaFichero)
        End Get
    End Property
    Public ReadOnly Property CargarExcel_DesdeSelectFichero() As Boolean
        Get
            ' True either for an explicit query or for one built from the four table parts, so a
            ' table name alone does not make this true.
            Return Not _Comunes.cUtilCadena.IsNull(Me.Selectfichero)
        End Get
    End Property
    Public ReadOnly Property CargarExcel_DesdeTabla() As Boolean
        Get
            Return Not _Comunes.cUtilCadena.IsNull(Me.NBTabla)
        End Get
    End Property

    Public ReadOnly Property Datos_De_Hoja_Excel_OK() As Boolean
        Get
            ' The sheet name, column list and procedure name must all be present, and the result
            ' is combined with the row-limit condition computed next.
            Dim tieneDatosPlanInfo As Boolean = Not _Comunes.cUtilCadena.IsNull(Me.EXHojaExcel) And Not _Comunes.cUtilCadena.IsNull(Me.ExColumnasExcel) And Not _Comunes.cUtilCadena.IsNull(Me.ExSPImportar)
            Dim tieneLimiteFilas As Boolean = _Comunes.cUtilCadena.IsNull(Me.FilaCabecera) Or (Not IsNumeric(Me.FilaCabecera)) Or (Not _Comunes.cUtilCadena.IsNull(Me.FilaCabecera) And IsNumeric(Me.FilaCabecera) And Not _Comunes.cUtilCadena.IsNull(Me.UltimaColumna) And IsNumeric(Me.UltimaColumna))
            Return tieneDatosPlanInfo And tieneLimiteFilas
        End Get
    End Property
    Public ReadOnly Property FicheroEnBBDD() As Boolean
        Get
            ' Uses the same test as CargarExcel_DesdeSelectFichero. ProcesarExcel reads this one
            ' to choose the database download.
            Return Not _Comunes.cUtilCadena.IsNull(Me.Selectfichero)
        End Get
    End Property
    Public ReadOnly Property FicheroEnCampoFormulario() As Boolean
        Get
            ' All three must be set; the form is loaded using the read id as its record.
            Return Not _Comunes.cUtilCadena.IsNull(Me.FORMNombre) And Not _Comunes.cUtilCadena.IsNull(Me.FORMCampo) And Not _Comunes.cUtilCadena.IsNull(Me.IdRegistroLeerFichero)
        End Get
    End Property
End Class
