' Represents one element's link to a rule. LoadXRow fills it from a query row, and Save writes it
' to the REGLA_APLICACION table. The ExisteEnBD flag, read from the row and set after a successful
' write, decides whether Save inserts or updates, so a second Save on the same object updates.
' Database access goes through the owning rule's MiCom, so MiRegla must be set before Save.
Imports _Comunes

<Serializable()> Public Class cReglaAplicacion
  Inherits cClaseBase

  Public IdElemento As String = String.Empty
  Public ElementoNb As String = String.Empty
  Public Descripcion As String = String.Empty
  Public FaseOrigenNB As String = String.Empty
  Public FaseOrigenId As String = String.Empty
  Public Seleccionado As Boolean = False
  Public ExisteEnBD As Boolean = False

  Public MiRegla As cRegla = Nothing

  Public Sub New(ByVal aRegla As cRegla)
    MiRegla = aRegla
  End Sub

  ''' <summary>
  ''' Gives Nothing when there is no owning rule; Save then fails inside its Try and returns False.
  ''' </summary>
  Public ReadOnly Property MiCom() As cComunArea
    Get
      If MiRegla IsNot Nothing Then
        MiCom = MiRegla.MiCom
      Else
        MiCom = Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Fields are assigned in order, so if one read throws, the earlier fields keep their new values
  ''' while the method returns False.
  ''' </summary>
  Public Function LoadXRow(ByRef aRow As cSelect_) As Boolean

    Try

      IdElemento = aRow.Campo("Id").ToString
      ElementoNb = aRow.Campo("BifNB").ToString
      FaseOrigenId = aRow.Campo("FaseID").ToString
      FaseOrigenNB = aRow.Campo("FaseNb").ToString
      Descripcion = aRow.Campo("Descripcion").ToString
      Seleccionado = aRow.CampoBool("Seleccionado")
      ExisteEnBD = aRow.CampoBool("ExisteEnBD")

      Return True
    Catch ex As Exception
      TrataError(ex.Message, "LoadXRow")
      Return False
    End Try

  End Function


  Public Function Save() As Boolean
    Try
      Dim S As String = String.Empty
      Dim Q As cQueryGen = Me.MiCom.BaseDatos.NewQueryGenerator
      Q.Table = "REGLA_APLICACION"
      ' The flag is stored as the integer 1 or 0.
      Q.Values.Add(New cQueryGen.cParam2Insert("PS", IIf(Me.Seleccionado, 1, 0), cQueryGen.eTipoDato.Integer, "SELECCIONADO"))
      Q.Values.Add(New cQueryGen.cParam2Insert("PD", Me.Descripcion, cQueryGen.eTipoDato.VarChar, "DESCRIPCION"))
      ' An existing row changes only SELECCIONADO and DESCRIPCION, matched on rule ID and element
      ' ID; a new row also inserts both IDs.
      If Me.ExisteEnBD Then
        Q.TipoOperacion = cQueryGen.eTipoOperacion.Update
        Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND_
        ' CInt throws on a non-numeric ID, such as the empty default, and Save returns False.
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDREGLA", cQueryGen.eTipoCond.EqualTo, Q.AddParam(New cQueryGen.cParam("PID", CInt(Me.MiRegla.ID), cQueryGen.eTipoDato.Integer))))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("IDELEMENTO", cQueryGen.eTipoCond.EqualTo, Q.AddParam(New cQueryGen.cParam("PIDE", CInt(Me.IdElemento), cQueryGen.eTipoDato.Integer))))
      Else
        Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
        Q.Values.Add(New cQueryGen.cParam2Insert("PID", CInt(Me.MiRegla.ID), cQueryGen.eTipoDato.Integer, "IDREGLA"))
        Q.Values.Add(New cQueryGen.cParam2Insert("PIDE", CInt(Me.IdElemento), cQueryGen.eTipoDato.Integer, "IDELEMENTO"))
      End If
      Q.DbgInfo = DbgInfo("Save")
      Q.DbgTipo = CDebugItem.eTipoCodigo.Query
      Q.Build_And_Execute()
      ' Set only after the query runs, so a failed insert is tried again as an insert.
      Me.ExisteEnBD = True
      Return True
    Catch ex As Exception
      TrataError(ex, "Save")
      Return False
    End Try
  End Function

End Class
