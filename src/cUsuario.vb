''' <summary>
''' Loads one user's DNI, alias, password and password-change data from the USUARIO table, looking
''' it up by DNI, by contract or by alias. Each lookup builds a query on BaseDatos, passes the
''' resulting cursor to LoadXRow and closes it. Every failure is sent to TrataError and returns
''' False. CambiarPassword is derived from the loaded flag or from comparing the expiry date with
''' the database clock.
''' </summary>
<System.Serializable()> _
Public Class cUsuario
    Inherits cClaseBaseConBd

    Public DNI As String = String.Empty
    Public UserAlias As String = String.Empty
    Public Password As String = String.Empty
    Protected pCambiarPassword As Boolean = False
    Protected pFechaCaducidadPassword As New _Comunes.cALVAVEXFecha()

    Public Sub New(ByVal BD As _Comunes.cbasedatos)
        MyBase.New(BD)
    End Sub

    Public Function LoadXDNI(ByVal aDNI As String) As Boolean
        Dim Sel As _Comunes.cSelect_
        Try
            ' CInt makes the DNI numeric. A non-numeric value throws, which is caught and returns
            ' False.
            Sel = Me.BaseDatos.Select_AllColumnsXId("USUARIO", -1, "DNI", CInt(aDNI), _Comunes.cQueryGen.eTipoDato.NumInt, -1, _Comunes.CDebugItem.eTipoCodigo.DB, DbgInfo("LoadXDNI", aDNI))
            Dim Resultado As Boolean = LoadXRow(Sel)
            Sel.Close()
            Return Resultado
        Catch ex As Exception
            TrataError(ex, "LoadXDNI")
            Return False
        End Try
    End Function

    Public Function LoadXContrato(ByVal aContrato As String) As Boolean
        'mejor despues hacerse los queryes 
        Try
            Dim cmd As _Comunes.cQueryGen
            cmd = Me.BaseDatos.NewQueryGenerator()
            cmd.Columnas.Add(New _Comunes.cQueryGen.cExpCol("DNI"))
            cmd.Table = "CONTRATO"
            cmd.AddParam(New _Comunes.cQueryGen.cParam("PCONT", aContrato, _Comunes.cQueryGen.eTipoDato.Texto))
            ' The inner query selects the DNI of the CONTRATO row whose ID equals the contract.
            cmd.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("ID"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(cmd.BuscaParam("PCONT"))))

            Dim cmdPri As _Comunes.cQueryGen
            cmdPri = Me.BaseDatos.NewQueryGenerator()
            cmdPri.Table = "USUARIO"
            ' The outer query loads the users whose DNI appears in that subselect. PCONT is also
            ' registered on this outer query, which is the one that gets executed.
            cmdPri.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("DNI"), _Comunes.cQueryGen.eTipoCond.IN, New _Comunes.cQueryGen.cExpSubselect(cmd)))
            cmdPri.AddParam(New _Comunes.cQueryGen.cParam("PCONT", aContrato, _Comunes.cQueryGen.eTipoDato.Texto))
            cmdPri.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.DB
            cmdPri.DbgInfo = DbgInfo("LoadXContrato", aContrato)


            Dim Sel As _Comunes.cSelect_
            Sel = cmdPri.Build_And_Execute_Select()
            ' Only the row the cursor is on is loaded, so if several users match the contract,
            ' only the first is read.
            Dim Resultado As Boolean = LoadXRow(Sel)
            Sel.Close()
            Return Resultado
        Catch ex As Exception
            TrataError(ex, "LoadXContrato")
            Return False
        End Try
    End Function
    Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
        Try
            ' With no cursor or no row, False is returned and all fields keep their previous
            ' values.
            If Sel Is Nothing Then Return False
            If Sel.EOF Then Return False
            DNI = Sel.Campo("Dni").ToString
            UserAlias = Sel.Campo("Alias").ToString
            Password = Sel.Campo("Password").ToString

            ' These optional columns are read only if present, with False and an empty string as
            ' defaults.
            pCambiarPassword = Sel.CampoBoolSiExiste("CambiarPassword", False, False)
            Dim FechaCadena As String = Sel.CampoSiExiste("CaducidadPassword", String.Empty).ToString()
            If _Comunes.cUtilCadena.IsNotNull(FechaCadena) Then
                ' The expiry is parsed as dd/MM/yyyy. An empty value leaves any earlier expiry in
                ' place, so reloading a reused object can keep a stale date.
                pFechaCaducidadPassword = New _Comunes.cALVAVEXFecha(FechaCadena, "dd/MM/yyyy")
            End If

            Return True
        Catch ex As Exception
            MyBase.TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

    Public Function LoadXAlias(ByVal aAlias As String) As Boolean
        Try
            Dim Cmd As _Comunes.cQueryGen
            Cmd = Me.BaseDatos.NewQueryGenerator()
            Cmd.Table = "USUARIO"
            ' Lowercasing and trimming the parameter, compared with LOWER(ALIAS), makes the match
            ' case-insensitive. The stored alias is not trimmed, so stored surrounding spaces
            ' prevent a match.
            Cmd.AddParam(New _Comunes.cQueryGen.cParam("PALIAS", aAlias.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.Texto))
            Cmd.WhereCondition.Condiciones.Add( _
            New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpFuncion("LOWER", "ALIAS"), _
            _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(Cmd.BuscaParam("PALIAS"))))
            Cmd.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.DB
            Cmd.DbgInfo = DbgInfo("LoadXAlias", aAlias)

            Dim Sel As _Comunes.cSelect_
            Sel = Cmd.Build_And_Execute_Select()

            Dim Resultado As Boolean = LoadXRow(Sel)

            Sel.Close()
            Return Resultado
        Catch ex As Exception
            MyBase.TrataError(ex, "LoadXAlias")
            Return False
        End Try
    End Function

    Public ReadOnly Property CambiarPassword() As Boolean
        Get
            If Me.pCambiarPassword Then
                Return True
            End If
            If Not pFechaCaducidadPassword Is Nothing AndAlso Not pFechaCaducidadPassword.IsNothing Then
                ' The expiry is compared with the database's clock, not the local one. The result
                ' is stored in pCambiarPassword, so once it is True it stays True for this object.
                pCambiarPassword = (pFechaCaducidadPassword.Fecha < Me.BaseDatos.Now)
                Return pCambiarPassword
            End If


        End Get
    End Property

End Class
