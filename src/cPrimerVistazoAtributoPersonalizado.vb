' Extends cPrimerVistazoAtributo with two SQL texts: TSQL and TSQL4Count. LoadXRow reads both from
' a database row, and it must run before NumeroElementosNodo, which uses them. To count items,
' NumeroElementosNodo first runs the variable-substituted count query and reads its first column.
' If that query is empty or returns no rows, it runs TSQL and counts the rows returned. Errors are
' passed to TrataError and give -1.
Option Strict Off
Option Explicit On

Imports _Comunes

<Serializable()> Public Class cPrimerVistazoAtributoPersonalizado
	Inherits cPrimerVistazoAtributo
	
    Public TSQL As String = String.Empty
    Public TSQL4Count As String = String.Empty

    Public Sub New(ByRef Com As cComunArea, ByVal aPrimerVistazo As _Apunte.cPrimerVistazo)
        MyBase.New(Com, aPrimerVistazo)
		
	End Sub

    ''' <summary>
    ''' The base part is copied through the parent copy constructor, and then both query texts are
    ''' copied.
    ''' </summary>
    Public Sub New(ByVal Copia As cPrimerVistazoAtributoPersonalizado)
        MyBase.New(DirectCast(Copia, cPrimerVistazoAtributo))
        Me.TSQL = Copia.TSQL
        Me.TSQL4Count = Copia.TSQL4Count
    End Sub

    Public Overrides Function LoadXRow(ByVal sel As _Comunes.cSelect_) As Boolean
		
		' If reading either field throws, the error is passed to TrataError and False is returned.
		' TSQL may already hold the new value by then.
		Try
            Me.TSQL = sel.CampoSiExiste("TSQL", Nothing).ToString()
            Me.TSQL4Count = sel.CampoSiExiste("TSQL4Count", Nothing).ToString()
            Return True
		Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False
		End Try
		
	End Function

    Public Overrides Function NumeroElementosNodo() As Integer
		Dim Sel As cSelect_ = Nothing
        Dim SQL As String = String.Empty

		Try
			' -1 is the value returned if an exception occurs.
			NumeroElementosNodo = -1
            If Not cUtilCadena.IsNull(Me.TSQL4Count) Then
                SQL = cUtilSustituirVariables.SustituirVariables(MiCom, Me.TSQL4Count, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
                Sel = New _Comunes.cSelect_(BaseDatos, SQL)

                If Not Sel.EOF Then
                    ' The first column of the first row gives the count. If that column is
                    ' missing, the result is -1.
                    NumeroElementosNodo = CInt(Sel.CampoNumSiExiste(0, -1))
                    Sel.Close()
                    Return NumeroElementosNodo
                End If
                ' If the count query returns no rows, control falls through to the full query.
                Sel.Close()
                Sel = Nothing
            End If


            SQL = cUtilSustituirVariables.SustituirVariables(MiCom, Me.TSQL, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SinAniadirComillas, True, True, True, 0)
            Sel = New _Comunes.cSelect_(BaseDatos, SQL)
            ' Here the count is the number of rows TSQL returns, so the whole result set is
            ' fetched.
            NumeroElementosNodo = Sel.Count
            Sel.Close()
			Return NumeroElementosNodo
			
		Catch ex As Exception
            ' Closes the open reader before the error is reported.
            If Sel IsNot Nothing Then Sel.Close()
            TrataError(ex, "NumeroElementosNodo", "", False)
            Return -1
        End Try

    End Function

    Public Overrides Function CargarAgrupacionesSegunNodo() As Boolean
        ' No grouping needs loading for this attribute, so the method always returns True.
        Return True
    End Function
	
End Class
