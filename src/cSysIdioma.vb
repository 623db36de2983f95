' Translates text keys into the active language using rows of the SYS_CADENA table held in memory.
' CargarIdioma reads the ID column and one language column into a cHashtableYfecha and stores it
' in the shared pIdiomas table under a key built from the language and a hash of the connection
' string, so instances on the same database and language reuse one table. Lookups load lazily
' whenever pItems is Nothing, which is also its state after deserialization, and then search with
' lowercased, trimmed keys. GetTextoIdioma and SetTextoIdioma can add missing keys to the cache
' and, when asked, to SYS_CADENA, while the reset, refresh and expiry methods drop cached tables
' so they are read again.
Imports _Comunes
Imports _UtilDll

''' <summary>
''' Datos d elos idiomas (c.Hashtable y c.Fecha)
''' </summary>
''' <remarks>IDENTIFICADOR unívoco. (NO PERSISTENTE)</remarks>
<Serializable()> Public Class cSysIdioma
    Inherits cClaseBaseConBd


    ''' <summary>
    ''' Default language column: AddTextoInDB always writes new texts here, and ForzarActualizacion
    ''' falls back to it when given an empty column.
    ''' </summary>
    Protected Const IdiomaXDefecto As String = "TEXTOES"

    ''' <summary>
    ''' Holds the same object that pIdiomas stores under pClaveIdioma, so texts added or changed
    ''' through one instance are seen by every instance sharing that key.
    ''' </summary>
    <NonSerialized()> Protected pItems As cHashtableYfecha = Nothing

    ''' <summary>
    ''' Set only while empty, so a later CargarIdioma with another column keeps the old key;
    ''' ForzarActualizacion clears it so the key is rebuilt.
    ''' </summary>
    <NonSerialized()> Protected pClaveIdioma As String = String.Empty

    Public ColumnaIdioma As String = IdiomaXDefecto
    ''' <summary>
    ''' When set, it replaces ColumnaIdioma both in the cache key and as the column read from
    ''' SYS_CADENA.
    ''' </summary>
    <NonSerialized()> Public IdiomaForzado As String = Nothing
    Protected pAniadirTextosNuevos As Boolean = False


    ''' <summary>
    ''' Hash of the connection string, appended to the cache key so different databases in one
    ''' process never share a language table.
    ''' </summary>
    Protected pIdentificadorDeAplicacion As String = String.Empty

    ''' <summary>
    ''' Passed to each cHashtableYfecha as its Timestamp; the constructor clamps it to 0..1440.
    ''' </summary>
    Protected pTimestamp As Integer = 30
    Protected pTimestampGC As Integer = 0

    ''' <summary>
    ''' Shared by every instance in the process and keyed by pClaveIdioma; only its writes in
    ''' CargarIdioma are done under SyncLock.
    ''' </summary>
    <NonSerialized()> Protected Shared pIdiomas As Collections.Hashtable = Nothing


    Public Sub New(ByVal aBD As _Comunes.cBaseDatos, ByVal AniadirNuevosDeFormaAutomatica As Boolean, ByVal ATimestamp As Integer)
        MyBase.New(aBD)
        pAniadirTextosNuevos = AniadirNuevosDeFormaAutomatica
        pIdentificadorDeAplicacion = aBD.ConnectionString.ToString.GetHashCode.ToString
        ' Out-of-range values are clamped rather than rejected: 2000 becomes 1440 and -5 becomes
        ' 0.
        If ATimestamp > 1440 Then
            pTimestamp = 1440
        ElseIf ATimestamp < 0 Then
            pTimestamp = 0

        Else
            pTimestamp = ATimestamp

        End If


    End Sub

    Public ReadOnly Property IdIdioma As String
        Get

            ' The prefix is matched ignoring case. For example, "textoen" gives "en" and the
            ' default "TEXTOES" gives "es".
            If (ColumnaIdioma.StartsWith("texto", StringComparison.OrdinalIgnoreCase)) Then
                Return ColumnaIdioma.Substring(5, ColumnaIdioma.Length - 5).ToLower.Trim
            Else
                ' Columns without the prefix are only lowercased and trimmed, so "FR " gives "fr".
                Return ColumnaIdioma.ToLower.Trim
            End If
        End Get
    End Property


    Public Function CargarIdioma(ByVal aColumnaIdioma As String, ByVal aIdiomaforzado As String) As Boolean

        ColumnaIdioma = aColumnaIdioma
        IdiomaForzado = aIdiomaforzado

        ' Example: column "TEXTOES" with no forced language and hash "123" gives the key
        ' "textoes_123".
        If String.IsNullOrEmpty(pClaveIdioma) Then
            If String.IsNullOrEmpty(IdiomaForzado) Then
                pClaveIdioma = ColumnaIdioma.ToLower.Trim & "_" & pIdentificadorDeAplicacion
            Else
                pClaveIdioma = IdiomaForzado.ToLower.Trim & "_" & pIdentificadorDeAplicacion
            End If
        End If

        'Si es la primera vez que se accede a la clase, creo el objeto estático con los idiomas.
        If pIdiomas Is Nothing Then pIdiomas = New Collections.Hashtable

        'Cargo el idioma en la hashtable de idiomas manejados.
        If pIdiomas.Contains(pClaveIdioma) Then
            'Si ya existe, me lo traigo para usarlo.
            pItems = CType(pIdiomas(pClaveIdioma), cHashtableYfecha)
            ' A cached table is reused without reading the database; only its Timestamp is
            ' refreshed to this instance's value.
            pItems.Timestamp = pTimestamp
            Return True

        Else
            'Si no existe, lo creo.
            pItems = New cHashtableYfecha(pTimestamp)
            ' pItems is already the new empty table, so if the query fails it stays empty and not
            ' Nothing, and the lazy loads in the lookup methods will not try again.
            Try

                Dim sColumnaIdioma As String = CStr(IIf(String.IsNullOrEmpty(IdiomaForzado), ColumnaIdioma, IdiomaForzado))

                'Creo objetos de conxion y select.
                Dim cQr As cQueryGen = BaseDatos.NewQueryGenerator()
                cQr.Table = "SYS_CADENA"
                ' Only ID and the chosen language column are read; a column name that does not
                ' exist makes the query throw and the method return False.
                cQr.Columnas = cQueryGen._Str2ListOfColumns("ID," & sColumnaIdioma.ToUpper)

                cQr.OrderBy.Add(New cQueryGen.cExp("ID"))
                cQr.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_SELECT
                cQr.DbgInfo = DbgInfo("CargarIdioma", aColumnaIdioma)
                Dim Sel As cSelect_ = cQr.Build_And_Execute_Select

                'Cargo el objeto con si idoma.
                Dim sId As String
                Dim sIdTemp As String
                Dim sNuevoValor As String = String.Empty
                While Not Sel.EOF
                    sId = Sel.Campo("Id").ToString.Trim
                    sIdTemp = sId.ToLower
                    ' A NULL translation falls back to the ID itself with the language indicator
                    ' removed, so the key still yields readable text.
                    If Sel.Campo(sColumnaIdioma) Is DBNull.Value Then
                        sNuevoValor = sId.Replace(cUtilCaracteresEspeciales.INDICADOR_IDIOMA, String.Empty)
                    Else
                        sNuevoValor = Sel.Campo(sColumnaIdioma).ToString
                    End If

                    ' IDs that differ only in case share one lowercase key; rows are ordered by ID
                    ' and the first one kept wins.
                    If Not pItems.Contains(sIdTemp) Then
                        pItems.Add(sIdTemp, sNuevoValor)
                    End If
                    Sel.MoveNext()
                End While
                pItems.Cargado = True
                pItems.Fecha = Date.Now
                'Grabo en la hastable de idiomas.
                SyncLock pIdiomas.SyncRoot
                    If pIdiomas.Contains(pClaveIdioma) Then
                        pIdiomas.Remove(pClaveIdioma)
                    End If
                    pIdiomas.Add(pClaveIdioma, pItems)
                End SyncLock

                Return True
            Catch ex As Exception
                Return False

            End Try
        End If
    End Function

    Public Function EsNullTextoIdioma(ByVal Textoclave As String) As Boolean


        If Textoclave Is Nothing Then Return True

        'Si el clave idioma no está cargada, lo cargo.
        If pItems Is Nothing Then Me.CargarIdioma(ColumnaIdioma, Nothing)

        Dim Clave As String = Textoclave.ToLower.Trim
        If Not pItems.Contains(Clave) Then
            Return True
        Else
            ' True when the key is missing or is stored with a Nothing value.
            Return CBool(IIf((pItems(Clave) Is Nothing), True, False))
        End If

    End Function

    Public Function TieneTextoIdioma(ByVal Textoclave As String) As Boolean


        If Textoclave Is Nothing Then Return False

        'Si el clave idioma no está cargada, lo cargo.
        If pItems Is Nothing Then Me.CargarIdioma(ColumnaIdioma, Nothing)

        Dim Clave As String = Textoclave.ToLower.Trim
        Return pItems.Contains(Clave)

    End Function

    Public Overridable Function GetTextoIdioma(ByVal Textoclave As String, Optional ByVal ValorSiNoExiste As String = Nothing, Optional ByVal ForzarTraduccion As String = "") As String

        ' Traduce la clave pasada por parámetro al idioma activo.
        If cUtilCadena.IsNull(Textoclave) Then Return String.Empty

        'Si el clave idioma no está cargada, lo cargo.
        If pItems Is Nothing Then
            ' The ForzarTraduccion value is only used on this first load, as the forced language;
            ' once pItems exists it has no effect.
            Me.CargarIdioma(ColumnaIdioma, ForzarTraduccion)
        End If

        Dim TxtAUsarComoClave = Textoclave.ToLower.Trim
        ' A text consisting only of the indicator is treated as an empty key.
        If TxtAUsarComoClave = cUtilCaracteresEspeciales.INDICADOR_IDIOMA Then
            Return String.Empty

        ElseIf pItems.Contains(TxtAUsarComoClave) Then
            'Si ya existe es una clave de idioma, me traigo el texto asociado.
            Dim res = CStr(pItems(TxtAUsarComoClave))
            ' A key stored with a Nothing value is not returned; control goes on to the fallback
            ' below.
            If res Is Nothing Then
                res = Textoclave.Replace(cUtilCaracteresEspeciales.INDICADOR_IDIOMA, String.Empty)
            Else
                Return res
            End If

        End If

        Dim Resultado As String
        ' Fallback when the key is not cached: the caller's ValorSiNoExiste if given, otherwise a
        ' version of the key text itself.
        If ValorSiNoExiste Is Nothing Then
            Resultado = Textoclave.Trim

            If Textoclave.Contains(cUtilCaracteresEspeciales.INDICADOR_INICIOBLOQUE_TRADUCIR_CADENA) Then
                'ES EL INDICADOR DE QUE YA LO HA PASADO ALGUIEN Y EL CARACTER ya NO ES NECESARIO
                If Resultado.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
                    ' Removes only the first character, which is the indicator, and leaves the
                    ' rest as is.
                    Resultado = Resultado.Substring(1, Resultado.Length - 1)
                Else
                    'NO HAY NADA QUE HACER. NO SE AÑADE NI VA A LA DB, YA TIENE EL INICO DE VALOR LITERAL
                End If
            Else
                'NO VA DE IDIOMAS, PERDODAMENTE SE GRABA EL VALOR PASADO EN EL IDIOMA
                Resultado = Textoclave.Replace(cUtilCaracteresEspeciales.INDICADOR_IDIOMA, String.Empty)

            End If

        Else
            Resultado = ValorSiNoExiste
        End If

        ' Only texts that start with the indicator and are not form fields are cached, so plain
        ' literals are never stored; new keys are also inserted into SYS_CADENA when
        ' pAniadirTextosNuevos is set.
        If Me.EsClave(TxtAUsarComoClave) Then
            If pAniadirTextosNuevos Then
                AddTextoInDB(TxtAUsarComoClave, Resultado)
            End If
            pItems.Add(TxtAUsarComoClave, Resultado)
        End If

        Return Resultado

    End Function


    Public Overridable Function SetTextoIdioma(ByVal Textoclave As String, ByVal NuevoValor As String, Optional ByVal GuardarEnBaseDeDatos As Boolean = False) As String
        Dim Clave As String = Textoclave.ToLower.Trim
        If Clave = cUtilCaracteresEspeciales.INDICADOR_IDIOMA Then
            Return String.Empty
        ElseIf cUtilCadena.IsNull(Clave) Then
            Return String.Empty
        End If
        ' Keys are stored with the indicator prefix, so "saludo" and the same key with the
        ' indicator both map to one entry.
        If Not Clave.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
            Clave = cUtilCaracteresEspeciales.INDICADOR_IDIOMA & Clave
        End If
        NuevoValor = NuevoValor.Trim
        If NuevoValor.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
            NuevoValor = NuevoValor.Replace(cUtilCaracteresEspeciales.INDICADOR_IDIOMA, String.Empty)
        End If

        'Si el clave idioma no está cargada, lo cargo.
        If pItems Is Nothing Then Me.CargarIdioma(ColumnaIdioma, Nothing)
        Dim SetValue As Boolean = False
        If pItems.Contains(Clave) Then
            'Si ya existe es una clave de idioma, miro que no esté cambiando el valor actual.
            SetValue = (pItems(Clave) = NuevoValor)
            pItems.Item(Clave) = NuevoValor

        Else
            'Si no existe lo añado.
            'LA DB TAMBIEN GRABA LOS NUEVOS VALORES*****************
            pItems.Add(Clave, NuevoValor)

        End If

        '2.DEBE GRABARSE EN BASE DE DATOS
        If GuardarEnBaseDeDatos And Not SetValue Then
            ' Updates an existing row or inserts a new one; CheckIfExistsInDB returns False on a
            ' query error, so an error leads to an insert attempt.
            If CheckIfExistsInDB(Clave) Then
                UpdateInDB(Clave, CStr(pItems(Clave)))
            Else
                AddTextoInDB(Clave, CStr(pItems(Clave)))
            End If
        End If

        Return NuevoValor
    End Function

    Public Function EsClave(ByVal Cadena As String) As Boolean
        ' Strings recognised as form fields are never keys, even when they start with the
        ' indicator.
        If cUtilCaracteresEspeciales.CorrespondeAUncampoformulario(Cadena) Then Return False

        Dim x As String = Cadena.Trim
        If x.IndexOf(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) = 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Returns True without writing for an empty or indicator-only key, False for a key without the
    ''' indicator prefix or on any error.
    ''' </summary>
    Protected Function AddTextoInDB(ByVal Clave As String, ByVal TextoEs As String) As Boolean
        Try

            Dim ColLang As String = String.Empty

            If cUtilCadena.IsNull(Clave) Or Clave.Trim = cUtilCaracteresEspeciales.INDICADOR_IDIOMA Then
                Return True
            End If

            If Not Clave.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
                Return False
            End If



            Dim cQr As cQueryGen = BaseDatos.NewQueryGenerator
            cQr.TipoOperacion = cQueryGen.eTipoOperacion.INSERT
            cQr.Table = "SYS_CADENA"
            'El nombre de la columna es el identificador del idioma predeterminado.
            cQr.Values.Add(New cQueryGen.cParam2Insert("PID", cUtilCadena.CadenaSQL(Clave, 255), cQueryGen.eTipoDato.Text_cadenas, "ID"))
            ' The text always goes to the default column, whatever language is active, and both
            ' values pass through CadenaSQL with a length of 255.
            cQr.Values.Add(New cQueryGen.cParam2Insert("PTX", cUtilCadena.CadenaSQL(TextoEs, 255), cQueryGen.eTipoDato.Text_cadenas, IdiomaXDefecto))
            cQr.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_SELECT
            cQr.DbgInfo = DbgInfo("AddTextoInDB", New Object() {Clave, TextoEs})
            cQr.Build_And_Execute_Insert()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


    Protected Function UpdateInDB(ByVal Clave As String, ByVal TextoEs As String) As Boolean
        Dim ColLang As String = String.Empty
        Try
            If cUtilCadena.IsNull(Clave) Or Clave.Trim = cUtilCaracteresEspeciales.INDICADOR_IDIOMA Then
                Return True
            End If
            If Not Clave.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
                Return False
            End If

            Dim cQr As cQueryGen = BaseDatos.NewQueryGenerator
            cQr.TipoOperacion = cQueryGen.eTipoOperacion.UPDATE
            cQr.Table = "SYS_CADENA"
            ' Unlike AddTextoInDB, this writes to the active ColumnaIdioma, not to IdiomaForzado
            ' or the default column.
            cQr.Values.Add(New cQueryGen.cParam2Insert("PTX", cUtilCadena.CadenaSQL(TextoEs, 255), cQueryGen.eTipoDato.Text_cadenas, ColumnaIdioma))
            Dim p As cQueryGen.cParam = cQr.CrearYAniadirParametro("PKEY", cUtilCadena.CadenaSQL(Clave, 255), cQueryGen.eTipoDato.Text_cadenas)
            cQr.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, p))
            cQr.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_SELECT
            cQr.DbgInfo = DbgInfo("UpdateInDB", New Object() {Clave, TextoEs})
            cQr.Build_And_Execute_Update()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Function CheckIfExistsInDB(ByVal Clave As String) As Boolean
        Dim ColLang As String = String.Empty
        Try

            If cUtilCadena.IsNull(Clave) Or Clave.Trim = cUtilCaracteresEspeciales.INDICADOR_IDIOMA Then
                Return False
            End If
            Dim cQr As cQueryGen = BaseDatos.NewQueryGenerator
            ' Selects the constant 1 with TOP 1, so only the existence of a row with this ID is
            ' tested.
            cQr.Columnas.Add(New cQueryGen.cExp(1))
            cQr.Top = 1
            cQr.Table = "SYS_CADENA"
            Dim P As cQueryGen.cParam = cQr.CrearYAniadirParametro("PKEY", Clave, cQueryGen.eTipoDato.Text_cadenas)
            cQr.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, P))
            cQr.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_SELECT
            cQr.DbgInfo = DbgInfo("CheckIfExistsInDB", Clave)
            Dim Sel As cSelect_ = cQr.Build_And_Execute_Select
            Return Not Sel.EOF

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the shared cache for every instance, not only this one; pClaveIdioma is kept, so the
    ''' next lookup reloads under the same key.
    ''' </summary>
    Public Sub ResetearTodosLosIdiomas()
        pIdiomas = Nothing
        pItems = Nothing
    End Sub

    Public Overridable Sub ForzarActualizacion(ByVal aColumnaIdioma As String)

        Try

            If String.IsNullOrEmpty(aColumnaIdioma) Then
                aColumnaIdioma = IdiomaXDefecto
            End If

            ' Dropping the shared entry and clearing the key makes CargarIdioma rebuild the key
            ' from the new column and read it again from the database.
            If pIdiomas IsNot Nothing AndAlso Not String.IsNullOrEmpty(pClaveIdioma) AndAlso pIdiomas.Contains(pClaveIdioma) Then
                pIdiomas.Remove(pClaveIdioma)
            End If

            pClaveIdioma = Nothing

            Me.CargarIdioma(aColumnaIdioma, Nothing)
        Catch Ex As Exception
            ' Errors are passed to TrataError instead of being thrown to the caller.
            TrataError(Ex, "ForzarActualizacion(" & aColumnaIdioma & ")", "", False)
        End Try
    End Sub

    Protected Sub LiberarDeMemoria_Idiomas_Expirados()

        If Not pIdiomas Is Nothing Then
            ' Keys are collected first and removed in a second pass because changing a Hashtable
            ' while enumerating its Keys makes the enumerator throw.
            Dim Lista As New System.Collections.ArrayList()
            For Each Str As String In pIdiomas.Keys()
                If CType(pIdiomas(Str), cHashtableYfecha).HaExpirado Then Lista.Add(Str)
            Next

            For Each Str As String In Lista
                If pIdiomas.Contains(Str) Then pIdiomas.Remove(Str)
            Next
        End If
    End Sub
End Class
