''' <summary>
''' Supplies an evaluator whose constructor swaps the base result for a report definition, which a
''' script fills with a path, title, name, parameters and attributes. The name, reportName, report
''' and nombre properties all read and write pNombre, and ruta and titulo forward to path and title,
''' so each alias sees the same value. Parameters and attributes live in Hashtables, which the
''' ___parametros and ___atributos properties flatten into key=value strings joined by &amp;.
''' </summary>
Public Class cCalculoScriptEvaluator_DefinirUnReport
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_DefinirUnReport()
    End Sub

End Class


Public Class cCalcResultadoScript_DefinirUnReport
    Inherits cCalcResultadoScript
    Protected pRuta As String = String.Empty
    Protected pTitulo As String = String.Empty
    Protected pNombre As String = String.Empty
    ''' <summary>
    ''' Keys keep their case after trimming, so "Id" and "id" are separate parameters.
    ''' </summary>
    Protected pParametros As New Hashtable
    ''' <summary>
    ''' setAttribute lower-cases and trims keys, so attribute names that differ only by case
    ''' collapse onto one entry.
    ''' </summary>
    Protected pAtributos As New Hashtable

    Public Property path As String
        Get
            Return pRuta
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so path never returns Nothing; the other text
            ' setters here follow the same rule.
            pRuta = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property

    Public Property ruta As String
        Get
            Return path
        End Get
        Set(value As String)
            path = value
        End Set
    End Property

    Public Property reportName As String
        Get
            Return pNombre
        End Get
        Set(value As String)
            pNombre = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property

    Public Property report As String
        Get
            Return reportName
        End Get
        Set(value As String)
            reportName = value
        End Set
    End Property

    Public Property title As String
        Get
            Return pTitulo
        End Get
        Set(value As String)
            pTitulo = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property

    ''' <summary>
    ''' Always reads as empty and discards any value written, as does outputName below.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public Property output As String
        Get
            Return String.Empty
        End Get
        Set(value As String)

        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property outputName As String
        Get
            Return String.Empty
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property titulo As String
        Get
            Return title
        End Get
        Set(value As String)
            title = value
        End Set
    End Property

    Public Property nombre As String
        Get
            Return name
        End Get
        Set(value As String)
            name = value
        End Set
    End Property

    Public Property name As String
        Get
            Return pNombre
        End Get
        Set(value As String)
            pNombre = IIf(value Is Nothing, String.Empty, value)
        End Set
    End Property

    ''' <summary>
    ''' setParametro and setParameters both end in setParameter, so all three share its trimming and
    ''' replace behaviour.
    ''' </summary>
    Public Sub setParametro(ByVal nombre As String, ByVal value As Object)
        setParameters(nombre, value)
    End Sub

    Public Sub setParameters(ByVal nombre As String, ByVal value As Object)
        setParameter(nombre, value)
    End Sub
    Public Sub setParameter(ByVal nombre As String, ByVal value As Object)
        nombre = nombre.Trim
        ' Removing first lets a repeated name replace the earlier value instead of making
        ' Hashtable.Add throw on the duplicate key.
        If pParametros.Contains(nombre) Then pParametros.Remove(nombre)
        pParametros.Add(nombre, value)
    End Sub
    Public Sub setAttribute(ByVal nombre As String, ByVal value As Object)
        nombre = nombre.ToLower.Trim
        If pAtributos.Contains(nombre) Then pAtributos.Remove(nombre)
        pAtributos.Add(nombre, value)
    End Sub

    <Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property parametros As Hashtable
        Get
            Return pParametros
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property atributos As Hashtable
        Get
            Return pAtributos
        End Get
    End Property

    Public Sub setAtributo(ByVal nombre As String, ByVal value As Object)
        ' A Nothing name is dropped here, before setAttribute would call ToLower on it.
        If nombre Is Nothing Then Exit Sub
        setAttribute(nombre, value)
    End Sub

    <Diagnostics.CodeAnalysis.SuppressMessageAttribute("Interoperability", "CA1404:CallGetLastErrorImmediatelyAfterPInvoke")> _
    Public ReadOnly Property ___atributos As String
        Get
            Dim result$ = String.Empty
            Dim neutro$ = String.Empty
            ' Keys come in Hashtable enumeration order, not the order they were set; for example,
            ' {width=10, title=Nothing} yields "width=10&title=" or "title=&width=10".
            For Each key As String In pAtributos.Keys
                result &= neutro & key & "="
                If pAtributos(key) IsNot Nothing Then
                    result &= pAtributos(key).ToString
                End If
                ' neutro stays empty for the first pair, so & appears only between pairs, and an
                ' empty table gives an empty string.
                neutro = "&"
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Getter paremetros del reporte
    ''' </summary>
    <Diagnostics.CodeAnalysis.SuppressMessageAttribute("Interoperability", "CA1404:CallGetLastErrorImmediatelyAfterPInvoke")> _
    Public ReadOnly Property ___parametros As String
        Get
            Dim result$ = String.Empty
            Dim neutro$ = String.Empty
            ' Uses the same layout as ___atributos: values are written through ToString, and a
            ' Nothing value leaves just "key=".
            For Each key As String In pParametros.Keys
                result &= neutro & key & "="
                If pParametros(key) IsNot Nothing Then
                    result &= pParametros(key).ToString
                End If
                neutro = "&"
            Next
            Return result
        End Get
    End Property

End Class
