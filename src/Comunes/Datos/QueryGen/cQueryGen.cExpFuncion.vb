Namespace _Comunes

    Partial Public Class cQueryGen

        ''' <summary>
        ''' Función u operador con sus parámetros. Se crea con el nombre y los parámetros en
        ''' ParametrosDeFuncion, o con un parámetro y el alias, o con un Object() de parámetros y el
        ''' alias; con dos operandos (ISNULL, "+", "-", "*", "/", "&amp;") el segundo es parámetro.
        ''' Un texto es SQL (una columna, un literal), un cParam va como parámetro.
        ''' Los nombres propios se escriben para cada base de datos:
        ''' ISNULL (COALESCE), "&amp;" (concatenar), CASEWHEN (condición, entonces, si no), COUNT*,
        ''' GETDATE, FORMATOFECHA_ACTUAL, FORMATOFECHAHORA_ACTUAL y FORMATOFECHAHORASEGUNDOS_ACTUAL
        ''' (la fecha actual como yyyyMMdd, yyyyMMddHHmm y yyyyMMddHHmmss), ADD_SECOND(S) y ADD_HOUR
        ''' (cantidad, fecha), YEAR, DATALENGTH (bytes), INT_TO_CHAR, TO_MAXCHAR,
        ''' FCHAR_TO_NUMERIC (valor, precisión, escala), TRIM, SUBSTRING y TRANSLATEACCENTMARK
        ''' (quita acentos). Cualquier otro nombre se escribe como NOMBRE(parámetros).
        ''' </summary>
        Public Class cExpFuncion
            Inherits cExp
            Private ReadOnly pNombre As String
            Public ReadOnly Property ParametrosDeFuncion As New List(Of cExp)

            Public Sub New(ByVal Nombre As String, Optional ByVal Param1 As Object = Nothing, Optional ByVal Param2 As Object = Nothing)
                pNombre = Nombre
                If TypeOf Param1 Is Object() Then
                    For Each P As Object In DirectCast(Param1, Object())
                        pAdd(P)
                    Next
                    AliasAs = CStr(Param2)
                    Return
                End If
                If Param1 IsNot Nothing AndAlso Not Param1.Equals(String.Empty) Then pAdd(Param1)
                If Param2 Is Nothing Then Return
                Select Case Nombre.Trim.ToUpper
                    Case "ISNULL", "+", "-", "*", "/", "&" : pAdd(Param2)
                    Case Else : AliasAs = CStr(Param2)
                End Select
            End Sub

            Private Sub pAdd(ByVal P As Object)
                ParametrosDeFuncion.Add(If(_Obj2Exp(P), New cExpNull))
            End Sub

            Friend Overrides Function Build(ByVal Ctx As cContexto) As String
                Dim P As List(Of String) = ParametrosDeFuncion.ConvertAll(Function(E) E.Build(Ctx))
                Dim Lista As String = String.Join(", ", P)
                Dim D As eDialecto = Ctx.Dialecto
                Dim N As String = pNombre.Trim.ToUpper
                Select Case N
                    Case "ISNULL" : Return "COALESCE(" & Lista & ")"
                    Case "COUNT*" : Return "COUNT(*)"
                    Case "+", "-", "*", "/" : Return "(" & String.Join(" " & N & " ", P) & ")"
                    Case "&" : Return If(D = eDialecto.Oracle, "(" & String.Join(" || ", P) & ")", "CONCAT(" & Lista & ")")
                    Case "CASEWHEN" : Return "CASE WHEN " & P(0) & " THEN " & P(1) & " ELSE " & P(2) & " END"
                    Case "GETDATE" : Return pAhora(D)
                    Case "FORMATOFECHA_ACTUAL" : Return pAhoraConFormato(D, "yyyyMMdd", "YYYYMMDD")
                    Case "FORMATOFECHAHORA_ACTUAL" : Return pAhoraConFormato(D, "yyyyMMddHHmm", "YYYYMMDDHH24MI")
                    Case "FORMATOFECHAHORASEGUNDOS_ACTUAL" : Return pAhoraConFormato(D, "yyyyMMddHHmmss", "YYYYMMDDHH24MISS")
                    Case "ADD_SECOND", "ADD_SECONDS" : Return pSumar(D, "SECOND", 86400, P(0), P(1))
                    Case "ADD_HOUR" : Return pSumar(D, "HOUR", 24, P(0), P(1))
                    Case "YEAR" : Return If(D = eDialecto.SQLServer, "YEAR(" & Lista & ")", "EXTRACT(YEAR FROM " & Lista & ")")
                    Case "DATALENGTH"
                        Select Case D
                            Case eDialecto.PostgreSQL : Return "OCTET_LENGTH(" & Lista & ")"
                            Case eDialecto.Oracle : Return "DBMS_LOB.GETLENGTH(" & Lista & ")"
                            Case Else : Return "DATALENGTH(" & Lista & ")"
                        End Select
                    Case "INT_TO_CHAR" : Return If(D = eDialecto.Oracle, "TO_CHAR(" & Lista & ")", "CAST(" & Lista & " AS VARCHAR(20))")
                    Case "TO_MAXCHAR"
                        Select Case D
                            Case eDialecto.PostgreSQL : Return "CAST(" & Lista & " AS VARCHAR)"
                            Case eDialecto.Oracle : Return "TO_CHAR(" & Lista & ")"
                            Case Else : Return "CAST(" & Lista & " AS VARCHAR(MAX))"
                        End Select
                    Case "FCHAR_TO_NUMERIC"
                        Return "CAST(" & P(0) & " AS NUMERIC" & If(P.Count > 1, "(" & String.Join(", ", P.GetRange(1, P.Count - 1)) & ")", String.Empty) & ")"
                    Case "TRIM" : Return "LTRIM(RTRIM(" & Lista & "))"
                    Case "SUBSTRING" : Return If(D = eDialecto.Oracle, "SUBSTR(", "SUBSTRING(") & Lista & ")"
                    Case "TRANSLATEACCENTMARK"
                        Return "TRANSLATE(" & Lista & ", 'áéíóúàèìòùäëïöüâêîôûÁÉÍÓÚÀÈÌÒÙÄËÏÖÜÂÊÎÔÛ', 'aeiouaeiouaeiouaeiouAEIOUAEIOUAEIOUAEIOU')"
                    Case Else : Return pNombre & "(" & Lista & ")"
                End Select
            End Function

            Private Shared Function pAhora(ByVal D As eDialecto) As String
                Return If(D = eDialecto.Oracle, "SYSDATE", "CURRENT_TIMESTAMP")
            End Function

            ''' <summary>La fecha y hora actuales como texto (formato de SQL Server, y de PostgreSQL y Oracle).</summary>
            Private Shared Function pAhoraConFormato(ByVal D As eDialecto, ByVal FormatoSQLServer As String, ByVal FormatoToChar As String) As String
                If D = eDialecto.SQLServer Then Return "FORMAT(GETDATE(), '" & FormatoSQLServer & "')"
                Return "TO_CHAR(" & pAhora(D) & ", '" & FormatoToChar & "')"
            End Function

            ''' <summary>Fecha más Cantidad unidades (SECOND u HOUR; PorDia de ellas hacen un día).</summary>
            Private Shared Function pSumar(ByVal D As eDialecto, ByVal Unidad As String, ByVal PorDia As Integer, ByVal Cantidad As String, ByVal Fecha As String) As String
                Select Case D
                    Case eDialecto.PostgreSQL : Return "(" & Fecha & " + (" & Cantidad & ") * INTERVAL '1 " & Unidad & "')"
                    Case eDialecto.Oracle : Return "(" & Fecha & " + (" & Cantidad & ") / " & PorDia & ")"
                    Case Else : Return "DATEADD(" & Unidad & ", " & Cantidad & ", " & Fecha & ")"
                End Select
            End Function
        End Class

    End Class

End Namespace
