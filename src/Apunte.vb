' Wraps employee, job, form, date and error objects in small classes for scripts to use, and
' defines result holders that scripts fill and callers read back. Each wrapper keeps the one
' object passed to its constructor and reads from it only when a member is called. Form field
' lookups return Nothing until the form's EstadoDecarga reaches 3. Many members come in English
' and Spanish pairs, and the Spanish one forwards to the English one. The repository result
' classes override the base IsNull, so a caller can tell whether the script set anything.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Util

Imports Microsoft.VisualBasic
Imports Microsoft.JScript
Imports System.Web.Script.Serialization

Imports _PWResources
Imports _Comunes
Imports _Comunes.cFuncionesCadena
Imports _Comunes.cFechas


Imports ObjDocumento = _DocumentosService.ObjDocumento
Imports cLinea = _LineasService.cLinea
Imports cLineaEnum = _LineasService.cLinea.typeOfLinea
Imports cLineaEstado = _LineasService.cLinea.cEstadoLinea
Imports _Notificaciones


#End Region

''' <summary>
''' Collects a form-wide error text, an alert level, a confirm flag, and a per-field table of errors
''' keyed by the normalized field name.
''' </summary>
Public Class cCalcResultadoScript_FormularioValidador
    Inherits cCalcResultadoScript


    Protected pErr As String = String.Empty
    ''' <summary>
    ''' Starts at -1, a value the alertLevel setter can never assign, so it marks a level that was
    ''' never set.
    ''' </summary>
    Protected pNivel As Int32 = -1
    ''' <summary>
    ''' Declared Object but exposed through a Boolean property, so the getter converts it on each
    ''' read.
    ''' </summary>
    Protected pConfirm As Object = False
    Protected pErrCamp As New Collection

    Public Property err() As String
        Get
            Return pErr
        End Get
        Set(ByVal Value As String)
            pErr = Value
        End Set
    End Property

    Public Property alertLevel() As Int32
        Get
            Return pNivel
        End Get
        Set(ByVal Value As Int32)
            ' Accepts only 1 or 2 and ignores anything else. From the start, setting 5 leaves -1.
            ' Setting 2 and then 0 leaves 2.
            pNivel = IIf(Value < 3 And Value > 0, Value, pNivel)
        End Set
    End Property

    Public Property confirm() As Boolean
        Get
            Return pConfirm
        End Get
        Set(ByVal Value As Boolean)
            pConfirm = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries are ErrorInfoXCampo objects keyed by the lowercased, trimmed field name, so "
    ''' Importe" and "importe" share one entry.
    ''' </summary>
    Public ReadOnly Property errCampos() As Collection
        Get
            Return pErrCamp
        End Get
    End Property

    ''' <summary>
    ''' Holds one field's error. The name is stored already normalized by errField, and nivel
    ''' defaults to -1 when built elsewhere.
    ''' </summary>
    Public Class ErrorInfoXCampo
        Public nbCampo As String = String.Empty
        Public err As String = String.Empty
        Public nivel As Int32 = -1

        Public Sub New(ByVal aNbCampo As String, ByVal aErr As String, ByVal aNivel As Integer)
            nbCampo = aNbCampo
            err = aErr
            nivel = aNivel
        End Sub
    End Class

    ''' <summary>
    ''' The errCampo overloads only forward to the matching errField overload.
    ''' </summary>
    Public Sub errCampo(ByVal aNbCampo As String, ByVal aErr As String, ByVal aNivel As Integer)
        errField(aNbCampo, aErr, aNivel)
    End Sub

    Public Sub errCampo(ByVal aNbCampo As String, ByVal aErr As String)
        errField(aNbCampo, aErr)
    End Sub

    Public Sub errCampo(ByVal aNbCampo As String)
        errField(aNbCampo)
    End Sub

    ''' <summary>
    ''' Adds or overwrites the entry for the field, setting both the text and the level. Repeated
    ''' calls for the same field keep one entry holding the last values.
    ''' </summary>
    Public Sub errField(ByVal aNbCampo As String, ByVal aErr As String, ByVal aNivel As Integer)

        ' A Nothing field name is ignored rather than raising an error.
        If aNbCampo Is Nothing Then Exit Sub
        ' Normalizing before the lookup keeps the key consistent with every other errField
        ' overload.
        aNbCampo = aNbCampo.ToLower.Trim

        Dim mErr As ErrorInfoXCampo = Nothing

        If pErrCamp.Contains(aNbCampo) Then
            mErr = pErrCamp(aNbCampo)
            mErr.err = aErr
            mErr.nivel = aNivel
        Else
            mErr = New ErrorInfoXCampo(aNbCampo, aErr, aNivel)
            pErrCamp.Add(mErr, aNbCampo)
        End If


    End Sub

    ''' <summary>
    ''' Sets only the text. An existing entry keeps its level. A new entry gets level 0, so
    ''' errField("x","a",2) then errField("x","b") leaves text "b" with level 2.
    ''' </summary>
    Public Sub errField(ByVal aNbCampo As String, ByVal aErr As String)

        If aNbCampo Is Nothing Then Exit Sub
        aNbCampo = aNbCampo.ToLower.Trim

        Dim mErr As ErrorInfoXCampo = Nothing
        If pErrCamp.Contains(aNbCampo) Then
            mErr = pErrCamp(aNbCampo)
            mErr.err = aErr
        Else
            mErr = New ErrorInfoXCampo(aNbCampo, aErr, 0)
            pErrCamp.Add(mErr, aNbCampo)
        End If
    End Sub

    ''' <summary>
    ''' Only marks the field. It adds an empty-text entry with level 0 when absent, and leaves an
    ''' existing entry untouched.
    ''' </summary>
    Public Sub errField(ByVal aNbCampo As String)

        If aNbCampo Is Nothing Then Exit Sub
        aNbCampo = aNbCampo.ToLower.Trim

        Dim mErr As ErrorInfoXCampo = Nothing
        If Not pErrCamp.Contains(aNbCampo) Then
            mErr = New ErrorInfoXCampo(aNbCampo, String.Empty, 0)
            pErrCamp.Add(mErr, aNbCampo)
        End If
    End Sub

End Class

Public Class cCalcUtility

End Class

''' <summary>
''' Read-only view of a cEmpleado. Most getters read pE without a Nothing check, so only nbAlias,
''' job and area tolerate a missing employee.
''' </summary>
Public Class cCalcEmpleado

    Protected pE As cEmpleado


    Public Sub New(ByVal aE As cEmpleado)
        pE = aE
    End Sub

    ''' <summary>
    ''' Requires pE to be set. A Nothing employee raises a NullReferenceException here and in the
    ''' other unguarded getters.
    ''' </summary>
    Public ReadOnly Property contract() As Int32
        Get
            Return pE.IDContrato
        End Get
    End Property

    Public ReadOnly Property dni() As Int32
        Get
            Return pE.DNI
        End Get
    End Property

    Public ReadOnly Property superUser() As Boolean
        Get
            Return pE.MiCom.SUPERADMINISTRADOR
        End Get
    End Property

    Public ReadOnly Property fullName() As String
        Get
            Return pE.NombreCompleto
        End Get
    End Property

    Public ReadOnly Property firstName() As String
        Get
            Return pE.Nombre
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for a missing employee or alias, and otherwise the alias uppercased
    ''' and trimmed.
    ''' </summary>
    Public ReadOnly Property nbAlias() As String
        Get
            If pE Is Nothing Then Return String.Empty
            If pE.NbAlias Is Nothing Then Return String.Empty
            Return pE.NbAlias.ToUpper.Trim
        End Get
    End Property

    Public ReadOnly Property lastName() As String
        Get
            Return pE.Apellidos
        End Get
    End Property

    Public ReadOnly Property language() As String
        Get
            Return pE.Idioma
        End Get
    End Property

    Public ReadOnly Property culture() As String
        Get
            Return pE.CulturaPais
        End Get
    End Property

    ''' <summary>
    ''' Builds a new cCalcPuesto on every read, so two reads give different wrapper instances over
    ''' the same cPuesto.
    ''' </summary>
    Public ReadOnly Property job() As cCalcPuesto
        Get
            If pE Is Nothing Then Return Nothing
            If pE.Puesto Is Nothing Then Return Nothing
            Return New cCalcPuesto(pE.Puesto)
        End Get
    End Property

    Public ReadOnly Property area() As cCalcArea
        Get
            If pE Is Nothing Then Return Nothing
            If pE.AreaEmpleado Is Nothing Then Return Nothing
            Return New cCalcArea(pE.AreaEmpleado)
        End Get
    End Property

    ''' <summary>
    ''' The Spanish-named properties below forward to their English counterparts and share their
    ''' Nothing behaviour.
    ''' </summary>
    Public ReadOnly Property superUsuario() As Boolean
        Get
            Return superUser
        End Get
    End Property

    Public ReadOnly Property contrato() As Int32
        Get
            Return contract
        End Get
    End Property

    Public ReadOnly Property nombreCompleto() As String
        Get
            Return fullName
        End Get
    End Property

    Public ReadOnly Property nombre() As String
        Get
            Return firstName
        End Get
    End Property

    Public ReadOnly Property apellidos() As String
        Get
            Return lastName
        End Get
    End Property

    Public ReadOnly Property idioma() As String
        Get
            Return language
        End Get
    End Property

    Public ReadOnly Property cultura() As String
        Get
            Return culture
        End Get
    End Property

    Public ReadOnly Property puesto() As cCalcPuesto
        Get
            Return job
        End Get
    End Property

End Class

''' <summary>
''' Script view of a cCatalogFormulario: read-only state, field values, change checks, recalculation
''' and saving.
''' </summary>
Public Class cCalcForm

    Protected pF As cCatalogFormulario

    Public Sub New(ByVal aF As cCatalogFormulario)
        pF = aF
    End Sub

    ''' <summary>
    ''' Returning Nothing from a Boolean property yields False, so a missing form reads as disabled
    ''' and SoloLectura reads True.
    ''' </summary>
    Public ReadOnly Property enabled() As Boolean
        Get
            If pF Is Nothing Then Return Nothing
            Return Not pF.Formulario_Renderizado_En_Solo_Lectura
        End Get
    End Property

    Public ReadOnly Property id() As String
        Get
            If pF Is Nothing Then Return String.Empty
            Return pF.IdRegistroDatos
        End Get
    End Property

    Public ReadOnly Property parentId() As String
        Get
            If pF Is Nothing Then Return String.Empty
            Return pF.IdRegistroDatosPadre
        End Get
    End Property

    Public ReadOnly Property name() As String
        Get
            If pF Is Nothing Then Return String.Empty
            Return pF.Nombre.ToLower.Trim
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any entry in DatosFormulario reports check_HaCambiado. The loop stops at the
    ''' first one.
    ''' </summary>
    Public ReadOnly Property haschange() As Boolean
        Get
            If pF Is Nothing Then Return Nothing
            ' Before EstadoDecarga reaches 3, or without data, this returns Nothing, which reads
            ' as False for a Boolean.
            If pF.EstadoDecarga < 3 Then Return Nothing
            If pF.DatosFormulario Is Nothing Then Return Nothing

            Dim d As cDatoProceso

            ' Assigning the property name sets the default result. The explicit Return statements
            ' below decide the value actually returned.
            haschange = False
            For Each d In pF.DatosFormulario
                If d.check_HaCambiado Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Default property, so a script can index the form by field name to ask whether that one field
    ''' changed. An unknown name gives False.
    ''' </summary>
    Default Public ReadOnly Property gethaschange(ByVal nbcampo As String) As Boolean
        Get
            If pF Is Nothing Then Return Nothing
            If pF.EstadoDecarga < 3 Then Return Nothing
            If pF.DatosFormulario Is Nothing Then Return Nothing

            ' nbcampo must not be Nothing, since ToLower is called on it. The same holds for
            ' getValue, getField and setValue.
            nbcampo = nbcampo.ToLower.Trim

            If pF.DatosFormulario.Contains(nbcampo) = True Then
                Return CType(pF.DatosFormulario(nbcampo), cDatoProceso).check_HaCambiado
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Untyped property that returns the field's pObj2JSvalue. An unknown field, or a form that is
    ''' not yet loaded, gives Nothing.
    ''' </summary>
    Public ReadOnly Property getValue(ByVal nbcampo As String)
        Get
            If pF Is Nothing Then Return Nothing
            If pF.EstadoDecarga < 3 Then Return Nothing
            If pF.DatosFormulario Is Nothing Then Return Nothing

            nbcampo = nbcampo.ToLower.Trim

            If pF.DatosFormulario.Contains(nbcampo) = True Then
                Return CType(pF.DatosFormulario(nbcampo), cDatoProceso).pObj2JSvalue
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Looks the name up in CamposFormulario, not DatosFormulario, so a field can have a definition
    ''' here even when getValue finds no data for it.
    ''' </summary>
    Public ReadOnly Property getField(ByVal nbcampo As String) As cCalcCampoYDato
        Get
            If pF Is Nothing Then Return Nothing
            If pF.EstadoDecarga < 3 Then Return Nothing
            If pF.CamposFormulario Is Nothing Then Return Nothing

            nbcampo = nbcampo.ToLower.Trim

            If pF.CamposFormulario.Contains(nbcampo) = True Then
                Dim f As cCatalogProcesoCampo = pF.CamposFormulario(nbcampo)
                ' The wrapper gets the field definition and Nothing for the data.
                Return New cCalcCampoYDato(f, Nothing)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public WriteOnly Property setValue(ByVal nbcampo As String)
        Set(ByVal value As Object)
            If pF Is Nothing Then Exit Property
            If pF.DatosFormulario Is Nothing Then Exit Property

            nbcampo = nbcampo.ToLower.Trim
            ' find name
            If pF.DatosFormulario.Contains(nbcampo) = True Then
                Dim d As cDatoProceso
                Dim v As cDatoProceso


                d = pF.DatosFormulario(nbcampo)
                v = value

            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs the form's internal calculations. It returns True even when there is no form, so the
    ''' result never signals failure.
    ''' </summary>
    Public Function exeCalc() As Boolean
        If pF Is Nothing Then Return True

        pF.EjecucionInternaDeCalculos()
        Return True
    End Function


    ''' <summary>
    ''' This saves under the form's current record id, passing the fixed flags after validar as
    ''' they stand. A failed save raises cALVAVEXException with the save's error text and
    ''' AdicionalInfo "updateForm". False is returned only when there is no form.
    ''' </summary>
    Public Function updateForm(ByVal validar As Boolean) As Boolean
        Dim err As String

        If pF Is Nothing Then Return False

        err = String.Empty
        If pF.GuardarValoresDelFormulario_(pF.IdRegistroDatos, err, validar, False, False, False, False, "", "", True, False, True) Then
            Return True
        Else
            Throw New cALVAVEXException(err) With {.AdicionalInfo = "updateForm"}
        End If
    End Function

    ''' <summary>
    ''' Saves with validar set to True.
    ''' </summary>
    Public Function updateForm() As Boolean
        Return updateForm(True)
    End Function

    Public ReadOnly Property SoloLectura() As Boolean
        Get
            Return Not enabled
        End Get
    End Property

    Public ReadOnly Property padreId() As String
        Get
            Return parentId
        End Get
    End Property

    ''' <summary>
    ''' Repeats the logic of name rather than forwarding to it, so both must be changed together.
    ''' </summary>
    Public ReadOnly Property nombre() As String
        Get
            If pF Is Nothing Then Return String.Empty
            Return pF.Nombre.ToLower.Trim
        End Get
    End Property

    Public ReadOnly Property getCampo(ByVal nbcampo As String) As cCalcCampoYDato
        Get
            Return getField(nbcampo)
        End Get
    End Property
End Class

''' <summary>
''' This is a JavaScript-style Date API over cALVAVEXFecha, so scripts can call getDate,
''' setMonth and similar members.
''' </summary>
Public Class cCalcJSDate

    ''' <summary>
    ''' The initializer instance is replaced by every constructor.
    ''' </summary>
    Protected pFecha As New cALVAVEXFecha

    Public Sub New()
        pFecha = New cALVAVEXFecha
    End Sub

    ''' <summary>
    ''' Any input is handed to cALVAVEXFecha with the "dd/MM/yyyy" format. The parse overloads for
    ''' string, Long and Integer all come through here.
    ''' </summary>
    Public Sub New(ByVal aObject)
        pFecha = New cALVAVEXFecha(aObject, "dd/MM/yyyy", Nothing)
    End Sub

    Overloads Function ToString(ByVal format As String) As String
        Return pFecha.ToString(format)
    End Function

    Public Function getDate() As Int32
        Return pFecha.Dia
    End Function

    ''' <summary>
    ''' Returns the .NET DayOfWeek value, 0 for Sunday through 6 for Saturday.
    ''' </summary>
    Public Function getDay() As Integer
        Return pFecha.Fecha.DayOfWeek
    End Function

    Public Function getFullYear() As Integer
        Return pFecha.Anio
    End Function

    Public Function getHours() As Integer
        Return pFecha.Hora
    End Function

    Public Function getMilliseconds() As Integer
        Return pFecha.Fecha.Millisecond
    End Function

    Public Function getMinutes() As Integer
        Return pFecha.Minuto
    End Function

    Public Function getMonth() As Integer
        Return pFecha.Mes
    End Function

    Public Function getSeconds() As Integer
        Return pFecha.Segundo
    End Function

    ''' <summary>
    ''' Returns .NET ticks (100-nanosecond units since 1 January 0001), not JavaScript epoch
    ''' milliseconds. Only setTime reads this value back consistently.
    ''' </summary>
    Public Function getTime() As Long
        Return pFecha.Fecha.Ticks
    End Function

    ''' <summary>
    ''' The parse overloads leave this instance unchanged and return a new cCalcJSDate.
    ''' </summary>
    Public Function parse(ByVal cadena As String) As cCalcJSDate
        Return New cCalcJSDate(cadena)
    End Function

    Public Function parse(ByVal lngCadena As Long) As cCalcJSDate
        Return New cCalcJSDate(lngCadena)
    End Function

    Public Function parse(ByVal intCadena As Integer) As cCalcJSDate
        Return New cCalcJSDate(intCadena)
    End Function

    ''' <summary>
    ''' Each setter rebuilds the whole Date from the current parts with one part replaced.
    ''' Out-of-range results raise ArgumentOutOfRangeException instead of rolling over as JavaScript
    ''' does. For example, setFullYear(2023) on 29 February 2024 throws.
    ''' </summary>
    Public Sub setFullYear(ByVal Year As Int32)
        pFecha.Fecha = New Date(Year, _
                               pFecha.Fecha.Month, _
                               pFecha.Fecha.Day, _
                               pFecha.Fecha.Hour, _
                               pFecha.Fecha.Minute, _
                               pFecha.Fecha.Second, _
                               pFecha.Fecha.Millisecond)
    End Sub

    ''' <summary>
    ''' Month is passed straight to the Date constructor, so 1 to 12 is valid. setMonth(2) on 31
    ''' January throws, because 31 February does not exist.
    ''' </summary>
    Public Sub setMonth(ByVal Month As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                               Month, _
                               pFecha.Fecha.Day, _
                               pFecha.Fecha.Hour, _
                               pFecha.Fecha.Minute, _
                               pFecha.Fecha.Second, _
                               pFecha.Fecha.Millisecond)
    End Sub

    ''' <summary>
    ''' The day must exist in the current month. setDate(31) in April throws.
    ''' </summary>
    Public Sub setDate(ByVal Dia As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                                pFecha.Fecha.Month, _
                               Dia, _
                               pFecha.Fecha.Hour, _
                               pFecha.Fecha.Minute, _
                   pFecha.Fecha.Second, _
                   pFecha.Fecha.Millisecond)
    End Sub

    Public Sub setHours(ByVal Hour As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                                        pFecha.Fecha.Month, _
                                        pFecha.Fecha.Day, _
                                        Hour, _
                                    pFecha.Fecha.Minute, _
                                    pFecha.Fecha.Second, _
                                    pFecha.Fecha.Millisecond)
    End Sub

    Public Sub setMinutes(ByVal Minute As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                                        pFecha.Fecha.Month, _
                                        pFecha.Fecha.Day, _
                                        pFecha.Fecha.Hour, _
                                        Minute, _
                      pFecha.Fecha.Second, _
                      pFecha.Fecha.Millisecond)
    End Sub

    Public Sub setSeconds(ByVal Second As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                                        pFecha.Fecha.Month, _
                                        pFecha.Fecha.Day, _
                                        pFecha.Fecha.Hour, _
                                        pFecha.Fecha.Minute, _
                                        Second, _
                     pFecha.Fecha.Millisecond)
    End Sub

    Public Sub setMilliseconds(ByVal Millisecond As Int32)
        pFecha.Fecha = New Date(pFecha.Fecha.Year, _
                                    pFecha.Fecha.Month, _
                                    pFecha.Fecha.Day, _
                                    pFecha.Fecha.Hour, _
                                    pFecha.Fecha.Minute, _
                                    pFecha.Fecha.Second, _
                                Millisecond)
    End Sub

    ''' <summary>
    ''' Expects ticks as returned by getTime, so getTime followed by setTime restores the same
    ''' instant.
    ''' </summary>
    Public Sub setTime(ByVal Ticks As Long)
        pFecha.Fecha = New Date(Ticks)
    End Sub

End Class

''' <summary>
''' Holds a script error's message and detail, an optional JScript error object, and a flag for
''' skipping the exception.
''' </summary>
Public Class cCalcJSError

    Protected pMensaje As String = String.Empty
    Protected pDetalle As String = String.Empty
    Protected pOmitirExcepcion As Boolean = False
    Protected pException As Object = Nothing

    Public Property exception() As Object
        Get
            Return pException
        End Get
        Set(ByVal value As Object)
            ' The value is stored before the cast. A value that is not a JScript ErrorObject then
            ' raises InvalidCastException with pException already replaced.
            pException = value
            Dim aObjError As Microsoft.JScript.ErrorObject
            aObjError = CType(value, Microsoft.JScript.ErrorObject)
            Microsoft.JScript.ErrorObject.ToException(aObjError)
        End Set
    End Property

    Public Property alert() As String
        Get
            Return pMensaje
        End Get
        Set(ByVal value As String)
            pMensaje = value
        End Set
    End Property


    Public Property description() As String
        Get
            Return pDetalle
        End Get
        Set(ByVal value As String)
            pDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' False only when cUtilCadena.IsNull holds for both pMensaje and pDetalle. Either one alone
    ''' makes this True.
    ''' </summary>
    Public ReadOnly Property isErr() As Boolean
        Get
            Return Not (cUtilCadena.IsNull(pMensaje) And cUtilCadena.IsNull(pDetalle))
        End Get
    End Property

    ''' <summary>
    ''' Puts the fixed header, the message and the detail on three lines separated by vbNewLine.
    ''' </summary>
    Public ReadOnly Property fullTrace() As String
        Get
            Return "¬Error de ejecución del script" & vbNewLine & pMensaje & vbNewLine & pDetalle
        End Get
    End Property

    ''' <summary>
    ''' Only stored here. Whatever honours it reads skipException.
    ''' </summary>
    Public Property skipException() As Boolean
        Get
            Return pOmitirExcepcion
        End Get
        Set(ByVal value As Boolean)
            pOmitirExcepcion = value
        End Set
    End Property

    ''' <summary>
    ''' mensaje and detalle forward to alert and description.
    ''' </summary>
    Public Property mensaje() As String
        Get
            Return alert
        End Get
        Set(ByVal value As String)
            alert = value
        End Set
    End Property

    Public Property detalle() As String
        Get
            Return description
        End Get
        Set(ByVal value As String)
            description = value
        End Set
    End Property

End Class

''' <summary>
''' Read-only view of a cPuesto. Neither getter checks for a missing cPuesto.
''' </summary>
Public Class cCalcPuesto

    Protected pP As cPuesto

    Public Sub New(ByVal aPuesto As cPuesto)
        pP = aPuesto
    End Sub

    Public ReadOnly Property id() As Int32
        Get
            Return pP.Id
        End Get
    End Property

    Public ReadOnly Property name() As String
        Get
            Return pP.Nombre
        End Get
    End Property

    Public ReadOnly Property nombre() As String
        Get
            Return name
        End Get
    End Property

End Class

''' <summary>
''' Base for script results tied to a repository. It keeps the cRepositorio given at construction
''' for subclasses.
''' </summary>
Public Class cCalcResultadoScript_Repositorio
    Inherits cCalcResultadoScript

    Protected pRep As cRepositorio

    Public Sub New(ByVal aRep As cRepositorio)
        pRep = aRep
    End Sub

End Class

Public Class cCalcResultadoScript_Repositorio_NBFormulario
    Inherits cCalcResultadoScript_Repositorio

    Protected pNombre As String = String.Empty
    Protected pButtonId As String = String.Empty

    Public Sub New(ByVal aRep As cRepositorio)
        MyBase.New(aRep)
    End Sub

    ''' <summary>
    ''' The result counts as empty while no form name has been set.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return cUtilCadena.IsNull(pNombre)
        End Get
    End Property

    ''' <summary>
    ''' Forwards to formName, so overriding formName in a subclass also changes what nombre reads
    ''' and writes.
    ''' </summary>
    Public Overridable Property nombre() As String
        Get
            Return formName
        End Get
        Set(ByVal value As String)
            formName = value
        End Set
    End Property

    Public Overridable Property formName() As String
        Get
            Return pNombre
        End Get
        Set(ByVal value As String)
            pNombre = value
        End Set
    End Property

    Public Overridable Property buttonId() As String
        Get
            Return pButtonId
        End Get
        Set(ByVal value As String)
            pButtonId = value
        End Set
    End Property
End Class


Public Class cCalcResultadoScript_Repositorio_SQLIdFormulario
    Inherits cCalcResultadoScript_Repositorio

    Protected pId As String = String.Empty

    Public Sub New(ByVal aRep As cRepositorio)
        MyBase.New(aRep)
    End Sub

    ''' <summary>
    ''' Empty while no form id has been set. id forwards to formId in the same way nombre forwards
    ''' to formName.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return cUtilCadena.IsNull(pId)
        End Get
    End Property

    Public Overridable Property formId() As String
        Get
            Return pId
        End Get
        Set(ByVal value As String)
            pId = value
        End Set
    End Property

    Public Overridable Property id() As String
        Get
            Return formId
        End Get
        Set(ByVal value As String)
            formId = value
        End Set
    End Property
End Class

''' <summary>
''' Access result whose IsNull is always False, so callers treat it as set even with every value
''' still 0 or False.
''' </summary>
Public Class cCalcResultadoScript_Repositorio_SQLAcceso
    Inherits cCalcResultadoScript_Repositorio

    Protected pLectura As Integer = 0
    Protected pEdicion As Integer = 0
    Protected pAlta As Integer = 0
    ''' <summary>
    ''' pBorrado and pRefresh are Boolean behind Integer properties. Any nonzero value stores True
    ''' and reads back as -1. For example, borrar = 5 reads -1, and borrar = 0 reads 0.
    ''' </summary>
    Protected pBorrado As Boolean = False
    Protected pRefresh As Boolean = False

    Public Sub New(ByVal aRep As cRepositorio)
        MyBase.New(aRep)
    End Sub

    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Property visible() As Integer
        Get
            Return pLectura
        End Get
        Set(ByVal value As Integer)
            pLectura = value
        End Set
    End Property

    Public Overridable Property enabled() As Integer
        Get
            Return pEdicion
        End Get
        Set(ByVal value As Integer)
            pEdicion = value
        End Set
    End Property

    Public Overridable Property alta() As Integer
        Get
            Return pAlta
        End Get
        Set(ByVal value As Integer)
            pAlta = value
        End Set
    End Property

    Public Overridable Property borrar() As Integer
        Get
            Return pBorrado
        End Get
        Set(ByVal value As Integer)
            pBorrado = value
        End Set
    End Property

    Public Overridable Property refrescar() As Integer
        Get
            Return pRefresh
        End Get
        Set(ByVal value As Integer)
            pRefresh = value
        End Set
    End Property

End Class


''' <summary>
''' Presentation result: title, tooltip, extended title, description, image and CSS class.
''' </summary>
Public Class cCalcResultadoScript_Repositorio_SQLTitulo
    Inherits cCalcResultadoScript_Repositorio

    Protected pTitulo As String = String.Empty
    Protected pTooltip As String = String.Empty
    Protected pTituloExtendido As String = String.Empty
    Protected pDescripcion As String = String.Empty
    Protected pImagen As String = String.Empty
    Protected pCssClass As String = String.Empty

    Public Sub New(ByVal aRep As cRepositorio)
        MyBase.new(aRep)
    End Sub

    ''' <summary>
    ''' Only the title decides emptiness. A result with just a tooltip or image set still reports
    ''' IsNull.
    ''' </summary>
    Public Overrides ReadOnly Property IsNull() As Boolean
        Get
            Return cUtilCadena.IsNull(pTitulo)
        End Get
    End Property

    Public Overridable Property title() As String
        Get
            Return pTitulo
        End Get
        Set(ByVal value As String)
            pTitulo = value
        End Set
    End Property

    Public Overridable Property tooltip() As String
        Get
            Return pTooltip
        End Get
        Set(ByVal value As String)
            pTooltip = value
        End Set
    End Property

    Public Overridable Property extendedTitle() As String
        Get
            Return pTituloExtendido
        End Get
        Set(ByVal value As String)
            pTituloExtendido = value
        End Set
    End Property

    Public Overridable Property description() As String
        Get
            Return pDescripcion
        End Get
        Set(ByVal value As String)
            pDescripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to image. descripcion, tituloExtendido and titulo below forward to their English
    ''' properties likewise.
    ''' </summary>
    Public Overridable Property imagen() As String
        Get
            Return image
        End Get
        Set(ByVal value As String)
            image = value
        End Set
    End Property

    Public Overridable Property image() As String
        Get
            Return pImagen
        End Get
        Set(ByVal value As String)
            pImagen = value
        End Set
    End Property

    Public Overridable Property cssClass() As String
        Get
            Return pCssClass
        End Get
        Set(ByVal value As String)
            pCssClass = value
        End Set
    End Property

    Public Overridable Property descripcion() As String
        Get
            Return description
        End Get
        Set(ByVal value As String)
            description = value
        End Set
    End Property

    Public Overridable Property tituloExtendido() As String
        Get
            Return extendedTitle
        End Get
        Set(ByVal value As String)
            extendedTitle = value
        End Set
    End Property

    Public Overridable Property titulo() As String
        Get
            Return title
        End Get
        Set(ByVal value As String)
            title = value
        End Set
    End Property

End Class
