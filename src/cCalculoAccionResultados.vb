' Turns one of three sources into a list of cAccionResultadoCalculo actions: rows of a select
' (first column of each), the Acciones of a script result, or a single action string. It then
' answers whether any action is a function, and whether any action needs the form refreshed for a
' given tab style. Each ObtenerResultados overload replaces the list with a new one, so calling it
' again drops earlier actions. The constructors that take a source call ObtenerResultados at once.
' The constructor that takes only the database leaves the list Nothing until an overload is
' called.
Imports System.Web

Imports _Comunes
Imports _Comunes.Formularios
Imports _Comunes.Estructura
Imports _Comunes.cCampo

<Serializable()>
Public Class cCalculoAccionResultados
  Inherits cClaseBaseConBd

  ''' <summary>
  ''' Holds the actions from the last ObtenerResultados call. It stays Nothing when only the
  ''' database constructor has run, and ContieneFunciones reports False in that case.
  ''' </summary>
  Protected pResultados As ArrayList = Nothing
  Public ResultadoSinFuncion As String = String.Empty

  Public Sub New(ByVal aBD As cBaseDatos)
    MyBase.New(aBD)
  End Sub
  Public Sub New(ByVal aBD As cBaseDatos, ByVal aSel As cSelect_)
    MyBase.New(aBD)
    ObtenerResultados(aSel)
  End Sub

  Public Sub New(ByVal aBD As cBaseDatos, ByVal aCalcResult As cCalcResultadoScript_ConFuncionesComoResultado)
    MyBase.New(aBD)
    ObtenerResultados(aCalcResult)
  End Sub

  Public Sub New(ByVal aBD As cBaseDatos, ByVal aDirectAccion As String)
    MyBase.New(aBD)
    ObtenerResultados(aDirectAccion)
  End Sub

  Public Sub ObtenerResultados(ByVal aSel As cSelect_)
    pResultados = New ArrayList
    If aSel IsNot Nothing Then
      ' Rewinds first so every row is read even if the caller already moved the cursor. Only
      ' column 0 of each row becomes an action.
      aSel.MoveFirst()
      While Not aSel.EOF
        Dim mAccion As New cAccionResultadoCalculo(BaseDatos, aSel.Campo(0).ToString())
        pResultados.Add(mAccion)
        aSel.MoveNext()
      End While
    End If
  End Sub

  Public Sub ObtenerResultados(ByVal aCalcResult As cCalcResultadoScript_ConFuncionesComoResultado)
    pResultados = New ArrayList
    If Not aCalcResult Is Nothing Then
      For Each mResultadoTmp As cCalcResultadoScript_ConFuncionesComoResultado.cCalcResultadoScript_Accion_Item In aCalcResult.Acciones
        Dim mAccion As New cAccionResultadoCalculo(BaseDatos, mResultadoTmp)
        pResultados.Add(mAccion)
      Next
    End If
  End Sub

  Public Sub ObtenerResultados(ByVal aDirectAccion As String)
    ' Always produces a list of exactly one action, whatever the string holds.
    pResultados = New ArrayList
    Dim mAccion As New cAccionResultadoCalculo(BaseDatos, aDirectAccion)
    pResultados.Add(mAccion)
  End Sub

  Public ReadOnly Property Resultados() As ArrayList
    Get
      Return pResultados
    End Get
  End Property

  Public ReadOnly Property ContieneFunciones() As Boolean
    Get
      If pResultados Is Nothing Then
        Return False
      Else
        For Each mAccion As cAccionResultadoCalculo In pResultados
          ' Returns at the first action whose type is anything other than SinFuncion. An empty
          ' list falls through to False.
          If mAccion.TiPoFuncion <> cAccionResultadoCalculo.eTipoFuncion.SinFuncion Then Return True
        Next
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property ContieneFuncionesRefresco(ByVal EstiloTab As cCatalogFormulario.eEstiloTabs) As Boolean
    Get
      ' comparamso como 1 y 2 para volver
      For Each mAccion As cAccionResultadoCalculo In Me.Resultados
        Select Case mAccion.TiPoFuncion
          Case cAccionResultadoCalculo.eTipoFuncion.ChangeTab
            ' A tab change counts only with the .NET tab style. Under other styles the loop moves
            ' on to the next action.
            If EstiloTab = cCatalogFormulario.eEstiloTabs.Estilo_TabsNET Then Return True
          Case cAccionResultadoCalculo.eTipoFuncion.RefreshForm, cAccionResultadoCalculo.eTipoFuncion.UpdateForm, cAccionResultadoCalculo.eTipoFuncion.ExecCalc, cAccionResultadoCalculo.eTipoFuncion.RebuildForm, cAccionResultadoCalculo.eTipoFuncion.OpenFile, cAccionResultadoCalculo.eTipoFuncion.OpenDbFile
            Return True
          Case cAccionResultadoCalculo.eTipoFuncion.CloseForm, cAccionResultadoCalculo.eTipoFuncion.OpenReport
            Return True
          Case cAccionResultadoCalculo.eTipoFuncion.OpenForm
            ' Opening a form counts only when a fourth parameter exists and, once trimmed, is 1,
            ' 2, modal or modal2, with case ignored for the words. For example, parameters a, b,
            ' c, " Modal " give True, while only three parameters fall through.
            If mAccion.Parametros.Length >= 4 _
              AndAlso ("1" = mAccion.Parametros(3).Trim() _
              Or "2" = mAccion.Parametros(3).Trim() _
              Or "modal" = mAccion.Parametros(3).Trim().ToLower _
              Or "modal2" = mAccion.Parametros(3).Trim().ToLower) Then

              Return True
            End If
          Case cAccionResultadoCalculo.eTipoFuncion.ExeButton, cAccionResultadoCalculo.eTipoFuncion.InvoxCall, cAccionResultadoCalculo.eTipoFuncion.InvoxSMS, cAccionResultadoCalculo.eTipoFuncion.InvoxContact
            Return True
        End Select
      Next
      ' Reached only when no action matched one of the counted types.
      Return False
    End Get
  End Property

End Class
