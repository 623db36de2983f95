''' <summary>
''' Wraps an area and exposes its ID as an Integer and its name, under both the English and Spanish
''' property names.
''' </summary>
Public Class cCalcArea
    Protected pA As cArea

    Public Sub New(ByVal aArea As cArea)
        pA = aArea
    End Sub
    Public ReadOnly Property id() As Integer
        Get
            Return CInt(pA.Id)
        End Get
    End Property
    Public ReadOnly Property name() As String
        Get
            Return pA.Nombre
        End Get
    End Property
    Public ReadOnly Property nombre() As String
        Get
            Return name
        End Get
    End Property

End Class
