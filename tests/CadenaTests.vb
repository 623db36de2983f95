Imports System.Xml
Imports _Comunes
Imports _Apunte

''' <summary>
''' Reglas de cadenas en las que descansa el acceso a datos: literales SQL, búsquedas LIKE, nulos
''' y lectura de atributos XML con valor por defecto.
''' </summary>
Public Class CadenaTests

    <Fact>
    Public Sub SQL_DoblaComillasYRecortaAntesDeEscapar()
        ' The text is quoted and inner quotes doubled, and Nothing gives an empty literal. With
        ' False the text comes back as it is. With a length it is cut first, so "a'bc" cut to 2 is
        ' "a'", which becomes 'a'''.
        Assert.Equal("'O''Neil'", cUtilCadena.SQL("O'Neil"))
        Assert.Equal("O'Neil", cUtilCadena.SQL("O'Neil", False, -1))
        Assert.Equal("''", cUtilCadena.SQL(Nothing))
        Assert.Equal("'a'''", cUtilCadena.SQL("a'bc", True, 2))
    End Sub

    <Fact>
    Public Sub SQLLike_EscapaComodinesSegunLaBaseDeDatos()
        ' SQL Server puts wildcards in brackets, while PostgreSQL puts a backslash before %, _ and
        ' \. Both lower-case the text, and the SQL Server call also trims it.
        Assert.Equal("50[%][_]off[[]x]", cUtilCadena.NormalizarCadenaParaSQLLike(" 50%_Off[x] ", "sql server"))
        Assert.Equal("50\%\_off\\x", cUtilCadena.NormalizarCadenaParaSQLLike("50%_Off\x", "postgresql"))
        ' The LIKE text is normalised first and quoted last, so its apostrophe is doubled only
        ' once.
        Assert.Equal("'%o''neil%'", cUtilCadena.SQL("%" & cUtilCadena.NormalizarCadenaParaSQLLike("O'Neil", "sql server") & "%"))
    End Sub

    <Fact>
    Public Sub Nulos_SonNothingDBNullYTextoEnBlanco()
        Assert.True(cUtilCadena.IsNull(Nothing))
        Assert.True(cUtilCadena.IsNull(DBNull.Value))
        Assert.True(cUtilCadena.IsNull(cUtilCadena.strEmpty))
        ' Text that is only spaces counts as null, but "0" and 0 do not.
        Assert.True(cUtilCadena.IsNull("   "))
        Assert.True(cUtilCadena.IsNotNull("0"))
        Assert.True(cUtilCadena.IsNotNull(0))
    End Sub

    <Fact>
    Public Sub AtributoXML_DevuelveElDefectoSiFaltaONoSeEntiende()
        Dim Doc As New XmlDocument
        Doc.LoadXml("<campo id=""C1"" orden=""x"" ancho=""120"" visible=""1""/>")
        Dim Nodo As XmlNode = Doc.DocumentElement
        Assert.Equal("C1", cUtilXML.strAttribute(Nodo, "id", "def"))
        Assert.Equal("def", cUtilXML.strAttribute(Nodo, "titulo", "def"))
        Assert.Equal(120, cUtilXML.IntAttribute(Nodo, "ancho", 5))
        ' An attribute that is not a whole number ("x") gives the default, just as a missing one
        ' does; visible="1" reads as True.
        Assert.Equal(5, cUtilXML.IntAttribute(Nodo, "orden", 5))
        Assert.True(cUtilXML.BoolAttribute(Nodo, "visible", False))
        Assert.True(cUtilXML.BoolAttribute(Nodo, "falta", True))
    End Sub

    ''' <summary>
    ''' Numbers in [$%...%$] blocks are shown in the user's culture, also when written with an
    ''' exponent as Double.ToString writes it ("1E+15", "1E-05").
    ''' </summary>
    <Fact>
    Public Sub NumerosEnBloque_ConExponenteTambienSeFormatean()
        ' A session is opened only for the user's culture. A plain integer gets no decimals (N0),
        ' while the exponent forms get the culture's usual number of decimal digits.
        Dim BD As cbasedatos = AbrirBaseDeDatos()
        Try
            Dim Com As cComunArea = IniciarSesion(BD)
            Dim Decimales As String = "N" & Com.Cultura.NumberFormat.NumberDecimalDigits
            Assert.Equal("Total " & 1234L.ToString("N0", Com.Cultura) & " de " & 1.0E+15.ToString(Decimales, Com.Cultura) & " y " & 0.00001.ToString(Decimales, Com.Cultura),
                         cUtilCaracteresEspeciales.SustituirNumerosDentroDeCadena("Total [$%1234%$] de [$%1E+15%$] y [$%1E-05%$]", Com))
        Finally
            BD.Cerrar()
        End Try
    End Sub

End Class
