Namespace _Comunes
    ''' <summary>
    ''' Consulta de un script SQL que puede devolver varios resultados: se recorre el primero y
    ''' Dataset los da todos.
    ''' </summary>
    <Serializable()> Public Class cSelectDataset_
        Inherits cSelect_

        Public Sub New()
        End Sub

        ''' <summary>Todos los resultados del script, una tabla por cada uno.</summary>
        Public ReadOnly Property Dataset As DataSet
            Get
                Return pResultados
            End Get
        End Property
    End Class
End Namespace
