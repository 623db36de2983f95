Imports _Comunes.cUtilCadena
Imports _Comunes


''' <summary>
''' Evaluator for a combo's SQL initialisation script. It also exposes the parent combo's id
''' to the script as $idPadre.
''' </summary>
Public Class cCalculoScriptEvaluator_ComboSQLInit
        Inherits cCalculoScriptEvaluator_Campo
        Protected pIdComboPadre As Object
        Protected Overrides ReadOnly Property ExpresionesAdicionalesParaScript() As String
                Get
                        ' Numbers are written as-is and anything else as a single-quoted
                        ' literal. "12" gives var $idPadre= 12; and "a" gives a quoted
                        ' 'a'.
                        If IsNumeric(pIdComboPadre) Then
                                Return " var $idPadre= " & pIdComboPadre & ";"
                        Else
                                Return " var $idPadre= " & Str2JavascriptParametro(CStr(pIdComboPadre), "'") & ";"
                        End If
                End Get
        End Property
        Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso, _
      ByVal aCampo As cCatalogProcesoCampo, ByVal IdComboPadre As String)
                MyBase.New(aCom, aForm, aProcess, aCampo)
                pIdComboPadre = IdComboPadre
                ' Must follow MyBase.New, which had already set a field result that this
                ' replaces with the combo result.
                pResult = New cCalcResultadoScript_ComboSQLInit()
        End Sub
End Class
''' <summary>
''' Result of a combo initialisation script: the list of items to send to the client.
''' </summary>
Public Class cCalcResultadoScript_ComboSQLInit

        Inherits cCalcResultadoScript


        ''' <summary>
        ''' Keyed list of combo items, where the key is the item code.
        ''' </summary>
        Public Class cItems_Collection

                Protected pComboItems As New Collection
                Public Sub New(ByVal aC As Collection)
                        ' Keeps the caller's collection itself, so later adds also change
                        ' that collection.
                        pComboItems = aC
                End Sub
                Public Sub New()
                        pComboItems = New Collection()
                End Sub
                ''' <summary>
                ''' Añade una pareja clave-valor al combo string-string
                ''' </summary>
                ''' <param name="clave">string con el codigo</param>
                ''' <param name="Nombre">Texto descriptivo de la opcion</param>
                ''' <remarks></remarks>
                Public Sub add(ByVal clave As String, ByVal Nombre As String)
                        Dim oItem As New cCatalogItem
                        'Las claves se pasan con minusculas al cliente
                        clave = clave.ToLower.Trim
                        oItem.Clave = clave
                        oItem.Nombre = Nombre
                        ' A duplicate key replaces the earlier item and moves it to the
                        ' end. Adding " A1 " then "a1" leaves one item, keyed "a1", with
                        ' the second name.
                        If pComboItems.Contains(clave) Then pComboItems.Remove(clave)
                        pComboItems.Add(oItem, clave)
                End Sub
                ''' <summary>
                ''' Añade una pareja clave-valor al combo int-string
                ''' </summary>
                ''' <param name="clave">int con el codigo</param>
                ''' <param name="Nombre">Texto descriptivo de la opcion</param>
                ''' <remarks></remarks>
                Public Sub add(ByVal clave As Integer, ByVal Nombre As String)
                        ' Integer codes go through the string path, so 5 and "5" are the
                        ' same item.
                        add(clave.ToString, Nombre)
                End Sub

                Public ReadOnly Property ___Items() As Collection
                        Get
                                Return pComboItems
                        End Get
                End Property

        End Class


        Protected pComboItems As New cItems_Collection


        Public ReadOnly Property ___Items() As Collection
                Get
                        Return pComboItems.___Items()
                End Get
        End Property
        ''' <summary>
        ''' Devuelve un objeto que tiene los datos del combo
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property items() As Object
                Get
                        Return pComboItems
                End Get
                Set(ByVal value As Object)
                        ' Values of any other type are ignored, and the current items stay
                        ' in place.
                        If TypeOf value Is cCalcBdResult Then
                                CargaITems(CType(value, cCalcBdResult))
                        ElseIf TypeOf value Is Collection Then
                                CargaITems(CType(value, Collection))
                        ElseIf TypeOf value Is System.Data.DataTable Then
                                CargaITems(CType(value, System.Data.DataTable))
                        End If

                End Set
        End Property
        ''' <summary>
        ''' Devuelve un objeto que tiene los datos del combo Sustituido por Items
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property datos() As Object
                Get
                        Return items
                End Get
                Set(ByVal value As Object)
                        items = value
                End Set
        End Property
        ''' <summary>
        ''' Carga los items en la propìedad items a partir de una collection de CatalogItems
        ''' </summary>
        ''' <param name="aCol">Collection &lt;CatalogItems&gt; contenedora de los datos</param>
        ''' <remarks></remarks>
        Protected Sub CargaITems(ByVal aCol As Collection)
                ' Items from this collection are used as they are, without the
                ' lower-casing and trimming that add applies.
                pComboItems = New cItems_Collection(aCol)
        End Sub

        ''' <summary>
        ''' Carga los items en la propìedad items a partir de objeto cCalcBdResult de la libreria CcomunSrv
        ''' </summary>
        ''' <param name="aBDResult">Objeto cCalcBdResult con los datos a transferir al cliente</param>
        ''' <remarks></remarks>
        Protected Sub CargaITems(ByVal aBDResult As cCalcBdResult)
                ' Converted through its DataTable, so the same column rules apply.
                CargaITems(aBDResult.___DataTable)
        End Sub
        ''' <summary>
        ''' Carga los items en la propìedad items a partir de un datatable
        ''' </summary>
        ''' <param name="aDT">Objeto DataTable con los datos a transferir al cliente.
        ''' El objeto debe tener al menos dos campos.
        ''' El primero sera el idcode y el segundo el caption de cada opcion
        ''' </param>
        ''' <remarks></remarks>
        Protected Sub CargaITems(ByVal aDT As System.Data.DataTable)
                ' Replaces any previous items; a Nothing table leaves the list empty.
                pComboItems = New cItems_Collection

                If Not aDT Is Nothing Then
                        For Each fila As DataRow In aDT.Rows
                                ' Column 0 is the code and column 1 the caption; a table
                                ' with fewer than two columns throws. DBNull cells become
                                ' empty strings. Codes that match after lower-casing and
                                ' trimming keep the last row.
                                pComboItems.add(fila.Item(0).ToString, fila.Item(1).ToString)
                        Next
                End If
        End Sub

End Class
