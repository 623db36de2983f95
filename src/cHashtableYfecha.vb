''' <summary>
''' Hashtable stamped at creation; HaExpirado returns True once the minutes elapsed since then reach
''' the Timestamp given to the constructor.
''' </summary>
Public Class cHashtableYfecha
    Inherits Hashtable

    Public Fecha As Date = Nothing
    Public Cargado As Boolean = False
    Public Timestamp As Integer = 0

    Public Sub New(ByVal aTimestamp As Integer)
        MyBase.New()
        Fecha = Now
        Timestamp = aTimestamp
    End Sub
    Public Function HaExpirado() As Boolean
        Return ((Now - Fecha).TotalMinutes >= Timestamp)
    End Function
End Class
