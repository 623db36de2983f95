Imports _Comunes

''' <summary>
''' The data layer against the local PostgreSQL: generated SQL with parameters, transactions and
''' stored procedures with named parameters. Every test works inside a transaction it rolls back.
''' </summary>
Public Class DatosTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test opens its own connection here, and
    ''' Dispose closes it.
    ''' </summary>
    Private ReadOnly BD As cbasedatos = AbrirBaseDeDatos()

    Public Sub Dispose() Implements IDisposable.Dispose
        BD.Cerrar()
    End Sub

    <Fact>
    Public Sub InsertSelectYUpdateGeneradosConParametros()
        BD.BeginTransaction()
        ' The apostrophe in "o'brien" must pass through the generated INSERT as a parameter value
        ' and come back unchanged at the later read.
        Dim Id As String = pInsertarHistorial(BD, 7, "o'brien")
        Assert.True(CInt(Id) > 0)

        Dim Q As cQueryGen = BD.NewQueryGenerator
        Q.Table = "HISTORIALLOGINUSUARIO"
        Q.Values.Add(New cQueryGen.cParam2Insert("PDATOS", "cambiado", cQueryGen.eTipoDato.Str, "DATOS"))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PID", Id, cQueryGen.eTipoDato.Entero))))
        ' The result is the count of rows updated; the ID condition must match only the row just
        ' inserted.
        Assert.Equal(1, Q.Build_And_Execute_Update())

        Dim Sel As cSelect_ = BD.Select_AllColumnsXId("HISTORIALLOGINUSUARIO", , "ID", Id, cQueryGen.eTipoDato.Entero)
        Assert.False(Sel.EOF)
        Assert.Equal(7, CInt(Sel.Campo("Usuario")))
        Assert.Equal("o'brien", Sel.Campo("DESDE").ToString)
        Assert.Equal("cambiado", Sel.Campo("Datos").ToString)
        ' Reading by ID must give exactly one row, so a single MoveNext reaches EOF.
        Sel.MoveNext()
        Assert.True(Sel.EOF)
        BD.RollbackTransaction()
    End Sub

    <Fact>
    Public Sub RollbackDeshaceYSoloElCommitExteriorConfirma()
        BD.BeginTransaction()
        ' Nested begin: the inner commit must not confirm anything on its own, so the outer
        ' rollback still removes the inserted row.
        BD.BeginTransaction()
        Dim Id As String = pInsertarHistorial(BD, 8, "anidada")
        BD.CommitTransaction()
        BD.RollbackTransaction()
        Assert.True(BD.Select_AllColumnsXId("HISTORIALLOGINUSUARIO", , "ID", Id, cQueryGen.eTipoDato.Entero).EOF)
    End Sub

    <Fact>
    Public Sub ProcedimientoAlmacenadoConParametrosConNombre()
        BD.BeginTransaction()
        ' In PostgreSQL, DDL runs inside the transaction, so the rollback also drops this
        ' function, as the last assert checks.
        BD.EjecutarComando("CREATE FUNCTION prueba_suma(a integer, b integer) RETURNS TABLE(total integer) LANGUAGE sql AS 'SELECT a + b'")
        Assert.True(BD.ExisteElProcedimiento("PRUEBA_SUMA"))
        ' The parameters are given as b then a; binding by name gives a = 2, b = 5, so the total
        ' is 7.
        Dim Parametros As New Hashtable From {{"b", 5}, {"a", 2}}
        Dim Sel As cSelect_ = BD.EjecutarPA("prueba_suma", Parametros)
        Assert.Equal(7, CInt(Sel.Campo("TOTAL")))
        BD.RollbackTransaction()
        Assert.False(BD.ExisteElProcedimiento("PRUEBA_SUMA"))
    End Sub

    ''' <summary>
    ''' Inserts a history row with user and origin, and returns the generated ID as text.
    ''' </summary>
    Private Shared Function pInsertarHistorial(BD As cbasedatos, Usuario As Integer, Desde As String) As String
        Dim Q As cQueryGen = BD.NewQueryGenerator
        Q.Table = "HISTORIALLOGINUSUARIO"
        Q.Values.Add(New cQueryGen.cParam2Insert("PUSUARIO", Usuario, cQueryGen.eTipoDato.Entero, "USUARIO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PDESDE", Desde, cQueryGen.eTipoDato.Str, "DESDE"))
        Return Q.Build_And_Execute_Insert_And_GetId("ID")
    End Function
End Class
