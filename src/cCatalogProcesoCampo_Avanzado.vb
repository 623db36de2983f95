Imports _Comunes

''' <summary>
''' Field that embeds the general form of its type's table, named after that form.
''' </summary>
<Serializable>
Public Class cCatalogProcesoCampo_Avanzado
  Inherits cCatalogProcesoCampo

  Protected pCom As cComunArea = Nothing

  Public AltoFormulario As Integer = 0
  Public AnchoFormulario As Integer = 0

  Public Sub New(ByRef Com As cComunArea)
    ' The base constructor receives whether the "CONFIG_FORM_MARCARERRORES" option is enabled in
    ' Com, and Com is also kept in pCom.
    MyBase.New(Com, Com.Habilitado("CONFIG_FORM_MARCARERRORES"))
    pCom = Com
  End Sub

  ''' <summary>
  ''' After the base load, SubTipo is split on "|": the third part sets AltoFormulario and the
  ''' fourth sets AnchoFormulario. For example, "a|b|300|500" gives 300 and 500, and "a|b" returns
  ''' True with both still at their previous values.
  ''' </summary>
  Public Overrides Function Load(ByRef sel As cSelect_) As Boolean
    Try
      MyBase.Load(sel)

      Dim VVSubtipo() As String = SubTipo.Split("|".ToCharArray)
      If VVSubtipo Is Nothing Then : Return False
      ElseIf VVSubtipo.Length < 3 Then : Return True
      Else
        Dim v As String
        If VVSubtipo.Length > 2 Then
          v = VVSubtipo(2)
          ' Non-numeric parts are skipped and keep the value 0.
          If IsNumeric(v) Then AltoFormulario = CInt(Val(v))
        End If

        If VVSubtipo.Length > 3 Then
          v = VVSubtipo(3)
          If IsNumeric(v) Then AnchoFormulario = CInt(Val(v))
        End If
      End If

      Return True
    Catch ex As Exception
      ' After TrataError the function ends with no Return, so it gives False.
      TrataError(ex, "Load")
    End Try
  End Function

  Public Overrides Function clonar(ByVal completo As Boolean) As cCatalogProcesoCampo
    ' A fresh instance is built on MiCom, and Auxclonar_ fills it from this object, passing
    ' completo through, so the copy keeps this subclass.
    Dim Out As New cCatalogProcesoCampo_Avanzado(MiCom)

    Return MyBase.Auxclonar_(Out, completo)
  End Function

  Public ReadOnly Property NombreFormulario() As String
    Get
      If Tipo Is Nothing Then
        Return String.Empty
      Else
        Return cCatalogProcesoCampo_Avanzado.NBTabla2NombreFormulario(Tipo.NBTabla)
      End If
    End Get
  End Property

  Public Shared Function NBTabla2NombreFormulario(ByVal NBTabla As String)
    ' Example: "Clientes" gives "Clientes.General".
    Return NBTabla & ".General"
  End Function

  Public ReadOnly Property NombreTabla_Tipo() As String
    Get
      If Tipo Is Nothing Then
        Return String.Empty
      Else
        Return Tipo.NBTabla
      End If
    End Get
  End Property

  Public ReadOnly Property MiDatoProcesoFormulario() As cDatoProcesoFormulario
    Get
      ' Callers get Nothing whenever the process data is not a cDatoProcesoFormulario and must
      ' check for it.
      If TypeOf MiDatoProceso Is cDatoProcesoFormulario Then
        Return CType(MiDatoProceso, cDatoProcesoFormulario)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property Nombre() As String
    Get
      ' Example: column "COL" with form "Clientes.General" gives "COL_Clientes_General". With no
      ' type the name is just the column.
      Return pConstruirNombre(pColumnName, NombreFormulario)
    End Get
  End Property

  Private Shared Function pConstruirNombre(ByVal aColumnName As String, ByVal aNombreform As String) As String
    If cUtilCadena.IsNull(aNombreform) Then
      Return aColumnName
    Else
      ' Dots in the form name become underscores, so the name has no dots from the form part.
      Return aColumnName & "_" & aNombreform.Replace(".", "_")
    End If

  End Function

  Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
    Get
      Dim lst As cListaDePropiedades = MyBase.Todas_las_propiedades_posibles

      ' The list built by the base has its "computed" entry removed before this property returns
      ' it.
      lst.Remove("computed")

      Return lst
    End Get
  End Property

End Class
