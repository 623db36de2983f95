' Two account-number value types. Both hand value changes to cDatoProceso and create a TEXT column
' named fColumnName in the owning form's data table.
Imports _Comunes.cUtilCadena
Imports _Comunes.cFormulasComunes
Imports _Comunes.cHTML
Imports _Comunes.cUtilFechas

''' <summary>
''' Account-number value. It adds no rules of its own beyond its text column, so setting, storing
''' and validating all follow cDatoProceso.
''' </summary>
<Serializable()>
Public Class cDatoProcesoCCC

    Inherits cDatoProceso

    Public Sub New(ByVal Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub
    
    ''' <summary>
    ''' This override only forwards to the base, so any validation or conversion is whatever
    ''' cDatoProceso does.
    ''' </summary>
    Public Overrides Function ModificarDato(ByVal ObjValue As Object, ByRef MensajeError As String) As Boolean
        Return MyBase.ModificarDato(ObjValue, MensajeError)
    End Function

    ''' <summary>
    ''' MiTipoDato, MiTabla and noseusa are ignored. The table always comes from pMiFormulario, and
    ''' the result is whatever AddColumn returns.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Return BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_TEXT_Column, Null)
    End Function

End Class
''' <summary>
''' Short account-number value. In this code it behaves exactly like cDatoProcesoCCC: it forwards to
''' the base and uses a TEXT column.
''' </summary>
<Serializable()>
Public Class cDatoProcesoCCCCorto

    Inherits cDatoProceso

    Public Sub New(ByVal Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub
  
    Public Overrides Function ModificarDato(ByVal ObjValue As Object, ByRef MensajeError As String) As Boolean
        Return MyBase.ModificarDato(ObjValue, MensajeError)
    End Function

    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        ' As with cDatoProcesoCCC, the requested type and table are ignored in favour of a TEXT
        ' column in pMiFormulario.TablaDatos.
        Return BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_TEXT_Column, Null)
    End Function

End Class
