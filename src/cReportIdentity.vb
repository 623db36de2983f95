' Checks a caller's identity token and then reads and writes the report catalog rows that belong
' to that caller's contract. A caller first runs LoadIdentity or IdentidadValida. When validation
' succeeds, the token key goes into the shared MiCom area and the general data for the matching
' user is loaded there. The catalog methods then filter by MiCom.MiContratoId, so they depend on
' that identity step having run. Every catalog method returns Nothing or False on failure and
' passes the error text back through its ByRef message argument.
Imports _Comunes


Public Class cReportIdentity
    Inherits cClaseBaseConCCom

#Region "Propiedades"
    ''' <summary>
    ''' Stays Nothing until LoadIdentity builds it from pMySTRToken, and IdentidadValida uses that
    ''' to decide whether it must load first.
    ''' </summary>
    Protected pMyIdentityToken As cTokenParametros = Nothing
    ''' <summary>
    ''' Raw token string given to the constructor and parsed only when LoadIdentity runs.
    ''' </summary>
    Protected pMySTRToken As String = String.Empty
#End Region

#Region "Identidad"

    Public Sub New(aCom As cComunArea, aIdentity As String)
        MyBase.New(aCom)
        Me.pMySTRToken = aIdentity
    End Sub
    ''' <summary>
    ''' Builds a new token object on every call, so a repeated call parses the string again. A Load
    ''' failure returns False with the loader's message, and otherwise the result comes from
    ''' IdentidadValida.
    ''' </summary>
    Public Function LoadIdentity(ByRef MensajeError As String) As Boolean
        pMyIdentityToken = New cTokenParametros(Me.MiCom, Me.pMySTRToken)
        If (Me.pMyIdentityToken.Load(MensajeError) = False) Then Return False

        Return IdentidadValida(MensajeError)
    End Function

    Public Function IdentidadValida(ByRef MensajeError As String) As Boolean
        ' This recursion ends because LoadIdentity assigns pMyIdentityToken before it calls back
        ' here, so the second pass never takes this branch.
        If (Me.pMyIdentityToken Is Nothing) Then Return Me.LoadIdentity(MensajeError)
        ' Any token whose authentication type is not TokenParametros, or whose Contrato
        ' cUtilCadena.IsNull treats as empty, is rejected before Validar runs.
        If (Me.pMyIdentityToken.Autenticar <> cToken.TiposDeAutenticacion.TokenParametros Or cUtilCadena.IsNull(Me.pMyIdentityToken.Contrato)) Then
            MensajeError = "¬TOKENCONTROL Tipo de token no soportado"
            Return False
        End If
        If (Me.pMyIdentityToken.Validar(MensajeError) = False) Then Return False

        ' The key is written to the shared area before the user lookup, so it is already set when
        ' LoadXContrato runs and it stays set even if that lookup fails.
        MiCom.MiToken = Me.pMyIdentityToken.ClaveToken

        Dim miusuario As New cUsuario(Me.MiCom.BaseDatos)
        If (miusuario.LoadXContrato(Me.pMyIdentityToken.Contrato) = False) Then
            MensajeError = MiCom.GetWord("¬TOKENCONTROL Acceso no permitido")
            Return False
        Else
            ' The shared area is filled from the DNI of the user tied to the token's contract, and
            ' only then does the method report success.
            Me.MiCom.BuscarDatosGenerales_ConPersonalId_(miusuario.DNI)
            MiCom.Log("JasperReportIdentity:" & Me.pMyIdentityToken.ClaveToken, "TRAZA")
            Return True
        End If

    End Function
#End Region

#Region "JasperVisualize4Plan"
    ''' <summary>
    ''' Returns one item for each catalog row of the current contract, or an empty list when there
    ''' are none. Each column is kept as its ToString text. CONTRATO is selected but not copied into
    ''' the items.
    ''' </summary>
    Public Function JasperVisualize4Plan_reports(ByRef Mensaje As String) As List(Of JasperVisualize4Plan_ReportInfo)
        Try
            Mensaje = String.Empty

            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = "CATALOGJREPORT"
            Q.Columnas = cQueryGen._Str2ListOfColumns("ID,CONTRATO,NOMBRE,FNEW,FACT")
            ' This contract filter keeps each caller to the rows of the contract set by the
            ' identity step.
            Q.WhereCondition.Condiciones.Add( _
                New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero))))

            Dim aSel As cSelect_ = Q.Build_And_Execute_Select

            Dim aResultado As New List(Of JasperVisualize4Plan_ReportInfo)
            Dim nReg As Integer = 0
            Do While Not aSel.EOF
                Dim aItem As New JasperVisualize4Plan_ReportInfo
                aItem.id = aSel.Campo("ID").ToString
                aItem.name = aSel.Campo("NOMBRE").ToString
                aItem.fnew = aSel.Campo("FNEW").ToString
                aItem.fact = aSel.Campo("FACT").ToString
                aResultado.Add(aItem)
                nReg += 1

                aSel.MoveNext()
            Loop


            Return aResultado
        Catch ex As Exception
            TrataError(ex, "JasperVisualize4Plan_reports")
            Mensaje = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs both the id and the current contract to match, so an id that belongs to another
    ''' contract gives the same "does not exist" result as a missing one. Only the first matching
    ''' row is read, and its DATOS column becomes content.
    ''' </summary>
    Public Function JasperVisualize4Plan_report(aId As Integer, ByRef Mensaje As String) As JasperVisualize4Plan_Report
        Try

            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = "CATALOGJREPORT"
            Q.Columnas = cQueryGen._Str2ListOfColumns("ID,CONTRATO,NOMBRE,FNEW,FACT,DATOS")
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("ID", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PI", aId, cQueryGen.eTipoDato.Entero))))
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero))))

            Dim aSel As cSelect_ = Q.Build_And_Execute_Select

            Dim aResultado As New List(Of JasperVisualize4Plan_ReportInfo)
            If (aSel.EOF) Then
                Mensaje = "¬Error: El informe no existe"
                Return Nothing
            End If


            Dim aItem As New JasperVisualize4Plan_Report
            aItem.id = aSel.Campo("ID").ToString
            aItem.name = aSel.Campo("NOMBRE").ToString
            aItem.fnew = aSel.Campo("FNEW").ToString
            aItem.fact = aSel.Campo("FACT").ToString
            aItem.content = aSel.Campo("DATOS").ToString

            Return aItem

        Catch ex As Exception
            TrataError(ex, "JasperVisualize4Plan_report")
            Mensaje = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a row for the current contract and returns the generated ID column value, or Nothing
    ''' on error.
    ''' </summary>
    Public Function JasperVisualize4Plan_newreport(aNombre As String, aData As String, ByRef Mensaje As String) As String
        Try
            Dim Q As cQueryGen = NewQueryGen()

            Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            Q.Table = "CATALOGJREPORT"
            Q.Values.Add(New cQueryGen.cParam2Insert("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero, "CONTRATO"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PN", aNombre, cQueryGen.eTipoDato.Texto, "NOMBRE"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PD", aData, cQueryGen.eTipoDato.TextoLargo, "DATOS"))
            ' FNEW and FACT both get the same current-time expression, so a new row starts with
            ' matching creation and last-change stamps.
            Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FNEW"))
            Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FACT"))

            Return Q.Build_And_Execute_Insert_And_GetId("ID")

        Catch ex As Exception
            TrataError(ex, "JasperVisualize4Plan_newreport")
            Mensaje = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Changes only NOMBRE, DATOS and FACT, so FNEW keeps its creation value. A True result means
    ''' no exception was raised. It does not show that a row matched the id and contract.
    ''' </summary>
    Public Function JasperVisualize4Plan_updreport(aId As Integer, aNombre As String, aData As String, ByRef Mensaje As String) As Boolean
        Try
            Dim Q As cQueryGen = NewQueryGen()

            Q.TipoOperacion = cQueryGen.eTipoOperacion.Modify
            Q.Table = "CATALOGJREPORT"
            Q.Values.Add(New cQueryGen.cParam2Insert("PN", aNombre, cQueryGen.eTipoDato.Texto, "NOMBRE"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PD", aData, cQueryGen.eTipoDato.TextoLargo, "DATOS"))
            Q.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FACT"))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("ID", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PI", aId, cQueryGen.eTipoDato.Entero))))
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero))))
            Q.Build_And_Execute_Update()


            Return True
        Catch ex As Exception
            TrataError(ex, "JasperVisualize4Plan_updreport")
            Mensaje = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only when both id and contract match. As with the update, True only means the
    ''' statement ran without an exception.
    ''' </summary>
    Public Function JasperVisualize4Plan_remreport(aId As Integer, ByRef Mensaje As String) As Boolean
        Try
            Dim Q As cQueryGen = Me.NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete
            Q.Table = "CATALOGJREPORT"
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("ID", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PI", aId, cQueryGen.eTipoDato.Entero))))
            Q.WhereCondition.Condiciones.Add(
                New cQueryGen.cCond("CONTRATO", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PC", MiCom.MiContratoId, cQueryGen.eTipoDato.Entero))))
            Q.Build_And_Execute_Delete()

            Return True
        Catch ex As Exception
            TrataError(ex, "JasperVisualize4Plan_remreport")
            Mensaje = ex.Message
            Return False


        End Try
    End Function

#End Region


End Class

''' <summary>
''' A catalog entry without its content. Each field defaults to an empty string and is filled from
''' the column text.
''' </summary>
Public Class JasperVisualize4Plan_ReportInfo
    Public id As String = String.Empty
    Public name As String = String.Empty
    Public fnew As String = String.Empty
    Public fact As String = String.Empty

End Class
''' <summary>
''' Adds the DATOS text, which the single-report read fills and the list read leaves out.
''' </summary>
Public Class JasperVisualize4Plan_Report
    Inherits JasperVisualize4Plan_ReportInfo
    Public content As String = String.Empty

End Class
