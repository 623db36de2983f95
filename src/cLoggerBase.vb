' Writes, updates, searches and purges rows of the SYS_CONTROLERRORES table using query generators
' from a cbasedatos object. The area-based Log overload fills in the DNI, user name and PC from
' cComunArea and passes them to the column-level overload. That overload inserts a row and returns
' its generated ID when no id is given, or updates the row with that ID otherwise, so a caller can
' pass the returned id back to overwrite the same entry. BorrarLogsAntiguos is gated by
' FechaBorrarLogsDB, which each passing check moves one hour ahead. The shared BuscarLogs queries
' the caller's area database, not the instance's.
Imports _Comunes
Imports System.Web.HttpContext


<Serializable()>
Public Class cLoggerBD 
	Inherits cLoggerBase
	
	
	Protected BD As cbasedatos = Nothing
	
	''' <summary>
	''' Retention in days that BorrarLogsAntiguos uses when it is called with 0; a value of zero or
	''' less deletes nothing.
	''' </summary>
	Public Days As Integer = 0
	Protected CrearTablaSiNoExiste As Boolean = True
	
	<NonSerialized>
	Private Shared pUltimoBorradoBD As DateTime


	''' <summary>
	''' The instance's Log, BorrarLog and purge queries all run against this database object.
	''' </summary>
	Public Sub New(ByRef aBD As cbasedatos)
		BD = aBD
	End Sub
	
	
	Public Overloads Overrides Function Log(ByVal Texto As String, _
			ByVal Tipo As String, ByVal aCom As cComunArea, ByVal aIdLog As String, Optional ByVal DNI As String = "", Optional ByVal NbUsuario As String = "") As String
	
		' An empty DNI or user name falls back to the area's own values; the string DNI is then
		' passed to the Integer parameter of the other overload.
		Return Log(Texto, Tipo, IIf(cUtilCadena.IsNull(DNI), aCom.MiDNI, DNI), IIf(cUtilCadena.IsNull(NbUsuario), aCom.MiNombre, NbUsuario), aCom.LogNbPc, aIdLog)
	End Function
	
	
	Public Overloads Overrides Function Log(ByVal Texto As String, _
			ByVal Tipo As String, _
			Optional ByVal Dni As Integer = 0, _
			Optional ByVal NbUsuario As String = "", _
			Optional ByVal NbPc As String = "", _
			Optional ByVal IdLog As String = _
			"") As String
		' Uses the LOG query generator, while deletions use NewQueryGenerator.
		Dim Io As cQueryGen = BD.NewQueryGeneratorLOG
		Io.Table = "SYS_CONTROLERRORES"
		' CadenaSQL cuts each text to its column width: 50 for the type, 255 for PC and user, and
		' 8000 for the description.
		Io.Values.Add(New cQueryGen.cParam2Insert("PTIPO", cUtilCadena.CadenaSQL(Tipo, 50), cQueryGen.eTipoDato.Memo, "TIPO"))
		Io.Values.Add(New cQueryGen.cParam2Insert("PDNI", Dni, cQueryGen.eTipoDato.Numeric, "DNI"))
		Io.Values.Add(New cQueryGen.cParam2Insert("PNBPC", cUtilCadena.CadenaSQL(NbPc, 255), cQueryGen.eTipoDato.Memo, "NBPC"))
		Io.Values.Add(New cQueryGen.cParam2Insert("PNBUS", cUtilCadena.CadenaSQL(NbUsuario, 255), cQueryGen.eTipoDato.Memo, "NBUSUARIO"))
		Io.Values.Add(New cQueryGen.cParam2Insert("PTXT", cUtilCadena.CadenaSQL(Texto, 8000), cQueryGen.eTipoDato.Memo, "DESCRIPCION"))
		
		If cUtilCadena.IsNull(IdLog) Then
			'INSERTAR
			       
			Io.TipoOperacion = cQueryGen.eTipoOperacion.Insertar
			' The timestamp is set only on insert and comes from a database function, so updates
			' keep the row's original time.
			Io.Values.Add(New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpFuncion("FORMATOFECHAHORA_ACTUAL"), "FECHAHORA"))
                    
			Io.DbgTipo = CDebugItem.eTipoCodigo.FrameWork
			Io.DbgInfo = "cLoggerBD|Log"
			
			IdLog = Io.Build_And_Execute_Insert_And_GetId("ID")
			Return IdLog
		Else
			'Actualizar
			Io.TipoOperacion = cQueryGen.eTipoOperacion.Actualizar
			                
			' CLng throws on a non-numeric id, so only a number reaches this SQL literal; for
			' example, "42" gives ID=42.
			Io.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & CLng(IdLog).ToString()))
			Io.DbgTipo = CDebugItem.eTipoCodigo.FrameWork
			Io.DbgInfo = "cLoggerBD|Log"
			          
			Io.Build_And_Execute_Update()
			Return IdLog
		End If

	End Function
	
	Public Function BorrarLog(aId As String) As Boolean
		Try
			' An empty id counts as nothing to delete and reports success.
			If cUtilCadena.IsNull(aId) Then Return True
			Dim Io As cQueryGen = BD.NewQueryGenerator
			Io.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
			Io.Table = "SYS_CONTROLERRORES"
			Io.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("ID=" & CLng(aId).ToString()))
			Io.DbgTipo = CDebugItem.eTipoCodigo.FrameWork
			Io.DbgInfo = "cLogger|BorrarLog(" & aId & ")"
			Io.Build_And_Execute_Delete()
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
	
	Protected Function pCrearColumnaTipoSiNoExiste() As Boolean
		Try
			' Adds the TIPO column with the same 50-character width Log truncates to; any error,
			' such as the column already existing, gives False.
			BD.EjecutarComando("ALTER TABLE SYS_CONTROLERRORES ADD TIPO VARCHAR(50) ")
			Return True
		Catch ex As Exception
			
		End Try
		Return False
	End Function
	
	Public Overrides Function BorrarLogsAntiguos(Optional ByVal numDays As Integer = 0) As Boolean
		Try
			'--Si no llega configurado o si es llamada desde afuera, obtenemos el número de días de config.
			If Not (pComprobar_Si_Toca_BorrarLogsAntiguos()) Then Return True
        	
			If numDays = 0 Then numDays = Days
        
			If numDays > 0 Then
				Dim Hoy As DateTime = BD.Now
				' With numDays = 7, the cutoff is seven days before the database clock.
				Dim Hace As New cALVAVEXFecha(Hoy.AddDays(0 - numDays))
				Dim Io As cQueryGen = BD.NewQueryGenerator
				Io.TipoOperacion = cQueryGen.eTipoOperacion.Borrar
				Io.Table = "SYS_CONTROLERRORES"
				' Fixed-width yyyyMMddHHmm strings sort in time order, so this string comparison
				' cuts at minute precision.
				Io.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("FECHAHORA < '" & Hace.ToString("yyyyMMddHHmm") & "'"))
				Io.DbgInfo = "cLogger|BorrarLogsAntiguos(DAYS=" & numDays.ToString & ")"
				Io.DbgTipo = CDebugItem.eTipoCodigo.FrameWork
				Io.Build_And_Execute_Delete()
			End If
			Return True
		Catch ex As Exception
		End Try
		Return False
       	
	End Function

	
	Protected Function pComprobar_Si_Toca_BorrarLogsAntiguos() As Boolean
		' The gate uses the local clock, while the cutoff uses BD.Now.
		If (FechaBorrarLogsDB <= DateTime.Now) Then
			FechaBorrarLogsDB = DateTime.Now.AddHours(1)
			Return True
		End If
		Return False
	End Function
	
	Public Shared Function BuscarLogs(ByVal aCom As cComunArea, ByVal Texto As String, ByVal Desde As cALVAVEXFecha, ByVal Hasta As cALVAVEXFecha) As cSelect_
		Try
			Dim Io As cQueryGen = aCom.BaseDatos.NewQueryGenerator
			Io.Table = "SYS_CONTROLERRORES"
			Io.Top = 1001
			Io.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AndCond
			If cUtilCadena.IsNotNull(Texto) Then
				' For example, " Error de red " becomes "%error%de%red%", which matches those
				' words in order with anything between them.
				Dim Lk As String = "%" & Texto.Trim.ToLower.Replace(" ", "%") & "%"
				Dim PLK As cQueryGen.cParam = Io.AddParam("PLK", Lk, cQueryGen.eTipoDato.Memo)
				Dim BusLk As New cQueryGen.cBooleanExp
				BusLk.Booleancond = cQueryGen.eBooleanCond.OrCond
				' Both columns are lowered to match the lowered pattern, so the search ignores
				' case.
				BusLk.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "NBUSUARIO"), cQueryGen.eTipoCond.Like, PLK))
				BusLk.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpFuncion("LOWER", "DESCRIPCION"), cQueryGen.eTipoCond.Like, PLK))
				Io.WhereCondition.Condiciones.Add(BusLk)
			End If
			
                
			' Both bounds are inclusive and use the same format string as the stored timestamps.
			If Not cALVAVEXFechaBase.IsNothingOrNull(Desde) Then
				Dim P As cQueryGen.cParam = Io.AddParam("PD", Desde.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Memo)
				Io.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHAHORA", cQueryGen.eTipoCond.MayorOIgual, P))
			End If
                
			If Not cALVAVEXFechaBase.IsNothingOrNull(Hasta) Then
				Dim P As cQueryGen.cParam = Io.AddParam("PH", Hasta.ToString("yyyyMMddHHmm"), cQueryGen.eTipoDato.Memo)
				Io.WhereCondition.Condiciones.Add(New cQueryGen.cCond("FECHAHORA", cQueryGen.eTipoCond.MenorOIgual, P))
			End If
			Io.DbgInfo = "cLogger|BuscarLogs"
			Io.DbgTipo = CDebugItem.eTipoCodigo.CapaBD
			Return Io.Build_And_Execute_Select()
		Catch ex As Exception
			' Errors are passed to TrataErrorSTATIC, and the caller receives Nothing.
			cClaseBase.TrataErrorSTATIC(ex, aCom, "BuscarLogs", False)
			Return Nothing
		End Try


	End Function
	
	  
End Class

<Serializable()>
Public Class FalsoEnumLugardeAcceso
	''' <summary>
	''' The string constants act as enum values for the place of access.
	''' </summary>
	Public Const SinDefinir As String = "Sin Definir"
	Public Const ElPlanWeb As String = "El Plan Web"
	
End Class
