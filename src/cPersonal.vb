' Exposes a Personal record through cEnteGenerico, built with the table name "Personal" and DNI as
' the key column. Each read-only property returns one column as a string through GetValueStr.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports _Comunes

Public Class cPersonal
    Inherits cEnteGenerico

    Public Sub New(ByVal aBD As cBaseDatos)
        MyBase.New(aBD, "Personal", "DNI", False)
    End Sub

#Region "FunDirigidas por BBDD"
    ''' <summary>
    ''' Each property passes its column name as a literal, so renaming a column in the database
    ''' means changing the matching string here.
    ''' </summary>
    ReadOnly Property DNI() As String
        Get
            Return MyBase.GetValueStr("DNI")
        End Get
    End Property
    ReadOnly Property Nombre() As String
        Get
            Return MyBase.GetValueStr("Nombre")
        End Get
    End Property
    ReadOnly Property Apellidos() As String
        Get
            Return MyBase.GetValueStr("Apellidos")
        End Get
    End Property
    ReadOnly Property Direccion() As String
        Get
            Return MyBase.GetValueStr("Direccion")
        End Get
    End Property
    ReadOnly Property Telefono() As String
        Get
            Return MyBase.GetValueStr("Telefono")
        End Get
    End Property
    ReadOnly Property Movil() As String
        Get
            Return MyBase.GetValueStr("Movil")
        End Get
    End Property
#End Region



End Class
