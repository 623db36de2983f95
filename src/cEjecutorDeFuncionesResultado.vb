' Runs the functions attached to the results of a calculated action by looping over a
' cCalculoAccionResultados and dispatching each result on its TiPoFuncion. The handlers can call a
' method in a DLL, start a program, request a URL, download a file into a form's file field,
' advance a process, import an Excel file, press a form button, evaluate a rule, refresh static
' variables or the XML schema, or create a macro agenda. EjecutarFuncionesResultado runs the batch
' on the server, joins the messages and stops early when Continuar turns False.
' EjecutarFuncionesResultadoAsincronas runs the same handlers but wraps the result in a JavaScript
' try/catch for the client. Continuar, RutaTmpFiles and the list of pressed button keys are the
' instance state, and the list is copied into the nested executor that runs a button's functions.
Imports _PWResources
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cCadenaDeCaracteresAscii
Imports Microsoft.JScript.Vsa
Imports System.Web
Imports System.IO
Imports _UtilDll.cUtilDll
Imports System.Net
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Permissions
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel

''' <summary>
''' Esta clase ejecuta las acciones de las funciones dentro de una acción
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class cEjecutorDeFuncionesResultado
    Inherits cClaseBaseConCCom

#Region " Propiedades para devolver "
    ''' <summary>
    ''' Set to True at the start of each batch and passed ByRef into every per-result call; after a
    ''' synchronous batch, False means a handler stopped the chain before the last result.
    ''' </summary>
    Public Continuar As Boolean = True
#End Region
    ''' <summary>
    ''' Temporary files folder received at construction; it is passed to cProceso.sAvanzarProceso_
    ''' and cInterfaceExcelPlan and copied into nested button executors.
    ''' </summary>
    Public RutaTmpFiles As String = String.Empty
    ''' <summary>
    ''' Optional schema; when it is Nothing, MiEsquemaXML falls back to the schema held by MiCom.
    ''' </summary>
    Protected pEsquemaXML As cSys_EsquemaXMLBase

#Region " Declaraciones "
    ''' <summary>
    ''' JavaScript statement that throws the string 'fin'; the catch appended by
    ''' EjecutarFuncionesResultadoAsincronas shows no alert for exactly that value, so throwing it
    ''' ends the remaining client script silently.
    ''' </summary>
    Protected Const ThrowJSException As String = " throw 'fin'; "
    ''' <summary>
    ''' Holds keys "agenda|proceso|id" of buttons already pressed through this instance and the
    ''' executors that run it nested.
    ''' </summary>
    Protected pControlRecursividadParaExecButton As New List(Of String)
#End Region

#Region " Constructor "
    ''' <summary>
    ''' MiCom, which every handler below uses for logging, words, configuration and services, comes
    ''' from the base class that receives aCom.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea, ByVal aRutaTmpfiles As String, Optional ByVal aEsquemaXML As cSys_EsquemaXMLBase = Nothing)
        MyBase.New(aCom)
        RutaTmpFiles = aRutaTmpfiles
        pEsquemaXML = aEsquemaXML
    End Sub
#End Region

    ''' <summary>
    ''' Esquema del xml con el que se calcularon los resultados
    ''' </summary>
    ''' <remarks></remarks>
    Overridable ReadOnly Property MiEsquemaXML() As cSys_EsquemaXMLBase
        Get
            ' No value is cached here: each access with no schema of its own reads MiCom's schema
            ' again.
            If pEsquemaXML Is Nothing Then
                Return MiCom.MiEsquemaXML
            Else
                Return pEsquemaXML
            End If
        End Get
    End Property

#Region "Función que se usa para acciones asincronas al ejecutarlas de manera lazy (Scripts antes carga de página"

    ''' <summary>
    ''' Para las acciones asincronas devolvemos el script para que lo ejecute el cliente
    ''' </summary>
    ''' <param name="aResultados"></param>
    ''' <param name="aMensaje"></param>
    ''' <returns>
    ''' Para las ejecutadas en el servidor lo ejecuta y en el caso del javascript lo agrega a un mensaje
    ''' </returns>
    ''' <remarks></remarks>
    Overridable Function EjecutarFuncionesResultadoAsincronas(ByVal aResultados As cCalculoAccionResultados, ByRef aMensaje As String, ByVal url As String) As String
        Try
            ' The script opens a try block here; the loop appends each fragment inside it and the
            ' final append closes it with the catch.
            Dim ScriptAsinrono As String = "try { var ok=true; "
            MiCom.Log("EjecutarFuncionesResultadoAsincronas", "TRAZA", "", "")
            ' The message and Continuar are reset so a reused instance carries nothing over from
            ' an earlier batch.
            aMensaje = String.Empty
            Continuar = True
            ' With no results or no functions the client gets an empty script, so not even
            ' HidePantallaEnEspera is called.
            If aResultados Is Nothing Then Return String.Empty
            If Not aResultados.ContieneFunciones Then Return String.Empty
            For Each aResultadoAccion As cAccionResultadoCalculo In aResultados.Resultados 'Ejecutamos cada una de las funciones 
                Dim LocalMenn = String.Empty
                ' Unlike the synchronous loop, this loop stops only on a non-empty aMensaje;
                ' Continuar is updated by the call but never tested here.
                LocalMenn = EjecutarFuncionResultadoAsincrona(aResultadoAccion, aMensaje, Continuar, url)
                ' On the first failure the message goes through cUtilCadena.AddError and an empty
                ' script is returned, dropping the fragments already collected; the server-side
                ' work of earlier results has already been done.
                If cUtilCadena.IsNotNull(aMensaje) Then
                    aMensaje = cUtilCadena.AddError(aMensaje)
                    Return String.Empty
                Else 'Si el resultado es OK no vemos si hay que ejecutar la siguiente
                    ScriptAsinrono &= LocalMenn
                End If
            Next
            ' The catch alerts any thrown value other than 'fin', and HidePantallaEnEspera runs
            ' after the try/catch either way; with no fragments the whole script is "try { var
            ' ok=true; } catch (ex) { if (ex !='fin' ) alert(ex.message) };
            ' HidePantallaEnEspera(); ".
            ScriptAsinrono &= "} catch (ex) { if (ex !='fin' ) alert(ex.message) }; HidePantallaEnEspera(); "
            Return ScriptAsinrono

        Catch ex1 As Exception
            ' The exception text is both the message and the returned string, so a caller tells
            ' this case apart from a script only by the non-empty aMensaje.
            aMensaje = ex1.Message
            Me.TrataError(ex1, "EjecutarFuncionesResultadoAsincronas", "", False)
            Return aMensaje
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Ejecuta cada una de las funciones de la acción
    ''' </summary>
    ''' <param name="aResultados">Los resultados de la acción</param>
    ''' <returns>True si todo Ok</returns>
    ''' <remarks>Una acción puede tener varios resultados. Cada uno de ellos ejecutará alguna/s funciones. Como parámetros de llamada acepta la acción, ...</remarks>
    Overridable Function EjecutarFuncionesResultado(ByVal aResultados As cCalculoAccionResultados, ByRef aMensaje As String) As Boolean
        Try
            MiCom.Log("EjecutarFuncionesResultado", "TRAZA", "", "")
            aMensaje = String.Empty
            ' bResult starts True and is combined with each handler's result, so a single failure
            ' makes the batch False.
            Dim bResult As Boolean = True
            Continuar = True
            If aResultados Is Nothing Then Return True
            If Not aResultados.ContieneFunciones Then Return True
            For Each aResultadoAccion As cAccionResultadoCalculo In aResultados.Resultados 'Ejecutamos cada una de las funciones 
                Dim LocalMenn As String = String.Empty
                ' VB's And does not short-circuit, so EjecutarFuncionResultado still runs for the
                ' remaining results after bResult has become False.
                bResult = bResult And EjecutarFuncionResultado(aResultadoAccion, Continuar, LocalMenn)
                ' Messages are joined with new lines even when one is empty; for per-result
                ' messages "A", "" and "B" the total becomes "A", then "A" plus a new line, then
                ' "A", two new lines and "B".
                aMensaje &= IIf(cUtilCadena.IsNull(aMensaje), String.Empty, vbNewLine) & LocalMenn
                ' Only the AdvanceProcess, ImportExcel and ExeButton handlers can set Continuar to
                ' False, and they do so exactly when they fail, so bResult is also False when this
                ' exit is taken.
                If Continuar = False Then 'La acción ha devuelto "Parar Eval"
                    Return bResult
                End If
            Next
            Return bResult
        Catch ex1 As Exception
            ' On an exception the joined messages collected so far are replaced by the exception
            ' text.
            aMensaje = ex1.Message
            Me.TrataError(ex1, "EjecutarFuncionesResultado", "", False)
            Return False
        End Try
    End Function

#Region "Tratamiento para las funciones que deben ejecutarse de forma asincrona en el cliente scripts de atención al cliente"
    ''' <summary>
    ''' Para las acciones asincronas devolvemos el script para que lo ejecute el cliente
    ''' </summary>
    ''' <param name="aResultadoAccion"></param>
    ''' <param name="aMensaje"></param>
    ''' <returns>
    ''' Para las ejecutadas en el servidor lo ejecuta y en el caso del javascript lo agrega a un mensaje
    ''' </returns>
    ''' <remarks></remarks>
    Overridable Function EjecutarFuncionResultadoAsincrona(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef aMensaje As String,
                                                           ByRef continuar As Boolean, ByVal url As String) As String
        ' The handlers run on the server in the same way as in the synchronous path, and every
        ' path here returns String.Empty, so the batch script receives only its fixed wrapper.
        aMensaje = String.Empty
        Dim ScriptAsinrono As String = String.Empty
        ' A Nothing result leaves the message empty, and the batch loop treats that as success.
        If aResultadoAccion Is Nothing Then Return String.Empty
        Try
            ' The prefix with the function type makes the message non-empty even when the handler
            ' failed without text, so any False result stops the asynchronous batch; for example
            ' "Error al ejecutar ExeShell: " followed by the handler's message.
            If Not EjecutarFuncionResultado(aResultadoAccion, continuar, aMensaje) Then
                aMensaje = "Error al ejecutar " & aResultadoAccion.TiPoFuncion.ToString & ": " & aMensaje
            End If
        Catch ex1 As Exception
            ' An exception is turned into a message here instead of propagating, which also stops
            ' the batch loop.
            aMensaje = "Error en EjecutarFuncionesResultado: " & ex1.Message
            Me.TrataError(ex1, "EjecutarFuncionesResultadoAsincrona", "", False)
        End Try
        Return String.Empty
    End Function

#End Region

    ''' <summary>
    ''' Ejecuta cada una de las funciones de la acción
    ''' </summary>
    ''' <param name="aResultadoAccion">Los resultados de la acción</param>
    ''' <returns>True si todo Ok</returns>
    ''' <remarks>Una acción puede tener varios resultados. Cada uno de ellos ejecutará alguna/s funciones. 
    ''' Como parámetros de llamada acepta la acción, ...</remarks>
    Overridable Function EjecutarFuncionResultado(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef Mensaje As String) As Boolean
        Try
            ' Continuar is reset first, so only the three cases below that copy their result into
            ' it can turn it False.
            Continuar = True
            Mensaje = String.Empty
            ' A Nothing result counts as success.
            If aResultadoAccion Is Nothing Then Return True
            Try
                ' Each case returns its own value; a function type with no case here falls through
                ' to the final Return False.
                Select Case aResultadoAccion.TiPoFuncion
                    Case cAccionResultadoCalculo.eTipoFuncion.ExeDll
                        Return Me.pAccionExeDll(aResultadoAccion, Mensaje)
                    Case cAccionResultadoCalculo.eTipoFuncion.ExeShell
                        Return Me.pAccionExeShell(aResultadoAccion, Mensaje)
                    ' ExecURL, OpenURL and Url all share the same server-side HTTP request
                    ' handler.
                    Case cAccionResultadoCalculo.eTipoFuncion.ExecURL
                        Return Me.pAccionExecUrl(aResultadoAccion, Mensaje)
                    Case cAccionResultadoCalculo.eTipoFuncion.OpenURL
                        Return Me.pAccionExecUrl(aResultadoAccion, Mensaje)
                    Case cAccionResultadoCalculo.eTipoFuncion.Url
                        Return Me.pAccionExecUrl(aResultadoAccion, Mensaje)
                    ' The boolean picks the parameter layout: False reads the URL at position 4,
                    ' and True reads domain, user, user-domain and password at positions 4 to 7
                    ' and the URL at position 8.
                    Case cAccionResultadoCalculo.eTipoFuncion.UploadFileFromUrl
                        Return Me.pAccionUploadFileFromUrl(aResultadoAccion, Mensaje, False)
                    Case cAccionResultadoCalculo.eTipoFuncion.UploadFileFromUrl2
                        Return Me.pAccionUploadFileFromUrl(aResultadoAccion, Mensaje, True)
                    ' SendMail does no work here and reports success.
                    Case cAccionResultadoCalculo.eTipoFuncion.SendMail
                        Continuar = True
                        Return True
                    Case cAccionResultadoCalculo.eTipoFuncion.AdvanceProcess
                        ' The handler's result also becomes Continuar, so a failed advance stops
                        ' the later results of a synchronous batch.
                        Dim aret = Me.pAccionAdvanceProcess(aResultadoAccion, True, Mensaje)
                        Continuar = aret
                        Return aret
                    Case cAccionResultadoCalculo.eTipoFuncion.ImportExcel
                        ' A failed import also becomes Continuar = False and stops the synchronous
                        ' batch.
                        Dim aret = Me.pAccionImportExcel(aResultadoAccion, Mensaje)
                        Continuar = aret
                        Return aret
                    Case cAccionResultadoCalculo.eTipoFuncion.ExeButton
                        ' A button's result is the outcome of the nested batch it runs, so a
                        ' failure inside the button also stops this batch.
                        Dim aret = Me.pAccionExecButton(aResultadoAccion, Mensaje)
                        Continuar = aret
                        Return aret
                    Case cAccionResultadoCalculo.eTipoFuncion.RefreshVarStatic
                        ' No failure can be reported through this case; it always returns True
                        ' unless MiCom throws.
                        MiCom.ActualizarVariablesEstaticas()
                        Return True
                    Case cAccionResultadoCalculo.eTipoFuncion.RefreshXML
                        ' The first parameter of the result, read through its default indexer, is
                        ' passed to MiCom as the schema to load.
                        MiCom.ActualizarEsquemaXML(aResultadoAccion(0, Nothing))
                        Return True
                    Case cAccionResultadoCalculo.eTipoFuncion.ExeRule
                        Return Me.pAccionExeRule(aResultadoAccion, Mensaje)
                    Case cAccionResultadoCalculo.eTipoFuncion.ExeMacro
                        ' The macro succeeds when cMacroAgenda.CreaAgenda returns an object and
                        ' fails when it returns Nothing.
                        Return cMacroAgenda.CreaAgenda(MiCom, aResultadoAccion(0, Nothing)) IsNot Nothing
                End Select
            Catch ex As Exception
                ' A handler exception is logged and turned into False while Mensaje stays empty,
                ' so the asynchronous path reports only the type prefix.
                TrataError(ex, "EjecutarFuncionResultado", "", False)
                Return False
            End Try
            Return False
        Catch ex1 As Exception
            ' This catch has no Return, so in VB the function yields its default value, False.
            TrataError(ex1, "EjecutarFuncionesResultado", "", False)
        End Try
    End Function

    ''' <summary>
    ''' Accion para Ejecutar una Dll
    ''' </summary>
    ''' <param name="aResultadoAccion">Resultado con la información de como se ha de ejecutar la DLL</param>
    ''' <returns>Si no da error</returns>
    ''' <remarks></remarks>
    Protected Function pAccionExeDll(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Try
            Dim _strClassName, _strMethodName, _strNameSpace As String
            Dim _strClassNameWithNameSpace As String
            Dim _args As Object()
            _strClassName = String.Empty
            _strMethodName = String.Empty
            _strNameSpace = String.Empty
            ' At least three parameters are required: file, method and namespace; any further
            ' parameters become the call arguments.
            If aResultadoAccion.Parametros.Length < 3 Then
                MensajeError = "pAccionExeDll:" & MiCom.GetWord("¬Faltan parámetros", Nothing)
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            Else
                _strClassName = aResultadoAccion.Parametros(0).Trim
                _strMethodName = aResultadoAccion.Parametros(1).Trim
                _strNameSpace = aResultadoAccion.Parametros(2).Trim
                ' VB arrays take an upper bound, so the array holds Length - 3 items: with five
                ' parameters it holds two, and with exactly three the bound is -1 and the array is
                ' empty.
                _args = New Object(aResultadoAccion.Parametros.Length - 3 - 1) {}
                For I As Integer = 3 To aResultadoAccion.Parametros.Length - 1 'Rellenamos la matriz de parámetros
                    ' Extra parameters are passed as trimmed strings; no type conversion is done
                    ' here.
                    _args(I - 3) = aResultadoAccion.Parametros(I).Trim
                Next I
            End If
            Dim oResult As Object = Nothing
            '********** Fin desempaquetamos parámetros de la DLL

            _strClassName = _strClassName.Trim.Replace("/", "\")  'Corrección de ruta
            If Not New FileInfo(_strClassName).Exists Then
                _strClassName = My.Computer.FileSystem.CurrentDirectory & "\" & _strClassName
            End If
            ' Success means only that no exception was thrown; oResult is not inspected.
            ExeDllStaticMethod(_strClassName, _strMethodName, _strNameSpace, oResult, _args)
            Return True
        Catch ex1 As Exception
            MensajeError = ex1.Message
            MiCom.Log("EjecutarResultadoDeLaAccion.pAccionExeDll:" & MensajeError, "ERROR", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta un programa de la máquina en que se está
    ''' </summary>
    ''' <param name="aResultadoAccion">Resultado con la información de UN resultado</param>
    ''' <returns>Si no da error</returns>
    ''' <remarks></remarks>
    Protected Function pAccionExeShell(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Try
            Dim strComando As String
            Dim strParamerosLLamada As String = String.Empty
            Dim sParam As String = String.Empty
            strComando = String.Empty
            ' The first parameter is the program, and each later non-empty parameter becomes one
            ' quoted argument.
            If aResultadoAccion.Parametros.Length < 1 Then
                MensajeError = "pAccionExeShell:" & MiCom.GetWord("¬Faltan parámetros", Nothing)
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            Else
                strComando = aResultadoAccion.Parametros(0).Trim
            End If
            For I As Integer = 1 To aResultadoAccion.Parametros.Length - 1 ' Rellenamos los parámetros de llamada
                sParam = aResultadoAccion.Parametros(I).Trim
                ' Empty parameters are skipped, so for "prog", "a b", "" and "c" the argument
                ' string is ` "a b" c`.
                If cUtilCadena.IsNotNull(sParam) Then
                    sParam = pCitarArgumento(sParam)
                    strParamerosLLamada &= " " & sParam
                End If
            Next I
            MiCom.Log("ExeShell Command:" & strComando, "TRAZA", "", "")
            Dim ExeProcess As Process = New Process()
            ExeProcess.StartInfo.FileName = strComando
            ExeProcess.StartInfo.Arguments = strParamerosLLamada
            ' RedirectStandardOutput requires UseShellExecute = False, and that means FileName
            ' must name an executable rather than a document.
            ExeProcess.StartInfo.UseShellExecute = False
            ExeProcess.StartInfo.RedirectStandardOutput = True
            Dim fi As New FileInfo(strComando)
            ' The working directory becomes the program's folder only when the command is an
            ' existing file path; a bare program name keeps the inherited directory.
            If fi.Exists Then
                ExeProcess.StartInfo.WorkingDirectory = fi.Directory.FullName
            End If
            ExeProcess.Start()
            ' Reading all of the output before WaitForExit keeps the child from blocking on a full
            ' output pipe while this thread waits for it to exit.
            Dim output As String = ExeProcess.StandardOutput.ReadToEnd()
            ' The calling thread waits with no time limit, and the exit code is not checked, so
            ' success means the program started and ended without an exception here.
            ExeProcess.WaitForExit()
            MiCom.Log("ExeShell Result:" & vbNewLine & strComando, "TRAZA", "", "")
            Return True
        Catch ex1 As Exception
            MiCom.Log("ExeShell Exception:" & ex1.Message, "pAccionExeShell", "", "")
            MensajeError = ex1.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entrecomilla un argumento de línea de comandos para que el programa lo reciba como un único argumento
    ''' </summary>
    Private Shared Function pCitarArgumento(ByVal arg As String) As String
        ' Arguments with no space, tab or double quote are returned unchanged; the others are
        ' wrapped in quotes using the standard Windows command-line escaping rules.
        If arg.IndexOfAny(New Char() {" "c, ControlChars.Tab, """"c}) < 0 Then Return arg
        Dim sb As New System.Text.StringBuilder("""")
        ' Backslashes are only counted until the next character shows whether they come before a
        ' quote, because only then do they need escaping.
        Dim barras As Integer = 0
        For Each c As Char In arg
            If c = "\"c Then
                barras += 1
            ElseIf c = """"c Then
                ' Before a quote, each pending backslash is doubled and one more escapes the quote
                ' itself: a\"b becomes "a\\\"b", which the program reads back as a\"b.
                sb.Append("\"c, barras * 2 + 1)
                sb.Append(c)
                barras = 0
            Else
                ' Backslashes that do not come before a quote are copied as they are.
                sb.Append("\"c, barras)
                sb.Append(c)
                barras = 0
            End If
        Next
        ' Trailing backslashes are doubled so they do not escape the closing quote: C:\my dir\
        ' becomes "C:\my dir\\".
        sb.Append("\"c, barras * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Ejecuta una Url
    ''' </summary>
    ''' <param name="aResultadoAccion">Resultado con la url que se ha de ejecutar</param>
    ''' <returns>Si no da error</returns>
    ''' <remarks></remarks>
    Protected Overridable Function pAccionExecUrl(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim _strUrl As String
        _strUrl = String.Empty
        Try
            ' The URL is the first parameter of the result.
            _strUrl = aResultadoAccion(0, Nothing)
            MiCom.Log("ExecUrl:" & _strUrl, "OpenUrl", "", "")
            Dim MyWebRequest As HttpWebRequest
            ' WebRequest.Create returns a non-HTTP request type for schemes such as ftp, so
            ' DirectCast throws and the catch returns False; only http and https URLs pass this
            ' line.
            MyWebRequest = DirectCast(HttpWebRequest.Create(_strUrl), HttpWebRequest)
            If MyWebRequest Is Nothing Then
                MensajeError = MiCom.GetWord("¬Error al Crear la Llamada a la url", Nothing) & ":" & _strUrl
                MiCom.Log("EjecutarResultadoDeLaAccion:" & MensajeError, "ERROR", "", "")
                Return False
            End If
            Dim OutcomeResponse As HttpWebResponse
            ' GetResponse throws a WebException for error status codes, which ends in the catch;
            ' the body is never read, so only a successful status counts.
            OutcomeResponse = DirectCast(MyWebRequest.GetResponse, HttpWebResponse)
            OutcomeResponse.Close() ' Frees the connection: the host takes only two open at a time.
            Return True
        Catch ex1 As Exception
            MensajeError = ex1.Message
            MiCom.Log("EjecutarResultadoDeLaAccion.pAccionExecUrl:" & MensajeError, "ERROR", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sube un archivo desde la URL y lo guarda dentro del formularioXdato
    ''' </summary>
    ''' <param name="aResultadoAccion">Resultado de la acción donde llega el formulario, campo y el IdRegistro</param>
    ''' <returns>Si no da error</returns>
    ''' <remarks>FORMULARIO
    ''' parámetro 2: Campo del formularioXdato donde poner el archivo
    ''' parámetro 3: IdRegistro del formularioXdato donde poner el archivo
    ''' parámetro 4: Nombre del archivo
    ''' parámetro 5: Url del archivo</remarks>
    Protected Overridable Function pAccionUploadFileFromUrl(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef MensajeError As String, UsarCredenciales As Boolean) As Boolean
        Dim IndiceDominio As Integer
        Try
            #Region " Chequeamos parámetros "
            ' Five is the minimum for the plain layout (form, field, record id, file name and
            ' URL), while the credential layout reads up to position 8.
            If aResultadoAccion.Parametros.Length < 5 Then
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Faltan parámetros", Nothing)
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            Dim xForm As String = aResultadoAccion(0, Nothing)
            Dim strCampo As String = aResultadoAccion(1, Nothing)
            Dim IdRegistro As String = aResultadoAccion(2, Nothing)
            Dim NombreArchivo As String = aResultadoAccion(3, Nothing)
            Dim Dominio As String = String.Empty
            Dim Usuario As String = String.Empty
            Dim UsuarioDominio As String = String.Empty
            Dim Password As String = String.Empty
            Dim urlArchivo As String = String.Empty
            If UsarCredenciales Then
                Dominio = aResultadoAccion(4, Nothing)
                Usuario = aResultadoAccion(5, Nothing)
                UsuarioDominio = aResultadoAccion(6, Nothing)
                Password = aResultadoAccion(7, Nothing)
                urlArchivo = aResultadoAccion(8, Nothing)
            Else
                urlArchivo = aResultadoAccion(4, Nothing)
            End If
            ' Parameters after the URL are joined back with commas; in the plain layout seven
            ' parameters give p4 & "," & p5 & "," & p6.
            If aResultadoAccion.Parametros.Length > IIf(UsarCredenciales, 9, 5) Then 'Si nos han pasado varios los concatenaos con coma
                For I As Integer = IIf(UsarCredenciales, 9, 5) To aResultadoAccion.Parametros.Length - 1
                    urlArchivo = urlArchivo & "," & aResultadoAccion(I, Nothing)
                Next
            End If

            ' The form, field, record id and URL are required, and a missing one returns False;
            ' the file name is optional and gets a default below.
            If cUtilCadena.IsNull(xForm) Or cUtilCadena.IsNull(strCampo) Or cUtilCadena.IsNull(IdRegistro) Or cUtilCadena.IsNull(urlArchivo) Then
                MiCom.Log("pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Falta parametro obligatorio", Nothing), "ERROR", "", "")
                Return False
            End If
            If UsarCredenciales And (cUtilCadena.IsNull(UsuarioDominio) Or cUtilCadena.IsNull(Password)) Then
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Falta parametro obligatorio", Nothing)
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            ' An empty file name is replaced by the text MiCom.GetWord returns for that key.
            If cUtilCadena.IsNull(NombreArchivo) Then NombreArchivo = MiCom.GetWord("¬SinNombre", Nothing)

            #End Region
            #Region " Cargamos el formulario "
            Dim cFm As New cCatalogFormulario(MiCom)
            Dim dArch As cDatoProcesoArchivo = Nothing
            Dim bRtdo As Boolean
            ' The form is loaded by name, and IdRegistroDatos is set before the field is looked
            ' up, tying the upload to that record id.
            bRtdo = cFm.LoadXNombre(xForm, Nothing, True, False, String.Empty, String.Empty, False)
            If Not bRtdo Then
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Error al abrir el formulario", Nothing) & " " & xForm
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            cFm.IdRegistroDatos = IdRegistro
            If Not cFm.DatosFormulario.Contains(strCampo) Then
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬El campo no existe el formulario", Nothing) & " " & xForm & " [" & strCampo & "]"
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            ' The field must exist and hold a cDatoProcesoArchivo, because the download is stored
            ' through its SubirFichero and CambiarNombre.
            If Not TypeOf (cFm.DatosFormulario.Item(strCampo)) Is cDatoProcesoArchivo Then
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬El campo no es del tipo archivo", Nothing) & " " & strCampo
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            dArch = CType(cFm.DatosFormulario.Item(strCampo), cDatoProcesoArchivo)
            #End Region
            #Region "Bajamos el archivo "

            IndiceDominio = 0
            Dim str_Stream As IO.Stream = Nothing
            Dim str_Response As WebResponse = Nothing
            'Accedemos a la web 

            Dim wr As HttpWebRequest

            wr = CType(HttpWebRequest.Create(urlArchivo), HttpWebRequest)
            If Not wr Is Nothing Then
                ' In the plain layout the request authenticates with the default credentials of
                ' the running process.
                wr.UseDefaultCredentials = True
                If UsarCredenciales Then
                    If cUtilCadena.IsNull(Usuario) And UsuarioDominio.Contains("\") Then
                        Dim vUsuarioDominio As String() = UsuarioDominio.Split("\".ToCharArray)
                        If vUsuarioDominio.Length = 2 Then
                            UsuarioDominio = vUsuarioDominio(1)
                            Usuario = vUsuarioDominio(0)
                        End If
                    End If
                    ' NetworkCredential takes user name, password and domain in that order, so
                    ' Usuario fills the domain argument when it is present.
                    If cUtilCadena.IsNull(Dominio) Then 'Tenemos un único dominio
                        Dim Dom As NetworkCredential = Nothing
                        If cUtilCadena.IsNull(Usuario) Then
                            Dom = New NetworkCredential(UsuarioDominio, Password)
                        Else
                            Dom = New NetworkCredential(UsuarioDominio, Password, Usuario)
                        End If
                        wr.Credentials = Dom
                    Else ' hay que var uno por uno porque si le pasamos mas de uno que no toca no hay tu tía
                        ' Each non-empty token of Dominio, split on "|" and trimmed, is passed to
                        ' CredentialCache.Add as the authentication type for this URL;
                        ' "NTLM|Basic" registers the same user for both, and a repeated token
                        ' makes Add throw, which ends in the catch.
                        Dim cch As New CredentialCache()
                        Dim vDominios As String() = Dominio.Split("|")
                        wr.UseDefaultCredentials = True
                        For I As Integer = 0 To vDominios.Length - 1
                            If Not cUtilCadena.IsNull(vDominios(I)) Then
                                If cUtilCadena.IsNull(Usuario) Then
                                    cch.Add(New Uri(urlArchivo), vDominios(I).Trim, New NetworkCredential(UsuarioDominio, Password))
                                Else
                                    cch.Add(New Uri(urlArchivo), vDominios(I).Trim, New NetworkCredential(UsuarioDominio, Password, Usuario))
                                End If
                            End If
                        Next
                        ' Set credentials on the request.    
                        wr.Credentials = cch

                        For I As Integer = 0 To vDominios.Length - 1
                            wr.Credentials.GetCredential(New Uri(urlArchivo), vDominios(I))
                        Next
                    End If
                End If
                ' 15 * 60 * 1000 = 900000 ms, the time GetResponse may wait.
                wr.Timeout = 15 * 60 * 1000 'Tiempo de espera larguisimo
                str_Response = wr.GetResponse
                If Not str_Response Is Nothing Then
                    str_Stream = str_Response.GetResponseStream
                    Dim Bytes1 As Byte()
                    ' The read buffer size comes from the CONFIG_SUBIRFICHEROABBDD setting; a
                    ' non-numeric value makes Integer.Parse throw, which ends in the catch.
                    ReDim Bytes1(Integer.Parse(MiCom.Get_ConfigValue2("CONFIG_SUBIRFICHEROABBDD")) - 1)
                    Dim leng As Integer = 0
                    Dim ByteInAcumulated As Byte() 'Array para acumular los bytes intermedios
                    ' The first read sets up the accumulator and each later read appends exactly
                    ' the bytes it got; with a 4096-byte buffer a 10000-byte body is read as 4096,
                    ' 4096, 1808 and 0 bytes.
                    leng = str_Stream.Read(Bytes1, 0, Bytes1.Length)
                    ReDim ByteInAcumulated(leng - 1)
                    Array.Copy(Bytes1, ByteInAcumulated, leng)
                    ' The loop ends after a read returns 0; that last pass resizes the array to
                    ' its same length and copies nothing.
                    Do
                        leng = str_Stream.Read(Bytes1, 0, Bytes1.Length)
                        ReDim Preserve ByteInAcumulated(ByteInAcumulated.Length + leng - 1)
                        Array.Copy(Bytes1, 0, ByteInAcumulated, ByteInAcumulated.Length - leng, leng)
                    Loop Until Not leng > 0
                    ' And does not short-circuit, so the rename runs even when the upload failed;
                    ' either failure returns False.
                    If Not (dArch.SubirFichero(ByteInAcumulated) And dArch.CambiarNombre(NombreArchivo)) Then
                        MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Error al subir el archivo", Nothing)
                        MiCom.Log(MensajeError, "ERROR", "", "")
                        Return False
                    End If
                Else 'El dominio contesta pero no nos da el archivo
                    MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Error al subir el archivo", Nothing)
                    MiCom.Log(MensajeError & "(" & urlArchivo & ")", "ERROR", "", "")
                    Return False
                End If
            Else 'El dominio no contesta
                MensajeError = "pAccionUploadFileFromUrl:" & MiCom.GetWord("¬Error al subir el archivo", Nothing)
                MiCom.Log(MensajeError & "(" & urlArchivo & ")", "ERROR", "", "")
                Return False
            End If

            #End Region
            Return True
        Catch ex1 As Exception
            ' Every exception, including network, credential and parse errors, becomes a prefixed
            ' message and a False result.
            MensajeError = "pAccionUploadFileFromUrl:" & ex1.Message
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Acción de AdvanceProcess
    ''' </summary>
    ''' <param name="aResultadoAccion"></param>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function pAccionAdvanceProcess(ByRef aResultadoAccion As cAccionResultadoCalculo, ByVal EjecutarAccionesAlAvanzarFase As Boolean, Optional ByRef MensajeError As String = "") As Boolean
        Try
            ' The default result is set to False before any checks.
            pAccionAdvanceProcess = False
            MensajeError = String.Empty
            ' User, agenda and process are required; the target phase at position 3 is optional
            ' and stays empty when absent.
            If aResultadoAccion.Parametros.Length < 3 Then
                MensajeError = "pAccionAdvanceProcess:" & MiCom.GetWord("¬Faltan parámetros", Nothing)
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
            Dim IdUsuario As String = aResultadoAccion(0, Nothing)
            Dim IdAgenda As String = aResultadoAccion(1, Nothing)
            Dim IdProceso As String = aResultadoAccion(2, Nothing)
            Dim IdFaseDestino As String = String.Empty
            If aResultadoAccion.Parametros.Length > 3 Then IdFaseDestino = aResultadoAccion(3, Nothing)
            ' Entering the phase, entering the process and assigning the phase owner are off by
            ' default, and leaving and evaluating the phase are on.
            Dim EjecutarAccionesAlEntrarFase As Boolean = False
            Dim EjecutarAccionesAlEntrarProceso As Boolean = False
            Dim EjecutarAccionesAlAsignarResponsableFase As Boolean = False
            Dim EjecutarAccionesAlSalirFase As Boolean = True
            Dim EjecutarAccionesAlEvaluarFase As Boolean = True
            Dim strAux As String = String.Empty
            ' A flag at positions 4 to 8 is False only for "0" or "false" after trimming and
            ' lowering case: " FALSE " gives False, while "no" or an empty value gives True.
            If aResultadoAccion.Parametros.Length > 4 Then
                strAux = aResultadoAccion(4, Nothing).Trim.ToLower
                EjecutarAccionesAlEntrarFase = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            If aResultadoAccion.Parametros.Length > 5 Then
                strAux = aResultadoAccion(5, Nothing).Trim.ToLower
                EjecutarAccionesAlEntrarProceso = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            If aResultadoAccion.Parametros.Length > 6 Then
                strAux = aResultadoAccion(6, Nothing).Trim.ToLower
                EjecutarAccionesAlAsignarResponsableFase = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            If aResultadoAccion.Parametros.Length > 7 Then
                strAux = aResultadoAccion(7, Nothing).Trim.ToLower
                EjecutarAccionesAlSalirFase = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            If aResultadoAccion.Parametros.Length > 7 Then
                strAux = aResultadoAccion(7, Nothing).Trim.ToLower
                EjecutarAccionesAlSalirFase = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            If aResultadoAccion.Parametros.Length > 8 Then
                strAux = aResultadoAccion(8, Nothing).Trim.ToLower
                EjecutarAccionesAlEvaluarFase = IIf(strAux = "0" Or strAux = "false", False, True)
            End If
            Try
                Dim vCom As cComunArea = Nothing
                vCom = MiCom
                ' The advance runs under another user's MiCom only when a user id is given and
                ' differs from MiCom.MiContratoId; if impersonation returns Nothing, the result is
                ' False.
                If Not cUtilCadena.IsNull(IdUsuario) Then
                    If IdUsuario <> MiCom.MiContratoId.ToString Then
                        vCom = MiCom.ImpersonaCCom(IdUsuario)
                        If vCom Is Nothing Then
                            MensajeError = "pAccionAdvanceProcess:" & MiCom.GetWord("¬Falló la impersonación del usuario", Nothing)
                            MiCom.Log(MensajeError, "ERROR", "", "")
                            Return False
                        End If
                    End If
                End If
                ' sAvanzarProceso_ reports failure by returning Nothing and fills MensajeError
                ' itself.
                If cProceso.sAvanzarProceso_(vCom, IdAgenda, IdProceso, IdFaseDestino, EjecutarAccionesAlEntrarFase, EjecutarAccionesAlEntrarProceso, EjecutarAccionesAlAsignarResponsableFase,
                                             EjecutarAccionesAlSalirFase, EjecutarAccionesAlEvaluarFase, MensajeError, Me.RutaTmpFiles) Is Nothing Then Return False
                Return True
            Catch ex As Exception
                ' The exception text is appended, so any message that sAvanzarProceso_ set before
                ' throwing is kept.
                MensajeError &= ex.Message
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End Try
        Catch ex1 As Exception
            MensajeError = ex1.Message
            MiCom.Log("EjecutarResultadoDeLaAccion.pAccionAdvanceProcess:" & MensajeError, "ERROR", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Función de Importar un excel a un plan
    ''' </summary>
    ''' <param name="aResultadoAccion"></param>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function pAccionImportExcel(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim X2P As New cExcel2PlanInfo
        ' The whole first parameter is handed to cExcel2PlanInfo.SetParametros; the result of
        ' ProcesarExcel is returned as it is, MensajeError is not set, and exceptions reach the
        ' caller's catch.
        X2P.SetParametros = aResultadoAccion(0, Nothing)
        Dim ImportPlanExcel As New cInterfaceExcelPlan(RutaTmpFiles, MiCom, X2P)
        Return ImportPlanExcel.ProcesarExcel
    End Function

    ''' <summary>
    ''' Función que devuelve el script para ejecutar posteriormente un botón
    ''' </summary>
    ''' <param name="aResultadoAccion"></param>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function getJavascript_pAccionExecButton(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef MensajeError As String) As String
        ' The base version contributes no script; derived executors can override it.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Presses the form button named by agenda, process and id (the first three parameters) under
    ''' the key "agenda|proceso|id", for example "A1|P2|7"; keys are added and never removed, so a
    ''' key already in the list, whether from a parent executor or from an earlier press by this
    ''' one, is refused with False.
    ''' </summary>
    Protected Overridable Function pAccionExecButton(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim anAgenda As String = aResultadoAccion(0, Nothing)
        Dim aProceso As String = aResultadoAccion(1, Nothing)
        Dim aId As String = aResultadoAccion(2, Nothing)
        Dim keyResultadoACcion = anAgenda & "|" & aProceso & "|" & aId
        If pControlRecursividadParaExecButton.Contains(keyResultadoACcion) Then
            MensajeError = MiCom.GetWord("¬Llamada recursiva a ExecButton", Nothing) & ":" & keyResultadoACcion
            Return False
        End If
        pControlRecursividadParaExecButton.Add(keyResultadoACcion)
        ' A Nothing calculation means the button produced no functions to run, and that counts as
        ' success.
        Dim calc As cCalculo_ConFuncionesComoResultados = cCatalogFormulario.EjecutarBotonDeUnFormulario_(MiCom, anAgenda, aProceso, aId, False, MensajeError, Nothing, Nothing)
        If calc Is Nothing Then
            Return True
        Else
            'Los baja de nivel
            Return pAccionExecButton_EjecutarCalculo(calc, MensajeError)
        End If

    End Function

    ''' <summary>
    ''' Función que ejecuta reglas
    ''' </summary>
    ''' <param name="aResultadoAccion"></param>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function pAccionExeRule(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef MensajeError As String) As Boolean
        ' Two parameters are required: the rule id and the id of the agenda used as the data
        ' origin.
        If aResultadoAccion.Parametros.Length < 2 Then
            MensajeError = "pAccionExeRule:" & MiCom.GetWord("¬Faltan parámetros", Nothing)
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        End If
        Dim aIdRegla = aResultadoAccion(0, Nothing)
        Dim aIdOrigenDeDatos = aResultadoAccion(1, Nothing)
        Dim sResultadoEjecucion = String.Empty
        ' The evaluation XML returned through sResultadoEjecucion is not used by this action.
        Return ExeRule(aIdRegla, aIdOrigenDeDatos, MensajeError, sResultadoEjecucion)
    End Function

    ''' <summary>
    ''' Runs a single rule on demand against the process of an agenda and returns the evaluation XML
    ''' through ResultadoEjecucion; it is public, so it can also be called outside a batch.
    ''' </summary>
    Public Overridable Function ExeRule(ByVal IdRegla As String, ByVal idOrigenDeDatos As String, ByRef MensajeError As String, ByRef ResultadoEjecucion As String) As Boolean
        Dim aRegla As New cRegla(MiCom)
        ' A rule that fails to load returns False without setting MensajeError.
        If Not aRegla.LoadXId(IdRegla) Then Return False
        ' The execution moment is set to on-demand before evaluation, so the rule is evaluated
        ' under that moment.
        aRegla.MomentoEjecucion = cRegla.eMomentoDeEjecucion._6_Ejecucion_A_Peticion
        ' Only Asignacion and Incremental rules are run; any other type, or a rule whose Estado is
        ' False, returns False.
        If aRegla.TipoRegla <> cRegla.eTipoRegla.Asignacion And aRegla.TipoRegla <> cRegla.eTipoRegla.Incremental Then Return False
        If Not aRegla.Estado Then Return False
        Dim oAgenda As New cAgenda(MiCom)
        ' OrElse skips the Proceso check when the agenda fails to load; both cases give the same
        ' message.
        If Not oAgenda.LoadXId(idOrigenDeDatos) OrElse oAgenda.Proceso Is Nothing Then
            MensajeError = "¬No existe el proceso"
            Return False
        End If
        ' The execution group is built from the rule's current version and the agenda's process,
        ' and it gathers the evaluation that is logged and saved below.
        Dim grEx As New cGrupoReglaEjecucionBasica(MiCom, aRegla.VersionActual, oAgenda.Proceso)
        MiCom.Log("Evaluar Regla=" & IdRegla & ",IdOrigenDeDatos=" & idOrigenDeDatos, "TRAZA", "", "")
        aRegla.EvaluarYAplicarRegla(idOrigenDeDatos, String.Empty, grEx)
        ' The evaluation XML is captured before GuardarLogDeEjecucion is called.
        ResultadoEjecucion = grEx.XMLEvaluacion.InnerXml
        MiCom.Log(ResultadoEjecucion, "TRAZA", "", "")
        grEx.GuardarLogDeEjecucion()
        Return True
    End Function

    ''' <summary>
    ''' Runs a pressed button's functions as a nested synchronous batch, whose boolean and joined
    ''' message become the ExeButton result, so a stop inside the button also stops the outer batch.
    ''' </summary>
    Protected Overridable Function pAccionExecButton_EjecutarCalculo(ByVal Calc As cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
        ' The nested executor gets its own Continuar, and a button-key list that starts with a
        ' copy of this one's, so a button that reaches itself again is refused. It shares
        ' MiCom, RutaTmpFiles and MiEsquemaXML with this one.
        Dim Ejecutor As New cEjecutorDeFuncionesResultado(MiCom, Me.RutaTmpFiles, MiEsquemaXML)
        Ejecutor.pControlRecursividadParaExecButton.AddRange(pControlRecursividadParaExecButton)
        Return Ejecutor.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)
    End Function

End Class
