' Holds form field data: a plain row holder, a set of per-id selection flags, decimal and integer
' number fields, and a field that references a project. Each typed field stores its value in
' pObjValor through an ObjValor setter that normalises the input. The setter compares a text form
' of the old and new value from pObj2Compare and calls Marcar_HaCambiado when they differ. The
' stored value is then written out as an insert parameter, a SQL literal, XML text or display
' text, and CreateColumn adds a matching column to the form's data table.
Imports _Comunes

''' <summary>
''' Carries only an id, a parent id and a Collection of data; it adds no behaviour of its own to
''' cClaseBase.
''' </summary>
<Serializable()> _
Public Class cDatoProcesoFormularioRow
    Inherits cClaseBase

    Public Id As String = String.Empty
    Public PadreId As String = String.Empty
    Public Datos As Collection = New Collection
End Class

<Serializable()> _
Public Class cSeleccionCampoFormulario
    Inherits cClaseBaseConBd

    Public PadreId As String = String.Empty
    ''' <summary>
    ''' Items are keyed by their Id, so the collection holds at most one cItemSeleccionado per id.
    ''' </summary>
    Public Seleccion As Collection = New Collection
    Public NombreTabla As String = String.Empty
    Public NombreColumnaId As String = String.Empty
    ''' <summary>
    ''' The only constructor shown overwrites this default with its aColumnaSeleccionado argument.
    ''' </summary>
    Public NombreColumnaSeleccionado As String = "_SELECCIONADO"

    Public Sub New(ByVal aPadreId As String, ByVal Bd As cbasedatos, ByVal aTable As String, ByVal aColumnaId As String, ByVal aColumnaSeleccionado As String)
        MyBase.New(Bd)
        PadreId = aPadreId
        NombreTabla = aTable
        NombreColumnaId = aColumnaId
        NombreColumnaSeleccionado = aColumnaSeleccionado
    End Sub

    Public Function Save_() As Boolean
        Try
            Return True
        Catch ex As Exception
            TrataError(ex, "Save", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a pipe-separated text rather than SQL, and takes the flag from Sel, not It.Selected;
    ''' e.g. table T, column _SELECCIONADO, Sel True, id column ID, item 7, parent column PADRE,
    ''' value 3 gives "T|_SELECCIONADO|1|ID|7|PADRE|3".
    ''' </summary>
    Public Function SQLUpdate_(ByVal It As cItemSeleccionado, ByVal Sel As Boolean, ByVal NBColumnPadreId As String, ByVal ValuePadreId As String) As String
        Return NombreTabla & "|" & NombreColumnaSeleccionado & "|" & IIf(Sel, "1", "0") & "|" & NombreColumnaId & "|" & It.Id & "|" & NBColumnPadreId & "|" & ValuePadreId
    End Function
    ''' <summary>
    ''' Checks the key only, so an item that is present but has Selected False still counts as
    ''' contained.
    ''' </summary>
    Public Function Contains(ByVal aId As String) As Boolean
        Return Seleccion.Contains(aId)
    End Function
    ''' <summary>
    ''' Removing the old entry first lets a repeated Id replace the stored item instead of raising a
    ''' duplicate-key error; a Nothing item is ignored.
    ''' </summary>
    Public Sub Add(ByVal aItem As cItemSeleccionado)
        If Not aItem Is Nothing Then
            If Seleccion.Contains(aItem.Id) Then Seleccion.Remove(aItem.Id)
            Seleccion.Add(aItem, aItem.Id)
        End If
    End Sub
    Public Sub Remove(ByVal aId As String)
        If Seleccion.Contains(aId) Then Seleccion.Remove(aId)
    End Sub
    ''' <summary>
    ''' An unknown id reads as not selected instead of failing on the collection lookup.
    ''' </summary>
    Public Function EstaSeleccionado(ByVal aId As String) As Boolean
        If Not Contains(aId) Then Return False
        EstaSeleccionado = CType(Seleccion(aId), cItemSeleccionado).Selected
    End Function
    ''' <summary>
    ''' Merges in two passes: first it drops ids missing from SeleccionNew, then it copies Selected
    ''' for shared ids and adds clones of new ones, so this set never holds the other set's item
    ''' objects.
    ''' </summary>
    Public Sub ActualizaSeleccion(ByVal SeleccionNew As cSeleccionCampoFormulario)
        'Las eliminadas.
        For Each itDel As cItemSeleccionado In Seleccion
            If Not SeleccionNew.Contains(itDel.Id) Then Remove(itDel.Id)
        Next
        'Resto de Objetos: Actualiza
        For Each Obj As cItemSeleccionado In SeleccionNew.Seleccion
            If Me.Seleccion.Contains(Obj.Id) Then
                CType(Me.Seleccion(Obj.Id), cItemSeleccionado).Selected = Obj.Selected
            Else
                Me.Add(Obj.Clon)
            End If
        Next
    End Sub
    ''' <summary>
    ''' One selectable id with its flag; Clon gives an independent copy for ActualizaSeleccion.
    ''' </summary>
    <Serializable()> _
    Public Class cItemSeleccionado

        Public Id As String = String.Empty
        Public Selected As Boolean = False

        Public Sub New(ByVal aID As String, ByVal aValue As Boolean)
            Id = aID
            Selected = aValue
        End Sub

        Public Function Clon() As cItemSeleccionado
            Return New cItemSeleccionado(Id, Selected)
        End Function

    End Class

End Class

''' <summary>
'''   Campos con tipos definidos
''' </summary>
<Serializable()> _
Public Class cDatoProcesoNumeroDecimal
    Inherits cDatoProceso
    ''' <summary>
    ''' A negative count (the default -1) means the setter does not round; 0 and above round on
    ''' assignment, but only counts above 0 reach the display format through pAuxStrDecimales.
    ''' </summary>
    Protected pDecimales As Integer = -1

    Public Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, Optional ByVal aDecimales As Integer = -1)
        MyBase.New(acom, aTipo)
        pDecimales = aDecimales
    End Sub
    ''' <summary>
    ''' The base clone is assigned to a cDatoProcesoNumeroDecimal variable, so it must be of this
    ''' type for the decimal count to be copied onto it.
    ''' </summary>
    Public Overloads Overrides Function Clonar() As cDatoProceso
        Dim Obj As cDatoProcesoNumeroDecimal = MyBase.Clonar
        Obj.pDecimales = pDecimales
        Return Obj
    End Function
    ''' <summary>La condición de cambio debe discriminar entre actualizaciones de:
    '''    "2.2", "2.20", "2.202"
    ''' </summary>
    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal Value As Object)
            ' The old value is captured as formatted text before overwriting, so the change test
            ' compares texts, e.g. with 3 decimals old 2.2 gives "2.200" and new 2.202 gives
            ' "2.202", which marks a change.
            Dim vOldValorAComparar As Object = Me.pObj2Compare(pObjValor)
            If Value Is System.DBNull.Value Or Value Is Nothing Then
                pObjValor = Nothing
            ElseIf IsNumeric(Value) Then
                ' IsNumeric and CDbl follow the current culture. Math.Round uses banker's rounding
                ' by default, so 2.125 with 2 decimals stores 2.12.
                pObjValor = CDbl(Value)
                If pDecimales >= 0 Then pObjValor = Math.Round(CDbl(pObjValor), pDecimales)
            ElseIf TypeOf (Value) Is String Then
                If Value = String.Empty Then
                    pObjValor = Nothing
                End If
            End If
            If pObj2Compare(Value) <> vOldValorAComparar Then Marcar_HaCambiado()
        End Set
    End Property
    ''' <summary>
    ''' An empty value becomes a NULL expression; any other value is passed as a Double-typed
    ''' parameter.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            Else
                Return New cQueryGen.cParam2Insert(String.Empty, ObjValor, cQueryGen.eTipoDato.Dbl, NbColumn)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Double.ToString uses the current culture, so a comma decimal separator is swapped for a dot:
    ''' a stored 2.5 printed as "2,5" becomes "2.5". Modo is not used.
    ''' </summary>
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return "NULL"
            Else
                'Sustituimos la "," por "."
                Return ObjValor.ToString.Trim.Replace(",", ".")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same text as SQlValue, but an empty value gives an empty string instead of "NULL".
    ''' </summary>
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return String.Empty
            Else
                'Sustituimos la "," por "."
                Return ObjValor.ToString.Trim.Replace(",", ".")
            End If
        End Get
    End Property
    ''' <summary>
    ''' With CONFIG_CULTURA enabled, it parses with the employee's culture and falls through to the
    ''' base conversion after logging a parse error. Otherwise it treats every dot as a thousands
    ''' separator: "1.234,5" becomes "1234,5", and "2.5" becomes 25.
    ''' </summary>
    Public Overrides ReadOnly Property StrXMLAjaxValue2CorrectObject(ByVal aStr As String) As Object
        Get
            If cUtilCadena.IsNull(aStr) Then Return Nothing
            If MiCom.Habilitado("CONFIG_CULTURA") Then
                Try
                    Return Double.Parse(aStr, Globalization.NumberStyles.Any, MiCom.MiEmpleadoObject.CultureInfo)
                Catch ex As Exception
                    'Nada: Caería en el evento genérico
                    TrataError(ex, "StrXMLAjaxValue2CorrectObject [value=" & aStr & "]")
                End Try
            Else
                'Backcompatibility
                Dim aux As String = aStr.Trim.Replace(".", String.Empty)
                If IsNumeric(aux) Then Return Double.Parse(aux, Globalization.NumberStyles.Number)
            End If
            Return MyBase.StrXMLAjaxValue2CorrectObject(aStr)
        End Get
    End Property

    ''' <summary>
    ''' Empty forms (Nothing, DBNull or "") count as valid; anything else must pass IsNumeric.
    ''' </summary>
    Public Overrides ReadOnly Property EsValido() As Boolean
        Get
            If ObjValor Is Nothing Then Return True
            If ObjValor Is System.DBNull.Value Then Return True
            If TypeOf (ObjValor) Is String Then If ObjValor = "" Then Return True
            Return IsNumeric(ObjValor)
        End Get
    End Property
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then Return True
            If ObjValor.ToString = String.Empty Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Formats with "N" plus the decimal count, which adds group separators; for 0 or -1 decimals
    ''' the bare "N" uses the culture's default digit count.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        If ObjValor Is Nothing Then Return String.Empty
        Return CDbl(ObjValor).ToString("N" & pAuxStrDecimales)
    End Function
    Protected Overloads Overrides Function pObj2Compare(ByVal Obj As Object) As String
        If Obj Is Nothing Or Obj Is System.DBNull.Value Then Return String.Empty
        If Obj Is String.Empty Then Return String.Empty
        Return CDbl(Obj).ToString("N" & pAuxStrDecimales)
    End Function
    ''' <summary>
    ''' Gives the same formatted text as ToString, so the spreadsheet receives a string, not a
    ''' number.
    ''' </summary>
    Public Overrides ReadOnly Property Valor2PlantillaExcel() As Object
        Get
            If ObjValor Is Nothing Then Return String.Empty
            Return CDbl(ObjValor).ToString("N" & pAuxStrDecimales)
        End Get
    End Property
    ''' <summary>
    ''' Only a positive count is emitted; 0 and -1 both yield "" so callers fall back to plain "N".
    ''' </summary>
    Protected ReadOnly Property pAuxStrDecimales() As String
        Get
            If pDecimales > 0 Then
                Return pDecimales.ToString
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ' Dos nulos se consideran iguales
    Public Overloads Overrides Function SoyIgualQue(ByVal Obj As Object) As Boolean
        ' Another cDatoProceso is unwrapped to its value and compared again; numeric input is
        ' converted to Double first, so an Integer 3 equals a stored 3.0. A comparison that throws
        ' reports False.
        If Obj Is Nothing And ObjValor Is Nothing Then Return True
        If TypeOf (Obj) Is cDatoProceso Then
            Return SoyIgualQue(CType(Obj, cDatoProceso).ObjValor)
        End If
        If IsNumeric(Obj) Then Obj = CDbl(Obj)
        Try
            Return ObjValor = Obj
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Two empty values are not greater than each other; otherwise this unwraps, converts and
    ''' catches errors as SoyIgualQue does.
    ''' </summary>
    Public Overloads Overrides Function SoyMayorQue(ByVal Obj As Object) As Boolean
        If Obj Is Nothing And ObjValor Is Nothing Then Return False
        If TypeOf (Obj) Is cDatoProceso Then
            Return SoyMayorQue(CType(Obj, cDatoProceso).ObjValor)
        End If
        If IsNumeric(Obj) Then Obj = CDbl(Obj)
        Try
            Return ObjValor > Obj
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors SoyMayorQue with the opposite comparison; two empty values give False.
    ''' </summary>
    Public Overloads Overrides Function SoyMenorQue(ByVal Obj As Object) As Boolean
        If Obj Is Nothing And ObjValor Is Nothing Then Return False
        If TypeOf (Obj) Is cDatoProceso Then
            Return SoyMenorQue(CType(Obj, cDatoProceso).ObjValor)
        End If
        If IsNumeric(Obj) Then Obj = CDbl(Obj)
        Try
            Return ObjValor < Obj
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the catalog SQL type when given, else NUMERIC(38,precision), with a negative precision
    ''' clamped to 0. A type without a size gets "(38,precision)" appended: "DECIMAL" with precision
    ''' 2 becomes "DECIMAL(38,2)", while "DECIMAL(18,4)" is kept. MiTabla is ignored in favour of
    ''' the form's data table.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal precision As Integer, ByVal Null As Boolean) As Boolean
        Dim sDeclare As String = MiTipoDato.TipoSQL
        precision = IIf(precision >= 0, precision, 0)
        If cUtilCadena.IsNull(sDeclare) Then sDeclare = BaseDatos.Declare_NUMERIC_Column(38, precision)
        If Not sDeclare Like "*(*,*)" AndAlso Not sDeclare Like "*(*)" Then sDeclare &= "(38," & precision & ")"
        Return BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, fColumnName, sDeclare, Null)
    End Function
End Class

''' <summary>
''' An integer field built as a decimal field with 0 decimals, which overrides storage, formatting
''' and parsing to use Long.
''' </summary>
<Serializable()> _
Public Class cDatoProcesoNumeroEntero
    Inherits cDatoProcesoNumeroDecimal

    Public Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(acom, aTipo, 0)
    End Sub

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal Value As Object)
            Dim vOldValorAComparar As Object = Me.pObj2Compare(pObjValor)
            If Value Is System.DBNull.Value Or Value Is Nothing Then
                pObjValor = Nothing
            ElseIf IsNumeric(Value) Then
                ' CLng rounds to even, so 2.5 stores 2 and 3.5 stores 4; values outside the Long
                ' range raise an overflow error.
                pObjValor = CLng(Value)
            ElseIf TypeOf (Value) Is String Then
                If Value = String.Empty Then
                    pObjValor = Nothing
                End If
            End If
            If pObj2Compare(Value) <> vOldValorAComparar Then Marcar_HaCambiado()
        End Set
    End Property
    Public Overloads Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            Else
                ' The value is sent with the Id data type rather than Dbl.
                Return New cQueryGen.cParam2Insert(String.Empty, CLng(ObjValor), cQueryGen.eTipoDato.Id, NbColumn)
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return "NULL"
            Else
                ' Long.ToString adds no group or decimal separators, so no comma swap is needed
                ' here.
                Return CLng(ObjValor).ToString.Trim
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If ObjValor Is System.DBNull.Value Or ObjValor Is Nothing Then
                Return String.Empty
            Else
                Return CLng(ObjValor).ToString.Trim
            End If
        End Get
    End Property
    ''' <summary>
    ''' With CONFIG_CULTURA enabled, it parses the trimmed text in the employee's culture and falls
    ''' to the base conversion after logging an error. Otherwise dots are stripped as thousands
    ''' separators, so "1.234" becomes 1234.
    ''' </summary>
    Public Overrides ReadOnly Property StrXMLAjaxValue2CorrectObject(ByVal aStr As String) As Object
        Get
            If cUtilCadena.IsNull(aStr) Then Return Nothing
            If MiCom.Habilitado("CONFIG_CULTURA") Then
                Try
                    Return Long.Parse(aStr.Trim, Globalization.NumberStyles.Any, MiCom.MiEmpleadoObject.CultureInfo)
                Catch ex As Exception
                    'Nada: Caería en el evento genérico
                    TrataError(ex, "StrXMLAjaxValue2CorrectObject [value=" & aStr & "]")
                End Try
            Else
                If IsNumeric(aStr.Trim.Replace(".", String.Empty)) Then Return Long.Parse((aStr.Trim.Replace(".", "")))
            End If
            Return MyBase.StrXMLAjaxValue2CorrectObject(aStr)
        End Get
    End Property
    ''' <summary>
    ''' The precision argument is ignored; without a catalog type the engine's INT declaration is
    ''' used.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim sDeclare As String = MiTipoDato.TipoSQL
        If cUtilCadena.IsNull(sDeclare) Then sDeclare = BaseDatos.Declare_INT_Column()
        Return BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, fColumnName, sDeclare, Null)
    End Function

    ''' <summary>
    ''' Comparing as Long text means 2.4 and 2 both give "2", so replacing one with the other does
    ''' not mark a change.
    ''' </summary>
    Protected Overloads Overrides Function pObj2Compare(ByVal Obj As Object) As String
        If Obj Is Nothing Or Obj Is System.DBNull.Value Then Return String.Empty
        If Obj Is String.Empty Then Return String.Empty
        Return CLng(Obj).ToString
    End Function
    Public Overloads Overrides Function ToString() As String
        If ObjValor Is Nothing Then Return String.Empty
        Return CLng(ObjValor).ToString
    End Function
End Class

<Serializable()> _
Public Class cDatoProcesoProyecto
    Inherits cDatoProceso
    ''' <summary>
    ''' Keeps the requested project id even when loading that project fails, so EsValido can tell a
    ''' bad id from an empty field.
    ''' </summary>
    Protected pIDProyectoValue As Integer = 0

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    ''' <summary>
    ''' Returns the stored object as a cProyecto, or Nothing when the field is empty or the load
    ''' failed.
    ''' </summary>
    Public ReadOnly Property Proyecto() As cProyecto
        Get
            Proyecto = Nothing
            If pObjValor Is Nothing Then Exit Property
            Proyecto = pObjValor
        End Get
    End Property
    ' Marcamos la variable valor de ID, ya que sinó saltaría la validación
    Public Overrides Sub LimpiarDato()
        ' Resetting the id together with the value keeps a cleared field from being reported
        ' invalid.
        MyBase.LimpiarDato()
        pIDProyectoValue = 0
    End Sub

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal Value As Object)
            Try
                Dim vOldValorAComparar As String = Me.pObj2Compare(pObjValor)
                ' Both the object and the id are cleared first, so every path below starts empty,
                ' including one that ends in a caught error.
                pIDProyectoValue = 0
                pObjValor = Nothing
                If TypeOf (Value) Is String Then
                    ' The text "null" (in any case) or a blank string clears the field, and it
                    ' marks a change only if a project was stored before.
                    If CStr(Value).ToLower.Trim = "null" OrElse CStr(Value).Trim = String.Empty Then
                        If String.Empty <> vOldValorAComparar Then Marcar_HaCambiado()
                        Exit Property
                    End If
                End If
                If Not Value Is Nothing And Not Value Is System.DBNull.Value Then
                    If TypeOf (Value) Is cProyecto Then
                        pObjValor = Value
                        pIDProyectoValue = CType(Value, cProyecto).Id
                    ElseIf Value > 0 Then
                        pObjValor = New cProyecto(Me.MiCom)
                        If CType(pObjValor, cProyecto).LoadXId(Value.ToString) Then
                            pIDProyectoValue = Value
                        Else
                            pObjValor = Nothing
                            pIDProyectoValue = Value
                        End If
                    End If
                End If
                ' Old and new are compared as id text, so assigning project 5 again in place of
                ' project 5 does not mark a change.
                If Me.pObj2Compare(Value) <> vOldValorAComparar Then Marcar_HaCambiado()
            Catch ex As Exception
                TrataError(ex, "Property ObjValor")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The id comes from the loaded project, so a failed load writes NULL even though the requested
    ''' id is kept.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If Proyecto Is Nothing Then
                Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            Else
                Return New cQueryGen.cParam2Insert(String.Empty, CInt(Proyecto.Id), cQueryGen.eTipoDato.Id, NbColumn)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If Proyecto Is Nothing Then
                Return "NULL"
            Else
                Return Proyecto.Id
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If Proyecto Is Nothing Then
                Return String.Empty
            Else
                Return Proyecto.Id
            End If
        End Get
    End Property
    ''' <summary>
    ''' True also after a failed load, because only the loaded object is checked.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return ObjValor Is Nothing
        End Get
    End Property

    ' Cuando se inserta un proyecto no valido salta correctamente el error
    Public Overrides ReadOnly Property EsValido() As Boolean
        Get
            ' Only a requested id with no loaded project is invalid; an empty field is valid.
            If Me.ObjValor Is Nothing And pIDProyectoValue > 0 Then Return False
            Return True
        End Get
    End Property
    Public Overloads Overrides Function ToString() As String
        If Proyecto Is Nothing Then Return String.Empty
        ' Shows the project's name rather than its id.
        Return Proyecto.Nombre
    End Function
    ''' <summary>
    ''' A cProyecto compares by its Id; any other value compares by its own text.
    ''' </summary>
    Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
        If Obj Is System.DBNull.Value Or Obj Is Nothing Then Return String.Empty
        If TypeOf (Obj) Is cProyecto Then Return CType(Obj, cProyecto).Id
        Return Obj.ToString
    End Function
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        ' Always declares the engine's INT column, ignoring the catalog type and precision.
        Return BaseDatos.AddColumn(Me.pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_INT_Column, Null)
    End Function
End Class
