' Loads one agenda template row from the MACROAGENDA table into public fields and uses it to build
' a cAgenda. CreaAgenda creates the instance on the caller's database and calls LoadXId, which
' runs the query and passes the cursor to LoadXRow; the filled template then goes to
' cAgenda.CrearXMacro. Errors are reported through TrataError and become False or Nothing.
Imports _Comunes

<Serializable()> _
Public Class cMacroAgenda
    Inherits cClaseBaseConBd

    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public DNI As String = String.Empty
    Public Tipo As eCatalogAgenda = eCatalogAgenda.Actividad
    Public Modo As eModoAgenda = eModoAgenda.Mensaje
    Public IdCliente As String = String.Empty
    Public IdProyecto As String = String.Empty
    Public IdActividad As String = String.Empty
    ''' <summary>
    ''' Holds -1 only until LoadXRow overwrites it from the row.
    ''' </summary>
    Public Duracion As Integer = -1
    Public FormularioDesigner As String = String.Empty
    Public WF_Proceso As String = String.Empty
    Public Asunto As String = String.Empty
    Public Sistema As Boolean = False

    Public Sub New(ByVal BD As cbasedatos)
        MyBase.New(BD)
    End Sub
    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property
    Public Function LoadXId(ByVal aIdMacro As String) As Boolean
        Dim Sel As cSelect_ = Nothing
        Try
            ' CStr(CInt(...)) normalises the id text, so "007" is queried as "7"; non-numeric text
            ' throws here and the catch returns False.
            Sel = BaseDatos.Select_AllColumnsXId("MACROAGENDA", -1, "ID", CStr(CInt(aIdMacro)), cQueryGen.eTipoDato.Numerico, -1, _
                                                 CDebugItem.eTipoCodigo.Programador, DbgInfo("LoadXId", aIdMacro))
            Return LoadXRow(Sel)
        Catch ex As Exception
            TrataError(ex, "LoadXId:" & aIdMacro, "")
            Return False
        Finally
            ' Closes the cursor on every path, including after LoadXRow has read it.
            If Sel IsNot Nothing Then Sel.Close()
        End Try
    End Function
    Public Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try
            ' EOF means no row has that id, so every field keeps its previous value.
            If Sel.EOF Then Return False
            ' pId is set only here, which is why Id has no setter.
            pId = Sel.Campo("Id").ToString
            Nombre = Sel.Campo("Nombre").ToString
            DNI = Sel.Campo("DNI").ToString
            ' The numeric column is converted into the enum field.
            Tipo = CInt(Sel.CampoNum("Tipo", 0))
            Modo = CInt(Sel.CampoNum("Modo", 0))
            IdCliente = Sel.Campo("Cliente").ToString
            IdProyecto = Sel.Campo("Proyecto").ToString
            IdActividad = Sel.Campo("Actividad").ToString
            Duracion = CInt(Sel.CampoNum("Duracion", 0))
            FormularioDesigner = Sel.Campo("FormularioDesigner").ToString
            WF_Proceso = Sel.Campo("WF_Proceso").ToString
            Asunto = Sel.Campo("Asunto").ToString
            Sistema = Sel.CampoBool("Sistema")
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the template is missing or anything throws. Exceptions from CrearXMacro
    ''' are reported before Nothing is returned.
    ''' </summary>
    Public Shared Function CreaAgenda(ByVal acom As cComunArea, ByVal aIdMacro As String) As cAgenda
        Dim MiMacroAgenda As cMacroAgenda = Nothing
        Try
            MiMacroAgenda = New cMacroAgenda(acom.BaseDatos)
            ' A failed load gives Nothing, so no agenda is built from an empty template.
            If Not MiMacroAgenda.LoadXId(aIdMacro) Then
                Return Nothing
            Else
                Return cAgenda.CrearXMacro(MiMacroAgenda, acom, "")
            End If
        Catch ex As Exception
            ' The instance can still be Nothing if its constructor threw, leaving nothing to
            ' report through.
            If MiMacroAgenda IsNot Nothing Then MiMacroAgenda.TrataError(ex, "CreaAgenda:" & aIdMacro, "", True)
            Return Nothing
        End Try
    End Function
End Class
