' Builds parts of a server-side HtmlTable layout: full-width title and separator rows, nested
' inner tables whose rows can start hidden, and styled data cells. Each Style_ routine is
' overridable and holds only inline styles, so a subclass can restyle the output without changing
' its structure. The Aux builders call those routines right after creating their rows and cells.
' The same file holds cRepositorioJRView, which creates a parameter token on first use with a
' five-hour life, exposes its key as Identity, and replaces the token when it no longer validates.
#Region "importaciones"
Imports System
Imports System.Data.sqlclient
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail

Imports _Comunes.cUtilCadena
Imports _Comunes.cHTML
#End Region

Public Class cHTMLAgenda : Inherits cClaseBaseConCCom

    Protected MiAgenda As cAgenda
    ''' <summary>
    ''' The communication area comes from the agenda, so aAgenda must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal aAgenda As cAgenda)
        MyBase.New(aAgenda.MiCom)
        MiAgenda = aAgenda
    End Sub
    Protected Mail As Boolean
    Protected Overridable ReadOnly Property CSS_Fondo As String
        Get
            Return String.Empty
        End Get
    End Property
    Protected Overridable ReadOnly Property CSS_Label As String
        Get
            Return String.Empty
        End Get
    End Property
    Private _cAppCSS
    Private Property cAppCSS()
        Get
            Return _cAppCSS
        End Get
        Set(ByVal value)
            _cAppCSS = value

        End Set
    End Property

#Region "AUX Enriquecimiento de HTML de jvtable"

    ''' <summary>
    ''' Separator row whose single cell spans two columns; the CSS class goes on the row, not the
    ''' cell.
    ''' </summary>
    Protected Overridable Function AuxAddNewFullTcellSep(ByRef T As HtmlTable, Optional ByVal cssClass As String = "") As HtmlTableCell
        Dim Tr As New HtmlTableRow
        Dim Td As New HtmlTableCell
        Tr.Cells.Add(Td)
        Tr.VAlign = "top"
        T.Rows.Add(Tr)
        Td.Width = "100%"
        Td.ColSpan = 2
        Tr.Attributes("class") = cssClass
        Return Td
    End Function

    Protected Overridable Sub Style_FullTcell(ByVal Tr As HtmlTableRow, ByVal Td As HtmlTableCell)
        Td.Style("background-color") = "#296489"
        Td.Style("color") = "#fff"
        Td.Style("font-weight") = "bold"
        Td.Style("font-size") = "14px"
        Td.Style("padding") = "4px 4px 4px 15px"
        Tr.Style("border-radius") = "4px"

    End Sub

    ''' <summary>
    ''' The text is set through InnerText, so it is HTML-encoded; unlike the separator row, this
    ''' cell has no colspan.
    ''' </summary>
    Protected Overridable Function AuxAddNewFullTcell(ByRef T As HtmlTable, ByVal IdSeccion As String, ByVal Display As Boolean, ByVal Activa As Boolean, ByVal Texto As String) As HtmlTableCell
        Dim Tr As New HtmlTableRow
        Dim Td As New HtmlTableCell
        Tr.Cells.Add(Td)
        Tr.VAlign = "top"
        T.Rows.Add(Tr)
        Td.Width = "100%"


        Style_FullTcell(Tr, Td)

        Dim DivTitulo As New HtmlGenericControl
        Td.Controls.Add(DivTitulo)
        DivTitulo.InnerText = Texto

        Return Td
    End Function

    ''' <summary>
    ''' The base version removes any class from the inner table; the row and cell are passed so
    ''' overrides can style them too.
    ''' </summary>
    Protected Overridable Sub Style_InnerTable(ByVal aT As HtmlTable, ByVal Tr As HtmlTableRow, ByVal Td As HtmlTableCell)

        aT.Style("background-color") = "#eee"
        aT.Style("padding") = "5px"
        aT.Attributes.Remove("class")
    End Sub

    ''' <summary>
    ''' Returns the nested table so callers can fill it. The outer row gets display:none when
    ''' Display is False, and an ID only when IdSeccion is given, so it can be located and shown
    ''' later.
    ''' </summary>
    Protected Overridable Function AuxAddInnerTable(ByRef T As HtmlTable, ByVal cssClass As String, ByVal IdSeccion As String, ByVal Display As Boolean) As HtmlTable
        Dim iT As New HtmlTable
        iT.Border = 0
        iT.CellPadding = 0
        iT.CellSpacing = 0

        Dim Tr As New HtmlTableRow
        Dim Td As New HtmlTableCell
        Tr.Cells.Add(Td)
        Tr.VAlign = "top"
        Tr.Style("display") = IIf(Display, String.Empty, "none")
        T.Rows.Add(Tr)
        Td.Width = "100%"
        Td.Attributes("class") = cssClass

        Style_InnerTable(iT, Tr, Td)

        If Not IsNull(IdSeccion) Then Tr.ID = IdSeccion

        Td.Controls.Add(iT)

        Return iT

    End Function

    Private Function AuxNewTableRow(ByRef T As HtmlTable) As HtmlTableRow
        Dim Tr As New HtmlTableRow()
        T.Rows.Add(Tr)
        Tr.VAlign = "top"
        Return Tr
    End Function

    ''' <summary>
    ''' Sets a fixed 250px width; AuxNewCell applies a caller's Width after this, so the caller's
    ''' value wins.
    ''' </summary>
    Protected Overridable Sub Style_NewCell(ByRef aTd As HtmlTableCell)

        aTd.Style("display") = "table-cell"
        aTd.Style("margin") = "2px 2px 2px 10px"
        aTd.Style("padding-left") = "2px"
        aTd.Style("padding-right") = "5px"
        aTd.Style("text-align") = "left"
        aTd.Style("font-weight") = "bold"
        aTd.Style("max-width") = "250px"
        aTd.Style("width") = "250px"

    End Sub

    ''' <summary>
    ''' AsHtml chooses raw markup (InnerHtml) over encoded text (InnerText). A Colspan of 1 or less
    ''' leaves the attribute unset.
    ''' </summary>
    Private Function AuxNewCell(ByRef Tr As HtmlTableRow, ByVal ContenidoTraducido As String, Optional ByVal AsHtml As Boolean = False, Optional ByVal CSSClass As String = Nothing, Optional ByVal Colspan As Integer = 1, Optional ByVal Width As String = Nothing) As HtmlTableCell
        Dim Td As New HtmlTableCell
        If AsHtml Then
            Td.InnerHtml = ContenidoTraducido
        Else
            Td.InnerText = ContenidoTraducido

        End If
        Td.Style("vertical-align") = "top"
        Style_NewCell(Td)
        If Colspan > 1 Then Td.ColSpan = Colspan
        If Not IsNull(Width) Then
            Td.Style("width") = Width
        End If

        Tr.Cells.Add(Td)
        Return Td
    End Function
#End Region

End Class

<Serializable()> Partial Public Class cRepositorioJRView : Inherits cRepositorio

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub
    ''' <summary>
    ''' Token created on first use and kept until RenovarIdentidad replaces it.
    ''' </summary>
    Protected pIdentity As cTokenParametros = Nothing
    ''' <summary>
    ''' Yields an empty string when creation failed, because CrearIdentity catches its errors and
    ''' can leave pIdentity as Nothing.
    ''' </summary>
    ReadOnly Property Identity As String
        Get

            If pIdentity Is Nothing Then
                CrearIdentity()
            End If
            Return If(pIdentity Is Nothing, String.Empty, pIdentity.ClaveToken)
        End Get
    End Property
    Protected Sub CrearIdentity()
        Try
            ' 5 * 3600 = 18000 seconds, that is, five hours of life for each new token.
            Dim SegundosDeVida As Integer = 5 * 3600
            Dim aCla As String = cTokenParametros.CrearTokenParametros(MiCom, Guid.NewGuid.ToString, String.Empty, SegundosDeVida, -1)
            Dim msg As String = String.Empty
            pIdentity = New cTokenParametros(MiCom, aCla)
            ' The message from Load is discarded; only the token object is kept.
            pIdentity.Load(msg)

        Catch ex As Exception
            Me.TrataError(ex, "CrearIdentity")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the current token if it validates; otherwise it builds a fresh one and returns that
    ''' token's validation, with Mensaje filled by it. An exception returns False, the function's
    ''' default value.
    ''' </summary>
    Function RenovarIdentidad(ByRef Mensaje As String) As Boolean

        Try
            If pIdentity Is Nothing Then CrearIdentity()
            If pIdentity.Validar(Mensaje) Then Return True

            pIdentity = Nothing

            CrearIdentity()
            Return pIdentity.Validar(Mensaje)

        Catch ex As Exception
            Me.TrataError(ex, "CrearIdentity")
        End Try
    End Function
End Class
