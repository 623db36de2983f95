''' <summary>
''' Definir las propiedades básicas del empleado
''' </summary>
<Serializable()> _
Public Class cEmpleadoBase
    Inherits cClaseBaseConCCom

    Public DNI As String = String.Empty
    Public IDContrato As String = String.Empty
    Public Nombre As String = String.Empty
    Public Apellidos As String = String.Empty
    Public NbArea As String = String.Empty
    Public NbPuesto As String = String.Empty
    ''' <summary>
    ''' FBaja starts as a new date object rather than Nothing, so Activo can call its members before
    ''' any row is loaded.
    ''' </summary>
    Public FBaja As New _Comunes.cALVAVEXFecha()
    Sub New(ByRef acom As cComunArea)
        MyBase.New(acom)
    End Sub
    ''' <summary>
    ''' On EOF it returns False without changing any field; if a later column read fails, the fields
    ''' already assigned keep their new values, so a False result may leave a partial record.
    ''' </summary>
    Public Overridable Function LoadXRow(ByRef sel As _Comunes.cSelect_) As Boolean
        Try
            If sel.EOF Then Return False
            DNI = sel.Campo("DNI").ToString
            Nombre = sel.Campo("Nombre").ToString
            Apellidos = sel.Campo("Apellidos").ToString
            IDContrato = sel.Campo("CONTRATO").ToString
            ' NBAREA and NBPUESTO are optional columns; if missing or null, they are empty.
            NbArea = sel.CampoSiExiste("NBAREA", String.Empty).ToString.Trim
            NbPuesto = sel.CampoSiExiste("NBPUESTO", String.Empty).ToString.Trim
            ' Read with Campo, unlike the optional columns, and parsed with the fixed "dd/MM/yyyy"
            ' pattern.
            FBaja = New _Comunes.cALVAVEXFecha(sel.Campo("FBaja"), "dd/MM/yyyy", Nothing)
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow", "", False)
            Return False
        End Try
    End Function
    Public Overridable ReadOnly Property Activo() As Boolean
        Get
            If FBaja.IsNothing Then Return True
            ' The comparison is strict: a leave date equal to today already makes the employee
            ' inactive.
            Return FBaja.Fecha > Date.Today
        End Get
    End Property
    Public Overridable ReadOnly Property NombreCompleto() As String
        Get
            ' The fallback gives "Apellidos, Nombre", with the comma only when Nombre is
            ' non-empty, e.g. "García, Ana" or just "García".
            If MiCom Is Nothing Then Return (Apellidos & IIf(Nombre <> "", ", ", "") & Nombre).ToString.Trim
            Return MiCom.CadenaNombre_(Nombre, Apellidos)
        End Get
    End Property
    Public Overridable ReadOnly Property NombreCompleto(ByVal Plantilla As String) As String
        Get
            ' The fallback ignores Plantilla and gives the same result as the parameterless
            ' version.
            If MiCom Is Nothing Then Return (Apellidos & IIf(Nombre <> "", ", ", "") & Nombre).ToString.Trim
            Return MiCom.CadenaNombre_(Plantilla, Nombre, Apellidos)
        End Get
    End Property
End Class
