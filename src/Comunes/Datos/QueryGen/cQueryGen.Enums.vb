Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Tipo del valor de un parámetro. Cada grupo de nombres es un mismo tipo: 1 es entero y 3
        ''' es texto, como lo escriben los llamadores que dan el número (CType(3, eTipoDato)).
        ''' Un texto numérico en un parámetro de tipo Entero o Numerico se envía como número.
        ''' </summary>
        Public Enum eTipoDato
            Null = 0

            Entero = 1
            Numerico_Entero = 1
            NumericoEntero = 1
            nu_Numero_Entero = 1
            cInteger = 1
            Int = 1
            [Integer] = 1
            _Integer = 1
            Int32 = 1
            NumInt = 1
            tpInt = 1
            CampoEntero = 1
            Entero_largo = 1
            EntreroLargo = 1
            SOLVETRABase_Integer = 1
            id = 1
            KOYTE = 1
            CIBFECHAHORA = 1
            Texto_SinComillas = 1

            Numerico = 2
            Numero = 2
            Num = 2
            Numeric = 2
            dtNumber = 2
            [Double] = 2
            Dbl = 2
            decimales = 2

            Texto = 3
            Text = 3
            Str = 3
            [String] = 3
            Txt = 3
            Cadena = 3
            Caracter = 3
            Caracteres = 3
            CHARACTER = 3
            Alfanumerico = 3
            Str255 = 3
            szCadena = 3
            _Varchar = 3
            VarChar = 3
            Nvarchar = 3
            Text_cadenas = 3
            nu_Texto_Corto = 3
            Cadena_de_longitud_variable_Unicode = 3
            CampoTexto = 3
            TextNoUnicode = 3
            Texto_ANSI = 3
            dtString = 3
            TList = 3

            Fecha = 4

            Memo = 5
            _Memo = 5
            TextoLargo = 5
            TextoMultilinea = 5
            szLargeCadena = 5
            CLOB = 5
            MemoXML = 5
            Xml = 5
            TextoSQL = 5

            Logico = 6

            ''' <summary>El valor es una expresión SQL (cParam2Insert_Expr), no un parámetro.</summary>
            Expr = 7
        End Enum

        ''' <summary>
        ''' Comparación de una condición. Igual (1), Distinto, Like, los de orden, EsNulo y EsNoNulo,
        ''' In y NotIn (lista o subselect), y ceExpresion: Operador1 es ya la condición completa, o
        ''' se compara por igualdad si hay Operador2. Igual y Distinto sin Operador2 (o con
        ''' cExpNull) son IS NULL e IS NOT NULL.
        ''' </summary>
        Public Enum eTipoCond
            Igual = 1
            Equal = 1
            [Equals] = 1
            EqualTo = 1
            EQ = 1
            IqualThan = 1
            IgualQue = 1
            Iguala = 1
            EsIgualA = 1
            cIgual = 1
            eIgual = 1
            fgIgual = 1
            _Igual = 1
            SOLVETRABase_Igual = 1

            Distinto = 2
            Diferente = 2
            NotEqual = 2
            EsDiferenteA = 2

            [Like] = 3
            LikeString = 3
            Como = 3
            EsParecidoA = 3
            Tercio = 3

            Mayor = 4
            MayorOIgual = 5
            MayorIgual = 5
            MenorQue = 6
            MENOR = 6
            MenorOIgual = 7
            MenorIgual = 7

            EsNulo = 8
            IsNull = 8
            IsNullCond = 8
            EsNull = 8
            Nulo = 8
            IsNothing = 8
            EsNoNulo = 9

            [In] = 10
            IN_LIST = 10
            En = 10
            enIn = 10
            EnLista = 10
            Esta = 10
            EstaEn = 10
            EnSubselect = 10
            _EnSQL = 10
            VariosIN = 10
            Contains_Strings_In = 10
            NotIn = 11
            NoEn = 11
            NoEnSubselect = 11

            ceExpresion = 12
        End Enum

        ''' <summary>
        ''' Sentencia que construye la consulta. Update es el 3 (CType(3, eTipoOperacion)).
        ''' InsertSelect inserta el resultado de un subselect.
        ''' </summary>
        Public Enum eTipoOperacion
            Seleccion = 1
            [Select] = 1
            Selects = 1
            tSelect = 1
            SOLVETRABase_select = 1
            ObtenerDatos = 1

            Insert = 2
            Insertar = 2
            Insercion = 2
            InsertInto = 2
            InsertValues = 2
            NuevoInsert = 2
            AnadirRegistro = 2
            SqlInsert = 2
            tInsert = 2
            eInsert = 2
            _Insert = 2
            Insert_ = 2
            qCValues = 2

            Update = 3
            Actualizar = 3
            Modificar = 3
            Modify = 3
            NuevoUpdate = 3
            UpdateSet = 3
            UpdateUpdate = 3
            SqlUpdate = 3
            tUpdate = 3
            eUpdate = 3
            Update_ = 3
            qCUpdate = 3
            SOLVETRABase_Update = 3

            Delete = 4
            Borrar = 4
            Borrado = 4
            BorrarEnTabla = 4
            Eliminacion = 4
            DeleteFrom = 4
            SqlDelete = 4
            tDelete = 4
            uDelete = 4
            _Delete = 4
            Delete_ = 4

            InsertSelect = 5
        End Enum

        Public Enum eTipoJoin
            Inner = 0
            InnerJoin = 0
            Inner_Join = 0
            cInnerJoin = 0
            inner_join_con_antes = 0

            Left = 1
            LeftJoin = 1
            ' Internal keeps the rows without a match (an optional part: the rule versions read the
            ' in-use flags and the phase of an answer through it, with ISNULL and CASEWHEN for the
            ' missing ones).
            Internal = 1
            LEFT_JOIN = 1
            LeftOuter = 1
            LeftOuterJoin = 1
            cLeftOuter = 1
            tJLeft = 1
            SOLVETRABase_JoinLeft = 1
            _IzquierdaOmitiendoDuplicados = 1

            Right = 2
            SOLVETRABase_Joinright = 2

            Full_Join = 3
        End Enum

        ''' <summary>
        ''' Cómo se unen las condiciones de un cBooleanExp. bpNot niega el conjunto de sus
        ''' condiciones unidas con AND.
        ''' </summary>
        Public Enum eBooleanCond
            [And] = 0
            AND_ = 0
            _AND = 0
            AndC = 0
            AndCond = 0
            and_cond = 0
            AndConj = 0
            andd = 0
            cAnd = 0
            eAnd = 0
            bpAnd = 0
            IsAnd = 0
            OPAnd = 0
            LogicalAnd = 0
            Y = 0
            AllCondOp = 0
            AmbosIguales = 0
            IgualQueAND = 0
            IgL = 0
            ONE = 0
            SOLVETRABase_And = 0

            [Or] = 1
            OR_ = 1
            _Or = 1
            OrC = 1
            OrCond = 1
            or_cond = 1
            OrR = 1
            OPOr = 1
            bpOr = 1
            O = 1

            ' 3, not 2: cToken.SetUsoToken sets Booleancond = 2 and means its conditions joined with AND.
            bpNot = 3
        End Enum

        Public Enum eTipoOrderBy
            Ascending = 0
            asc = 0
            Descendente = 1
            DESC = 1
        End Enum

        ''' <summary>SQL que se escribe: PostgreSQL está en lugar de SQL Server donde no hay SQL común.</summary>
        Friend Enum eDialecto
            SQLServer
            PostgreSQL
            Oracle
        End Enum

    End Class

End Namespace
