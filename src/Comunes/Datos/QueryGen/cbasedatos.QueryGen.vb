Namespace _Comunes

    Partial Public Class cbasedatos

        ''' <summary>Generador de consultas sobre esta base de datos.</summary>
        Public Function NewQueryGenerator() As cQueryGen
            Return New cQueryGen(Me)
        End Function

        ''' <summary>
        ''' Generador para escribir el log: igual que NewQueryGenerator, pero sus sentencias no
        ''' dejan traza en el debug de la base de datos.
        ''' </summary>
        Public Function NewQueryGeneratorLOG() As cQueryGen
            Return New cQueryGen(Me) With {.pEsLog = True}
        End Function

        ''' <summary>SQL que escribe cQueryGen en esta conexión (PostgreSQL donde Npgsql hace de SQL Server).</summary>
        Friend ReadOnly Property DialectoQueryGen As cQueryGen.eDialecto
            Get
                If EsOracle Then Return cQueryGen.eDialecto.Oracle
                If EsPostgreSQL Then Return cQueryGen.eDialecto.PostgreSQL
                Return cQueryGen.eDialecto.SQLServer
            End Get
        End Property

    End Class

End Namespace
