''' <summary>
''' Repository class that only passes the common area to cRepositorio.
''' </summary>
<Serializable()> Public Class cGantt
  Inherits cRepositorio
  Public Sub New(ByVal aCom As cComunArea)
    MyBase.new(aCom)
  End Sub ' NEW
End Class
