''' <summary>
''' Holds the form descriptors and picks which one has focus. InfoFormularioConFoco prefers the
''' entry flagged DynaFormFoco, then the first entry with a Formulario, then the first entry, and
''' InfoFormulariosSinFoco returns the entries whose name differs from that choice.
''' InfoFormularioDinamcoConPrioridadDeFoco looks only at dynamic entries: it returns the focused
''' one, else the first one, else Nothing. Items must be cInfoFormularioDinamico, because the loops
''' cast each one.
''' </summary>
<Serializable()> Public Class cInfoFormularios
    Inherits ArrayList


    Public Overrides Function Add(ByVal value As Object) As Integer
        Return MyBase.Add(value)
    End Function

    Public ReadOnly Property InfoFormularioConFoco() As cInfoFormularioDinamico
        Get
            If Count = 0 Then Return Nothing
            For Each m As cInfoFormularioDinamico In Me
                If m.DynaFormFoco Then Return m
            Next
            For Each m As cInfoFormularioDinamico In Me
                If Not m.Formulario Is Nothing Then Return m
            Next
            Return Me(0)
        End Get
    End Property
    Public Readonly Property InfoFormulariosSinFoco() As ArrayList
        Get
            InfoFormulariosSinFoco = New ArrayList
            Dim Formulario As cInfoFormularioDinamico = Me.InfoFormularioConFoco
            For Each m As cInfoFormularioDinamico In Me
                ' Entries that share the focused entry's name are left out as well as the focused
                ' entry itself; an empty list gives an empty result.
                If m.DynaFormNombreForm <> Formulario.DynaFormNombreForm Then InfoFormulariosSinFoco.Add(m)
            Next

        End Get
    End Property

    Public ReadOnly Property InfoFormularioDinamcoConPrioridadDeFoco() As cInfoFormularioDinamico
        Get
            Try
                If Count = 0 Then Return Nothing
                Dim Ret As cInfoFormularioDinamico = Nothing
                For Each m As cInfoFormularioDinamico In Me
                    If m.EsFormularioDinamico Then
                        If Ret Is Nothing Then Ret = m
                        If m.DynaFormFoco Then Return m
                    End If
                Next
                Return Ret
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
End Class

<Serializable()> Public Class cInfoFormularioDinamico
    Public DynaFormNombreForm As String = String.Empty
    Public DynaFormSoloLectura As Boolean = False
    Public DynaFormFoco As Boolean = False
    Public Formulario As cCatalogFormulario = Nothing
    Public EsFormularioDinamico As Boolean = False
End Class
