Imports _Comunes
Imports _Comunes.cUtilCadena
<System.Serializable()> _
Public Class cContacto
    Inherits cClaseBaseConBd
    ''' <summary>
    ''' Set only by LoadXRow and exposed read-only through Id.
    ''' </summary>
    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public Apellidos As String = String.Empty
    Public Puesto As String = String.Empty
    Public Telefono As String = String.Empty
    Public Fax As String = String.Empty
    Public Movil As String = String.Empty
    Public eMail As String = String.Empty
    Public Direccion As String = String.Empty
    Public Descripcion As String = String.Empty
    Public GrupoContacto As String = String.Empty

    Public FCreac As cALVAVEXFecha = Nothing
    Public FNew As cALVAVEXFecha = Nothing
    Public FAct As cALVAVEXFecha = Nothing

    Public FNaci As cALVAVEXFecha = Nothing
    Public DNI As String = String.Empty
    Public Poblacion As String = String.Empty
    Public CP As String = String.Empty
    Public Localidad As String = String.Empty
    Public Cookie As Integer

    Public CatalogProvincia As String = String.Empty
    Public Aux1 As String = String.Empty
    Public Aux2 As String = String.Empty
    Public Aux3 As String = String.Empty
    Public Aux4 As String = String.Empty
    Public Aux5 As String = String.Empty
    Public Aux6 As String = String.Empty
    Public Aux7 As String = String.Empty
    Public Sub New(ByVal BD As cBaseDatos)
        MyBase.new(BD)
    End Sub

    ''' <summary>
    ''' Builds "surname ,name", adding the " ," separator only when both trimmed parts are
    ''' non-empty. For example, Apellidos " AB " with Nombre "CD" gives "AB ,CD", and an empty
    ''' Apellidos gives just "CD". Nombre is appended untrimmed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Apellidos.Trim & IIf(Me.Apellidos.Trim = "", "", IIf(Me.Nombre.Trim = "", "", " ,")) & Me.Nombre
    End Function
#Region "metodos base"
    Public ReadOnly Property Id() As String
        Get
            Return Me.pId
        End Get
    End Property
#End Region
#Region "carga de datos"
    Public Function LoadXId(ByVal IdContacto As String) As Boolean
        Try
            ' Selects every CONTACTO column for the row whose ID equals the given id, and tags the
            ' query with the method name and id for debug output.
            Dim qs As cSelect_ = BaseDatos.Select_AllColumnsXId("CONTACTO", , "ID", IdContacto, , , , DbgInfo("LoadXId", IdContacto))
            ' LoadXRow decides the result, so a non-matching id returns False.
            Return Me.LoadXRow(qs)
        Catch ex As Exception
            Me.TrataError(ex, "LoadXId")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of an already open selection into the fields. The caller positions
    ''' the cursor, and this method neither advances nor closes it.
    ''' </summary>
    Public Function LoadXRow(ByRef sel As cSelect_) As Boolean
        Try
            ' With no row it returns False before touching any field, so the object keeps its
            ' previous values.
            If sel.EOF Then
                Return False
            End If

            ' Only these ten columns are read. The date, DNI, address and Aux fields keep whatever
            ' they held before.
            Me.pId = sel.Campo("Id").ToString
            Me.Nombre = sel.Campo("Nombre").ToString
            Me.Apellidos = sel.Campo("Apellidos").ToString
            Me.Puesto = sel.Campo("Puesto").ToString
            Me.Telefono = sel.Campo("Telefono").ToString
            Me.Fax = sel.Campo("Fax").ToString
            Me.Movil = sel.Campo("Movil").ToString
            Me.eMail = sel.Campo("eMail").ToString
            Me.Direccion = sel.Campo("Direccion").ToString
            Me.Descripcion = sel.Campo("Descripcion").ToString

            Return True
        Catch ex As Exception
            ' The error goes to TrataError and False is returned. Fields assigned before the
            ' failure keep their new values.
            Me.TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function
#End Region
End Class
