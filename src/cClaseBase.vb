' Provides base classes that turn exceptions or messages into cALVAVEXException, tag them with the
' class name, keep the text as the last error, log them and rethrow unless told not to. cClaseBase
' only stores and throws. cClaseBaseConBd adds a connection and logs through cLoggerBD.
' cClaseBaseConCCom takes its connection from a cComunArea and logs through it. TrataError
' overloads build the exception and pass it to the overridable pTrataError, so subclasses change
' where errors go without changing callers.
Imports System.Xml.Serialization
Imports _Comunes

<Serializable()> Public Class cClaseBase

    Protected pUltimoError As String = String.Empty

#Region "Miembros Sahred para facilitar el debug."

    ' Copia cutre del metodo homonimo de cUtilCadena para evitar el uso de la DLL de Comunes 
    ' y que pueda utilizarse esta clase en aplicaciones offline.
    Public Shared Function eEnum2List(ByVal values As Array) As SortedList(Of String, String)
        ' Maps each enum value to key = its number and text = "[number] Name", e.g. a member Rol =
        ' 2 gives key "2" and text "[2] Rol". Keys sort as strings, so "10" comes before "2", and
        ' two names sharing one number make Add throw.
        Dim res As New SortedList(Of String, String)
        For Each val As Object In values
            res.Add(CInt(val).ToString, "[" & CInt(val).ToString & "] " & val.ToString)
        Next
        Return res
    End Function
#End Region

#Region "TrataError"

    ' <param name="MensajeAlUsuario">Si "MensajeAlUsuario" es distinto de null, omitiendo el nivel de seguridad a
    ' personalizar el nivel de seguridad de acuerdo con las
    ' necesidades de cada página web. 
    Protected Overridable Sub TrataError(ByRef Ex As System.Exception, _
            Optional ByVal AdicionalInfo As String = "", Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        ' A Nothing exception is ignored. AdicionalInfo gets the full type name as prefix, e.g.
        ' "Ns.cCliente:LoadXId", and the wrapped exception goes to pTrataError, which subclasses
        ' override to add logging.
        If Ex Is Nothing Then Return
        Dim aAlvavexEx As cALVAVEXException = New cALVAVEXException(Ex, MensajeAlUsuario)
        aAlvavexEx.AdicionalInfo = pAuxNombreClase(Me) & ":" & AdicionalInfo
        pTrataError(aAlvavexEx, OmitirExcepcion)
    End Sub
    Protected Overridable Sub TrataError(ByRef Ex As System.Exception, ByVal aCom As cComunArea, _
            Optional ByVal AdicionalInfo As String = "", Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        If Ex Is Nothing Then Return
        ' An empty MensajeAlUsuario is replaced by the area's default user message. IIf evaluates
        ' both branches, so aCom must not be Nothing even when a message is supplied.
        Dim aAlvavexEx As cALVAVEXException = New cALVAVEXException(Ex, IIf(cUtilCadena.IsNull(MensajeAlUsuario), aCom.MensajeErrorUsuario, MensajeAlUsuario))
        aAlvavexEx.AdicionalInfo = pAuxNombreClase(Me) & ":" & AdicionalInfo
        pTrataError(aAlvavexEx, aCom, OmitirExcepcion)
    End Sub
    Public Overridable Sub TrataError(ByVal MensajeError As String, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        ' Same tagging as the exception overload, for errors found without an exception.
        Dim aAlvavexEx As cALVAVEXException = New cALVAVEXException(MensajeError, MensajeAlUsuario)
        aAlvavexEx.AdicionalInfo = pAuxNombreClase(Me) & ":" & AdicionalInfo
        pTrataError(aAlvavexEx, OmitirExcepcion)
    End Sub
    Public Overridable Sub TrataError(ByVal MensajeError As String, ByVal aCom As cComunArea, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)

        ' As in the exception overload, IIf reads aCom.MensajeErrorUsuario in every case, so aCom
        ' is required.
        Dim aAlvavexEx As cALVAVEXException = New cALVAVEXException(MensajeError, IIf(cUtilCadena.IsNull(MensajeAlUsuario), aCom.MensajeErrorUsuario, MensajeAlUsuario))
        aAlvavexEx.AdicionalInfo = pAuxNombreClase(Me) & ":" & AdicionalInfo
        pTrataError(aAlvavexEx, aCom, OmitirExcepcion)
    End Sub
    'Implementation has to run in 2 steps because the logging of the exception depend on the runtime (Comunes.DLL vs Apunte.DLL):
    '1) Déclassation (by reaching the Comunes.DLL level)
    '2) Logging (by reaching the Apunte.DLL level)
    Protected Overridable Sub pTrataError(ByVal aAlvavexEx As cALVAVEXException, Optional ByVal OmitirExcepcion As Boolean = False)
        ' The detail text is kept in pUltimoError before any throw, so UltimoError is readable
        ' when OmitirExcepcion suppresses it. Without that flag the exception is rethrown, so
        ' lines after a TrataError call in a Catch run only when an override or the flag prevents
        ' the throw.
        If aAlvavexEx Is Nothing Then Return
        Me.pUltimoError = aAlvavexEx.ToString(True)
        If Not OmitirExcepcion Then
            Throw aAlvavexEx

        End If
    End Sub
    Protected Overridable Sub pTrataError(ByVal aAlvavexEx As cALVAVEXException, ByVal aCom As cComunArea, Optional ByVal OmitirExcepcion As Boolean = False)
        If aAlvavexEx Is Nothing Then Return
        ' Database logging happens only when the area enables CONFIG_LOGBD. The current IdLog is
        ' passed to the logger, and the id it returns replaces it.
        If aCom IsNot Nothing AndAlso aCom.Habilitado("CONFIG_LOGBD") Then
            Dim AuxLoggerBD As cLoggerPlan = New cLoggerPlan(aCom)
            aAlvavexEx.IdLog = AuxLoggerBD.Log(aAlvavexEx.ToString(True), "ERROR", aCom, aAlvavexEx.IdLog, "", "")
        End If
        ' Detail level follows aCom.ModoMensajeErrorAvanzado; with no area the full detail is
        ' kept.
        Me.pUltimoError = aAlvavexEx.ToString(If(aCom IsNot Nothing, aCom.ModoMensajeErrorAvanzado, True))
        If Not OmitirExcepcion Then
            Throw aAlvavexEx

        End If
    End Sub

#End Region

    Public Overridable ReadOnly Property UltimoError() As String
        Get
            Return Me.pUltimoError
        End Get
    End Property

    Public ReadOnly Property NombreClase() As String
        Get
            Return pAuxNombreClase(Me)
        End Get
    End Property

    ' Cadenas estandarizadas para el Log
    ' Las vamos a usar también par agenera códigos de error.
    'The strings returned by these functions have to follow the policy defined by cALVAVEXException.PrefijoDeNDbgInfo.

#Region "DbgInfo"

    ''' <summary>
    ''' The class name and method are joined by "|", e.g. "Ns.cCliente|LoadXId"; the overloads below
    ''' append parameter values in parentheses.
    ''' </summary>
    Public Function DbgInfo(ByVal Fname As String) As String
        Return NombreClase & "|" & Fname
    End Function
    Public Function DbgInfo(ByVal Fname As String, ByVal aParamValue As Object) As String
        Return DbgInfo(Fname) & "(" & NDbgInfoAux(aParamValue) & ")"
    End Function
    ''' <summary>
    ''' Values are joined with commas and each Nothing becomes empty text, so ("F", "a", Nothing,
    ''' "c") gives "...|F(a,,c)". A Nothing array gives the bare form.
    ''' </summary>
    Public Function DbgInfo(ByVal Fname As String, ByVal ParamArray aParamValues() As Object) As String
        If aParamValues Is Nothing Then Return DbgInfo(Fname)
        Dim res As String = DbgInfo(Fname) & "("
        For i As Integer = 0 To aParamValues.Length - 1
            If i > 0 Then res &= ","
            res &= NDbgInfoAux(aParamValues(i))
        Next
        Return res & ")"
    End Function
    Protected Function NDbgInfoAux(ByVal aParamValue As Object) As String
        If aParamValue Is Nothing Then Return String.Empty
        Return aParamValue.ToString
    End Function

    Protected Shared Function pAuxNombreClase(ByRef ContainerClass As Object) As String
        ' Uses the runtime type, namespace included, so an inherited member reports the subclass
        ' name.
        Return ContainerClass.GetType.ToString
    End Function


#End Region

#Region "Shared TrataError"

    ' Comunes -> apunte
    Protected Overloads Shared Function TrataErrorSTATIC(ByVal Excepcion As System.Exception, ByVal AdicionalInfo As String, Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException
        ' Shared form for code without an instance. AdicionalInfo is used as given, with no
        ' class-name prefix, and the exception is returned only when OmitirExcepcion suppresses
        ' the throw.
        Dim Ex As New cALVAVEXException(Excepcion)
        Ex.AdicionalInfo = AdicionalInfo
        If Not OmitirExcepcion Then
            Throw Ex
        End If
        Return Ex
    End Function

    ' Comunes -> apunte
    Protected Overloads Shared Function TrataErrorSTATIC(ByVal Excepcion As System.Exception, ByVal aBd As cBaseDatos, ByVal AdicionalInfo As String, _
          Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException

        Dim Ex As New cALVAVEXException(Excepcion)
        Ex.AdicionalInfo = AdicionalInfo

        ' Logging is attempted only on an open connection, so errors raised while the database is
        ' closed or absent are thrown without a log entry.
        If Not aBd Is Nothing AndAlso aBd.Estado = ConnectionState.Open Then
            Dim z As New cLoggerBD(aBd)
            z.Log(Ex, "ERROR", "", "")
        End If

        If Not OmitirExcepcion Then
            Throw Ex
        End If
        Return Ex
    End Function

    ' Comunes -> apunte
    Public Overloads Shared Function TrataErrorSTATIC(ByVal Excepcion As System.Exception, ByVal aCom As cComunArea, ByVal AdicionalInfo As String,
            Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException

        ' The user message comes from the area when one is given and is empty otherwise; logging
        ' is left to aCom.Log.
        Dim Ex As New cALVAVEXException(Excepcion, If(aCom IsNot Nothing, aCom.MensajeErrorUsuario, String.Empty))
        Ex.AdicionalInfo = AdicionalInfo
        If aCom IsNot Nothing Then
            aCom.Log(Ex)
        End If
        If Not OmitirExcepcion Then
            Throw Ex
        End If
        Return Ex
    End Function
    Public Overloads Shared Function TrataErrorSTATIC(ByVal MensajeError As String, ByVal aCom As cComunArea, ByVal AdicionalInfo As String, _
        Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException

        ' The message is first translated through aCom.GetWord, so aCom must not be Nothing here.
        ' The result is then wrapped once more by the exception overload.
        Dim Ex As Exception = New cALVAVEXException(New System.Exception(aCom.GetWord(MensajeError, Nothing)))
        Return TrataErrorSTATIC(Ex, aCom, AdicionalInfo, OmitirExcepcion)
    End Function

    ' Comunes -> apunte
    Public Overloads Shared Function TrataErrorSTATIC(ByVal MensajeError As String, ByVal AdicionalInfo As String, _
        Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException

        ' This form has no logging target, so it only wraps and then throws or returns.
        Dim Ex As cALVAVEXException = New cALVAVEXException(New System.Exception(MensajeError))
        Return TrataErrorSTATIC(Ex, AdicionalInfo, OmitirExcepcion)
    End Function

    ' Comunes -> apunte
    Public Overloads Shared Function TrataErrorSTATIC(ByVal MensajeError As String, ByVal aBd As cBaseDatos, ByVal AdicionalInfo As String, _
        Optional ByVal OmitirExcepcion As Boolean = False) As cALVAVEXException

        ' Delegates to the database overload, so the error is logged when aBd is open.
        Dim Ex As cALVAVEXException = New cALVAVEXException(New System.Exception(MensajeError))
        Return TrataErrorSTATIC(Ex, aBd, AdicionalInfo, OmitirExcepcion)
    End Function
#End Region

End Class
<Serializable()> Public Class cClaseBaseConBd
    Inherits cClaseBase
    ''' <summary>
    ''' Shared connection; the copy constructor reuses the same object instead of opening another.
    ''' </summary>
    Protected pBaseDatos As cBaseDatos
    ''' <summary>
    ''' When False, both Log and pTrataError skip writing to the database.
    ''' </summary>
    Public LogEnBaseDeDatos As Boolean = True

    Public Sub New(ByRef BD As cBaseDatos)
        pBaseDatos = BD
    End Sub
    Public Sub New(ByVal Copia As cClaseBaseConBd)
        pBaseDatos = Copia.pBaseDatos
    End Sub
    Public Overridable ReadOnly Property BaseDatos() As cBaseDatos
        Get
            Return pBaseDatos
        End Get
    End Property

    Public Overridable Function Log(ByVal Texto As String, ByVal Tipo As String) As String
        If Not LogEnBaseDeDatos Then
            Return String.Empty
        End If
        Dim Logger As New cLoggerBD(BaseDatos)
        ' Returns whatever cLoggerBD.Log returns; with logging off nothing is written and empty
        ' text is returned.
        Return Logger.Log(Texto, Tipo, 0, "", "", "")
    End Function

    ' Comunes -> apunte
    'Implementation has to run in 2 steps because the logging of the exception depend on the runtime (Comunes.DLL vs Apunte.DLL):
    '1) Déclassation (by reaching the Comunes.DLL level)
    '2) Logging (by reaching the Apunte.DLL level)
    Protected Overrides Sub pTrataError(ByVal aAlvavexEx As cALVAVEXException, Optional ByVal OmitirExcepcion As Boolean = False)
        If aAlvavexEx Is Nothing Then Return
        Me.pUltimoError = aAlvavexEx.ToString(True)

        ' Logging needs both a connection and the flag. IdLog is passed in and replaced by the id
        ' the logger returns, and then the exception is rethrown unless OmitirExcepcion is set.
        If Not pBaseDatos Is Nothing AndAlso LogEnBaseDeDatos Then
            Dim LoggerBD = New cLoggerBD(BaseDatos)
            aAlvavexEx.IdLog = LoggerBD.Log(aAlvavexEx.ToString(True), "ERROR", 0, "", aAlvavexEx.IdLog, "")
        End If

        If Not OmitirExcepcion Then
            Throw aAlvavexEx

        End If
    End Sub


    Public Overridable Function ToXmlSerializable() As Object
        ' Nothing here means the object offers no XML-serializable form.
        Return Nothing

    End Function
    Public Overridable ReadOnly Property NewQueryGen As cQueryGen
        Get
            ' Each read creates a new generator, so state set on one instance is not seen by the
            ' next read.
            Return BaseDatos.NewQueryGenerator()
        End Get
    End Property

End Class

<Serializable()> Public Class cClaseBaseConCCom
    Inherits cClaseBaseConBd

    Protected pComunArea As cComunArea

    ''' <summary>
    ''' The database is the area's own, so BaseDatos and MiCom.BaseDatos are one connection.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        ' A Nothing area yields a Nothing connection instead of failing, but members that read
        ' MiCom still need an area.
        MyBase.New(If(aCom Is Nothing, Nothing, aCom.BaseDatos))
        pComunArea = aCom
    End Sub

    Public Overrides Function Log(ByVal Texto As String, ByVal Tipo As String) As String
        If Not LogEnBaseDeDatos Then
            Return String.Empty
        End If
        ' Goes through the area's logger instead of cLoggerBD.
        Log = MiCom.Log(Texto, Tipo, "", "")
    End Function


    Public Property MiCom() As cComunArea
        Get
            Return pComunArea
        End Get
        Set(ByVal value As cComunArea)
            pComunArea = value
        End Set
    End Property

    ' Comunes -> apunte
    Protected Overrides Sub pTrataError(ByVal aAlvavexEx As cALVAVEXException, Optional ByVal OmitirExcepcion As Boolean = False)
        ' Forwards to the cClaseBase overload that takes an area, so errors are logged by
        ' cLoggerPlan under CONFIG_LOGBD rather than by cLoggerBD, and LogEnBaseDeDatos is not
        ' consulted.
        MyBase.pTrataError(aAlvavexEx, MiCom, OmitirExcepcion)
    End Sub

    ' Comunes -> apunte
    Protected Overrides Sub TrataError(ByRef Ex As System.Exception, ByVal aCom As cComunArea, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        ' Fills the default user message from aCom before the base call; IIf reads
        ' aCom.MensajeErrorUsuario even when a message is given, so aCom must be set.
        MyBase.TrataError(Ex, aCom, AdicionalInfo, IIf(cUtilCadena.IsNull(MensajeAlUsuario), aCom.MensajeErrorUsuario, MensajeAlUsuario), OmitirExcepcion)
    End Sub

    ' Comunes -> apunte
    Protected Overrides Sub TrataError(ByRef Ex As System.Exception, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        ' Takes the default user message from MiCom, which IIf reads in every case, so MiCom must
        ' be set when this runs.
        MyBase.TrataError(Ex, AdicionalInfo, IIf(cUtilCadena.IsNull(MensajeAlUsuario), MiCom.MensajeErrorUsuario, MensajeAlUsuario), OmitirExcepcion)
    End Sub

    ' Comunes -> apunte
    '<param name="MensajeAlUsuario">Si "MensajeAlUsuario" es distinto de null, omitiendo el nivel de seguridad a
    ' personalizar el nivel de seguridad de acuerdo con las
    ' necesidades de cada página web. 
    Public Overrides Sub TrataError(ByVal MensajeError As String, ByVal aCom As cComunArea, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)

        MyBase.TrataError(MensajeError, aCom, AdicionalInfo, IIf(cUtilCadena.IsNull(MensajeAlUsuario), aCom.MensajeErrorUsuario, MensajeAlUsuario), OmitirExcepcion)

    End Sub
    Public Overrides Sub TrataError(ByVal MensajeError As String, Optional ByVal AdicionalInfo As String = "",
            Optional ByVal MensajeAlUsuario As String = "", Optional ByVal OmitirExcepcion As Boolean = False)
        ' Unlike the IIf overloads, If short-circuits here, so MiCom is read only when
        ' MensajeAlUsuario is empty.
        MyBase.TrataError(MensajeError, AdicionalInfo, If(cUtilCadena.IsNull(MensajeAlUsuario), MiCom.MensajeErrorUsuario, MensajeAlUsuario), OmitirExcepcion)
    End Sub


End Class


<Serializable()> Public Class cCliente
    Inherits cClaseBaseConBd

    ''' <summary>
    ''' CIF is not filled by LoadXRow, so after a load it keeps its previous value.
    ''' </summary>
    Public Id As String = String.Empty
    Public RazonSocial As String = String.Empty
    Public CIF As String = String.Empty

    ' Comunes -> apunte
    Public Sub New(ByVal BD As cBaseDatos)
        MyBase.New(BD)
    End Sub

    ' Comunes -> apunte
    Public Function LoadXId(ByVal aIdCliente As String) As Boolean
        Try
            ' Looks up the CLIENTE row by ID as text and hands the result to LoadXRow. The DbgInfo
            ' string tags the query with the method name and id.
            Return LoadXRow(BaseDatos.Select_AllColumnsXId("CLIENTE", -1, "ID", aIdCliente, cQueryGen.eTipoDato.Texto, -1, CDebugItem.eTipoCodigo.Cliente, DbgInfo("LoadXId", aIdCliente)))
        Catch ex As Exception
            TrataError(ex, "LoadXId")
            Return False
        End Try
    End Function

    ' Comunes -> apunte
    Public Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        Try
            ' An empty result returns False and leaves the fields as they were; otherwise only the
            ' current row is read.
            If Sel.EOF() Then Return False
            Id = Sel.Campo("Id").ToString
            RazonSocial = Sel.Campo("RazonSocial").ToString
            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function

End Class
