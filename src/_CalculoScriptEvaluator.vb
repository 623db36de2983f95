' Runs user JScript snippets by wrapping each one in a fixed `Evaluator` class template, expanding
' include blocks, and compiling the result with `JScriptCodeProvider`. The compiled DLL is cached
' on disk under a daily folder, keyed by date and hashes, and is reused when an assembly of that
' name is already loaded. `EvaluaScript` creates the `Evaluator.Evaluator` type, injects the
' context objects through its setter functions, and invokes `Eval` with an argument array whose
' order must match the template's parameter list. Subclasses change the result object in `pResult`
' or append parameters. `cCalcProceso` and `cCalcWS` are objects exposed to scripts for process
' data and REST calls.
Imports System.CodeDom.Compiler
Imports Microsoft.JScript
Imports System.Web.Script.Serialization
Imports System.Reflection
Imports System.Net
Imports System.Text
Imports System.IO
Imports _Comunes

Public Class cCalculoScriptEvaluator
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Used as the first line of every compile error report, and as the key passed to `GetWord` for
    ''' the alert shown to the user.
    ''' </summary>
    Public Const ERRORCOMPILACION As String = "¬Error de compilación del script"
    Public Const ERROREJECUCION As String = "¬Error de ejecución del script"

    ''' <summary>
    ''' Stays Nothing in the base class; subclass constructors assign it. It is passed to the script
    ''' as `$result`, and `EvaluaScript` returns it when the script's return value is not a
    ''' `cCalcResultadoScript`.
    ''' </summary>
    Protected pResult As cCalcResultadoScript = Nothing
    Protected pSys As cCalcSys = Nothing
    ''' <summary>
    ''' Passed to the script as `$infoError`. The template's catch block writes the exception, name
    ''' and message into it, and `EvaluaScript` checks `isErr` on it after `Eval` returns.
    ''' </summary>
    Protected pInfoError As cCalcJSError = Nothing
    Protected pEmpleado As cCalcEmpleado = Nothing
    Protected pForm As cCalcForm = Nothing
    Protected pSLForm As Boolean = False
    Protected pProc As cCalcProceso = Nothing

    ''' <summary>
    ''' JScript helper text. Given a truthy value it returns the value wrapped in square brackets,
    ''' so 'x' gives '[x]'; any falsy value gives null.
    ''' </summary>
    Public Const dateNow As String = vbCrLf & " function yyyymmdd(aDate) {" & vbCrLf & " if (aDate) { return '[' + aDate + ']'; } else { return null; }" & vbCrLf & "}" & vbCrLf
    Public Const CatchExpresion As String = ""

    ''' <summary>
    ''' `pForm` and `pProc` stay Nothing when their arguments are Nothing, and `pSetParametros` then
    ''' skips `SetForm` and `SetProcess`, so `$F` and `$P` remain null inside the script.
    ''' </summary>
    Public Sub New(aCom As cComunArea, aForm As cCatalogFormulario, aProces As cProceso)
        MyBase.New(aCom)
        pSys = New cCalcSys(aCom, aForm, aProces)
        pEmpleado = New cCalcEmpleado(aCom.MiEmpleadoObject)
        pInfoError = New cCalcJSError
        If aForm IsNot Nothing Then
            pForm = New cCalcForm(aForm)
        End If
        If aProces IsNot Nothing Then
            pProc = New cCalcProceso(aProces)
        End If

    End Sub
    ''' <summary>
    ''' The user code replaces `[SUSTITUIRXEXPRESION]` inside the try of `Eval`, so a thrown script
    ''' error ends in the catch block rather than in .NET. `EvaluaScript` counts lines up to that
    ''' placeholder to map compiler line numbers back to the user's script. The package and class
    ''' names must stay "Evaluator" because `EvaluaScript` looks up the type "Evaluator.Evaluator".
    ''' `Eval`'s parameter names come from `pListaParametros_jscriptsource`.
    ''' </summary>
    Protected Overridable ReadOnly Property pJscriptsource As String
        Get
            Return "package Evaluator { " & vbCrLf & _
                   " class Evaluator { " & vbCrLf & _
                   " var MyUtility=null; " & vbCrLf & _
                   " public function SetMyUtility(aMyUtility) { MyUtility=aMyUtility; } " & vbCrLf & vbCrLf & _
                   " var $sys=null; var $db=null; var $ws=null;" & vbCrLf & _
                   " var $languaje=null; " & vbCrLf & _
                   " public function SetSys(aSys){ $sys=aSys; $db=aSys.db; $languaje=aSys.languaje; if(!$ws){$ws=aSys.newWs();}} " & vbCrLf & _
                   vbCrLf & _
                   " public function SetMyDb(aDb){ $db=aDb; } " & vbCrLf & vbCrLf & _
                   " var $user=null; " & vbCrLf & _
                   " var $area=null; " & vbCrLf & _
                   " var $puesto=null; " & vbCrLf & _
                   " var $job=null; " & vbCrLf & _
                   " public function SetMyUser(aUser) { $user=aUser; $area=$user.area; $puesto=$user.puesto; $job=$puesto;} " & vbCrLf & vbCrLf & _
                   " var $F=null; " & vbCrLf & _
                   " public function SetForm(aForm) { $F=aForm; } " & vbCrLf & vbCrLf & _
                   " var $f=null; " & vbCrLf & _
                   " public function SetField(aField) { $f=aField; } " & vbCrLf & vbCrLf & _
                   " var $P=null; " & vbCrLf & _
                   " public function SetProcess(aProcess) { $P=aProcess; } " & vbCrLf & vbCrLf & _
                   " [SUSTITUIRXEXPRESIONESADICIONALES] " & vbCrLf & vbCrLf & _
                   " public function Eval(" & pListaParametros_jscriptsource & ") { " & vbCrLf & _
                   " try { var $this=$result; " & vbCrLf & _
                   " [SUSTITUIRXEXPRESION] " & vbCrLf & _
                   " }  " & vbCrLf & _
                   " catch(catchExceptionErr){ " & vbCrLf & _
                   "    if($infoError) { $infoError.exception=catchExceptionErr; } " & _
                   "     if(catchExceptionErr.name){ $infoError.mensaje=catchExceptionErr.name;} " & vbCrLf & _
                   "    else { $infoError.mensaje=catchExceptionErr; } " & vbCrLf & _
                   "    if(catchExceptionErr.message){ $infoError.detalle=catchExceptionErr.message;} " & vbCrLf & _
                   "} } } }"
        End Get
    End Property
    ''' <summary>
    ''' Hook for subclasses. The text is placed at class level, before `Eval`, so it can declare
    ''' extra members the script can use. The base class adds nothing.
    ''' </summary>
    Protected Overridable ReadOnly Property ExpresionesAdicionalesParaScript() As String
        Get
            Return String.Empty
        End Get
    End Property
    Protected Overridable ReadOnly Property RutaFicherosTemporales() As String
        Get
            Return MiCom.RutaFicherosTemporales
        End Get
    End Property
    ''' <summary>
    ''' The order must match `pListaParametros_jscriptsource` position by position: `pInfoError`
    ''' binds to `$infoError` and `pResult` to `$result`. A fresh list is built on each read, so
    ''' subclasses can append to it safely.
    ''' </summary>
    Protected Overridable ReadOnly Property pCrearArrayListDeParametros As ArrayList
        Get
            Return New ArrayList From {pInfoError, pResult}
        End Get
    End Property

    Protected Overridable ReadOnly Property pCrearArrayDeParametros As Object()
        Get
            Return pCrearArrayListDeParametros.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The calls are late-bound and resolve at run time against the public functions of the
    ''' compiled JScript class. `SetSys` also fills `$db` and `$languaje`, and creates `$ws` through
    ''' `aSys.newWs` only when `$ws` is still null.
    ''' </summary>
    Protected Overridable Sub pSetParametros(ByRef Evaluator As Object)
        Evaluator.SetMyUtility(New cCalcUtility())
        Evaluator.SetSys(pSys)
        Evaluator.SetMyUser(pEmpleado)
        If pForm IsNot Nothing Then
            Evaluator.SetForm(pForm)
        End If
        If pProc IsNot Nothing Then
            Evaluator.SetProcess(pProc)
        End If
    End Sub

    Protected Overridable ReadOnly Property pListaParametros_jscriptsource As String
        Get
            Return "$infoError,$result"
        End Get
    End Property

    ''' <summary>
    ''' Proxies `pSys.idSelected`, which the script reads through `$sys`.
    ''' </summary>
    Public Property IdElementoSeleccionado() As String
        Get
            Return pSys.idSelected
        End Get
        Set(value As String)
            pSys.idSelected = value
        End Set
    End Property

    '/*BeginVALMELORDoc
    'FUNCTION: Efectúa la sustitución de sub expresiones include por el codigo de script correspondiente
    'USE: EvaluaScript
    'PARAM: Origen: script inicial
    'RETURN CONSTANT: script final con todas las expresiones de sustitución resueltas
    'PARAM: [in] EVitarBucleRecursivoInfinito: Collección de ids de script ya usado en la expresion
    '******************************************************************************
    'OPTIONALPARAM: [in] EVitarBucleRecursivoInfinito: Collección de ids de script ya usado en la expresion
    '/*EndVALMELORDoc*/
    Public Shared INDICADOR_INICIOBLOQUE_INCLUDE As String = "[%VALMELOR!include("
    Public Shared INDICADOR_FINBLOQUE_INCLUDE As String = ")%]"
    ''' <summary>
    ''' Each non-greedy regex match is an include block. The text between the markers, trimmed and
    ''' lowercased, is the script id; `cCatalogPro` loads that script, and the script replaces the
    ''' block between CRLFs. For example, "[%VALMELOR!include( Foo )%]" loads id "foo". Matches are
    ''' taken from the original `Cadena`, while replacements go into `Ret`, and `Replace` swaps
    ''' every identical block at once. Any exception returns `Cadena` with no replacements at all.
    ''' </summary>
    Public Shared Function SustituirIncludes(Cadena As String, EVitarBucleRecursivoInfinito As Collection, aCom As cComunArea) As String
        If String.IsNullOrEmpty(Cadena) Then Return Cadena
        ' The collection is shared by every recursive call, so an id added while expanding one
        ' include also blocks later sibling includes of the same id.
        If EVitarBucleRecursivoInfinito Is Nothing Then
            EVitarBucleRecursivoInfinito = New Collection
        End If
        If Not Cadena.Contains(INDICADOR_INICIOBLOQUE_INCLUDE) Then Return Cadena


        Dim Ret As String = Cadena
        Try
            Dim PatronTrozoIncluido As String = "\[%VALMELOR\!include\(.*?\)%\]" 'tengo que eliminar los corchetes
            Ret = Cadena
            Dim myEval As System.Text.RegularExpressions.Regex = _
               New System.Text.RegularExpressions.Regex(PatronTrozoIncluido)
            Dim myMatch As System.Text.RegularExpressions.Match
            myMatch = myEval.Match(Cadena)
            Dim TrozoIncluido As String = String.Empty
            Dim IdScriptIncluido As String = String.Empty
            While myMatch.Success
                TrozoIncluido = myMatch.Value
                IdScriptIncluido = myMatch.Value.Replace(INDICADOR_INICIOBLOQUE_INCLUDE, String.Empty).Replace(INDICADOR_FINBLOQUE_INCLUDE, String.Empty).ToLower.Trim
                If EVitarBucleRecursivoInfinito.Contains(IdScriptIncluido) Then
                    Ret = Ret.Replace(TrozoIncluido, "/*Recursive Include removed:" & IdScriptIncluido.Replace("/*", String.Empty).Replace("*/", String.Empty) & "*/")
                Else
                    Dim sCPr As New cCatalogPro(aCom, IdScriptIncluido)
                    ' The id is only recorded when the included script itself contains includes. A
                    ' plain script included twice is therefore inlined twice, not blocked.
                    If sCPr.script.Contains(INDICADOR_INICIOBLOQUE_INCLUDE) Then  'reentrantes  
                        EVitarBucleRecursivoInfinito.Add(IdScriptIncluido, IdScriptIncluido)
                        sCPr.script = SustituirIncludes(sCPr.script, EVitarBucleRecursivoInfinito, aCom)
                    End If
                    Ret = Ret.Replace(TrozoIncluido, vbCrLf & sCPr.script & vbCrLf)
                End If
                myMatch = myMatch.NextMatch()
            End While
            Return Ret
        Catch ex As Exception
            Return Cadena
        End Try
    End Function
    ''' <summary>
    ''' Walks the loaded assemblies from last to first and returns the first one whose `FullName`
    ''' contains the text. This works because compiled script assemblies take their names from the
    ''' `DllName` built in `EvaluaScript`.
    ''' </summary>
    Public Overridable Function SeHaCargadoYaElEnsamblado(HashName As String) As Reflection.Assembly
        Dim Ensamblados As Reflection.Assembly() = AppDomain.CurrentDomain.GetAssemblies()
        For Idx As Integer = Ensamblados.Length - 1 To 0 Step -1
            Dim Ite As Reflection.Assembly = Ensamblados(Idx)
            If Ite.FullName.Contains(HashName) Then Return Ite
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the daily folder "j" + `ReferenciaFecha` under the temp path. Only when that folder
    ''' has to be created are other "j*" folders last accessed more than a day ago deleted. The new
    ''' folder has a fresh access time, so it survives the sweep. Delete failures are ignored; any
    ''' other failure is reported and returns Nothing.
    ''' </summary>
    Public Overridable Function PrepararRuta(ReferenciaFecha As String) As String
        Try
            Dim Directorio As IO.DirectoryInfo = New IO.DirectoryInfo(RutaFicherosTemporales & "\j" & ReferenciaFecha)
            Dim ret = Directorio.FullName
            If Not Directorio.Exists Then
                IO.Directory.CreateDirectory(Directorio.FullName)
                Dim DirectorioConTemp As IO.DirectoryInfo = New IO.DirectoryInfo(RutaFicherosTemporales)
                For Each aItem In DirectorioConTemp.GetDirectories("j*")
                    If (DateTime.Now - aItem.LastAccessTime).TotalDays > 1 Then
                        'borramos todos los que tiene más de un dia
                        Try
                            aItem.Delete(True)
                        Catch ex As Exception
                            'se pueden producir exepciones de permisos sobre los ficheros al borrar
                        End Try
                    End If
                Next
            End If
            Return ret
        Catch ex As Exception
            TrataError(ex, "PrepararRuta")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''Es invocada por otros miembros. Efectúa la evaluación de un script con el interprete Jscript,
    '''Si encuentra errores de sintaxis los reporta con detalles
    ''' </summary>
    Public Overridable Function EvaluaScript(aStrScript As String, ByRef Mensaje As String) As cCalcResultadoScript
        Try

            Dim mBd = New cCalcBd(BaseDatos)
            Dim BeginTime = DateTime.Now
            ' `AddDebugInfo` may return Nothing, so every later use of `DebugItem` is guarded.
            Dim DebugItem As CDebugItem = BaseDatos.AddDebugInfo(aStrScript)
            If DebugItem IsNot Nothing Then
                DebugItem.Lenguaje = CDebugItem.eTipoLenguaje.Javascript
            End If

            Dim FinalScript As String
            Dim Ret As cCalcResultadoScript
            ' These are the same object instances as `pInfoError` and `pResult`, so whatever the
            ' script writes into them is visible here after `Eval`.
            Dim parametersEvaluator As Object() = pCrearArrayDeParametros

            Dim ScriptIdxFinEncabezado As String = pJscriptsource.Substring(0, pJscriptsource.IndexOf("[SUSTITUIRXEXPRESION]")).Split(Chr(13)).Length
            FinalScript = pJscriptsource.Replace("[SUSTITUIRXEXPRESION]", aStrScript).Replace("[SUSTITUIRXEXPRESIONESADICIONALES]", ExpresionesAdicionalesParaScript)

            ' Includes are expanded after wrapping, so blocks in both the user script and the
            ' additional expressions are resolved. Because the expanded text is what gets hashed,
            ' editing an included script produces a different DLL name.
            FinalScript = SustituirIncludes(FinalScript, Nothing, MiCom)


            ' The date in the name gives a separate DLL per day, stored in that day's folder from
            ' `PrepararRuta`. The integer hash has its minus sign removed, spaces become
            ' underscores, and the name is cut to 250 characters.
            Dim Ahora As String = System.DateTime.Now.ToString("yyyyMMdd")
            Dim HashCode As String = FinalScript.GetHashCode
            Dim HashCodeSha As String = _Comunes.cUtilCrypto.sha256_hash(FinalScript)  'lo uso para evitar conflictos por colision del hash math tipico (tipo MD5) 
            'y de nuevo lo mismo con el sha_2565 por si había dos scripts distintos con hash sha común y de toda la vida ambos quieren grabar en la carpeta f (hay scripts muy largos unos > 64Kb y son los primeros )
            Dim DllName As String = "js" & Ahora & HashCode.Replace("-", String.Empty) & HashCodeSha
            DllName = DllName.Trim.Replace(" ", "_")
            If DllName.Length > 250 Then
                DllName = DllName.Substring(0, 250)
            End If

            ' Lookup order: an assembly already loaded in this `AppDomain`, then a DLL file from
            ' an earlier run in today's folder, then a fresh compile.
            Dim DllMainAssembly As System.Reflection.Assembly = SeHaCargadoYaElEnsamblado(DllName)
            If DllMainAssembly Is Nothing Then
                Dim DllNameWithExt As String = DllName & ".dll"
                Dim RutaEscritura As String = PrepararRuta(Ahora)  'buscarla

                Dim RutafiDll As Object = RutaEscritura & "\" & DllNameWithExt
                Dim DllFile As IO.FileInfo = New IO.FileInfo(RutafiDll)
                If DllFile.Exists Then
                    DllMainAssembly = System.Reflection.Assembly.LoadFile(RutafiDll)
                Else
                    Dim compiler As New Microsoft.JScript.JScriptCodeProvider()
                    Dim compilerParams As New CompilerParameters()
                    compilerParams.GenerateInMemory = False
                    compilerParams.IncludeDebugInformation = False
                    compilerParams.GenerateExecutable = True
                    ' Compiler temp files go into the same daily folder, and the `False` flag
                    ' means they are not kept.
                    compilerParams.TempFiles = New CodeDom.Compiler.TempFileCollection(RutaEscritura, False)

                    compilerParams.OutputAssembly = RutafiDll
                    Dim compilerResults As CompilerResults = compiler.CompileAssemblyFromSource(compilerParams, FinalScript)

                    If compilerResults.Errors.HasErrors Then
                        Dim SBErrMsg As New System.Text.StringBuilder
                        SBErrMsg.AppendLine(ERRORCOMPILACION)
                        For Each ce As CompilerError In compilerResults.Errors
                            ' `ce.Line` is shifted by the header offset so the line number refers
                            ' to the user's script, not the wrapped template.
                            SBErrMsg.AppendLine(IIf(ce.IsWarning, "Warning", "Error") & " code=" & ce.ErrorNumber & " Line:" & (ce.Line - ScriptIdxFinEncabezado + 1) & " Column:" & ce.Column & " " & ce.ErrorText)
                        Next
                        SBErrMsg.AppendLine("")
                        ' The report ends with the user script after include expansion, so the
                        ' mapped line numbers can be checked against that text.
                        SBErrMsg.AppendLine(SustituirIncludes(aStrScript, Nothing, MiCom))
                        If DebugItem IsNot Nothing Then
                            DebugItem.Err = SBErrMsg.ToString
                            DebugItem.Tipo = CDebugItem.eTipoCodigo.ErrorCompilacion
                        End If
                        TrataError(SBErrMsg.ToString, "EvaluaScript", MiCom.GetWord(ERRORCOMPILACION, Nothing))
                    End If
                    DllMainAssembly = compilerResults.CompiledAssembly
                End If
            End If


            Dim Evaluatortype As System.Type = DllMainAssembly.GetType("Evaluator.Evaluator")
            Dim Evaluator As Object = Activator.CreateInstance(Evaluatortype)
            ' Setters run after construction and before `Eval`, so the script sees `$sys`, `$user`
            ' and the other globals already filled.
            pSetParametros(Evaluator)
            Dim RetValue As Object = Evaluatortype.InvokeMember("Eval", BindingFlags.InvokeMethod, Nothing, Evaluator, parametersEvaluator)
            ' The error state comes from the template's catch block writing into `pInfoError`.
            ' `alert` and `skipException` decide how `TrataError` reports it.
            If pInfoError.isErr Then
                If DebugItem IsNot Nothing Then
                    DebugItem.Err = pInfoError.fullTrace
                End If
                TrataError(pInfoError.fullTrace, "EvaluaScript", pInfoError.alert, pInfoError.skipException)
            End If
            ' When the script returns nothing or no result object, the $result object is returned
            ' instead, since the script may have filled it in place.
            If RetValue Is Nothing Or Not TypeOf RetValue Is cCalcResultadoScript Then
                'lo busco en el parámetro que espero que venga tambien actualizado en caso de error
                RetValue = pResult
            End If

            If DebugItem IsNot Nothing Then
                ' Elapsed milliseconds are recorded only on paths that reach this point; the Catch
                ' below records none.
                DebugItem.Mseg = CInt((DateTime.Now - BeginTime).TotalMilliseconds)
            End If
            'En caso de llegar aqui con un error es lo que continuará.

            Return RetValue
        Catch ex As Exception
            ' Any failure, including a missing compiled assembly or type, is reported here and the
            ' caller gets Nothing.
            TrataError(ex, "EvaluaScript")
            Return Nothing
        End Try
    End Function


End Class


''' <summary>
''' Evaluates scripts with no form or process, so `$F` and `$P` stay null. `pResult` remains Nothing
''' unless a subclass constructor sets it.
''' </summary>
Public Class cCalculoScriptEvaluator_Repositorio
    Inherits cCalculoScriptEvaluator

    Public Sub New(aCom As cComunArea)
        MyBase.New(aCom, Nothing, Nothing)
    End Sub
End Class

''' <summary>
''' Each of these repository subclasses differs only in the result object it stores in `pResult`.
''' That object must be assigned in the constructor because `pCrearArrayDeParametros` reads
''' `pResult` on every evaluation.
''' </summary>
Public Class cCalculoScriptEvaluator_Repositorio_SQLAcceso
    Inherits cCalculoScriptEvaluator_Repositorio

    Public Sub New(aCom As cComunArea, aRep As cRepositorio)
        MyBase.New(aCom)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_SQLAcceso
        pResult = New cCalcResultadoScript_Repositorio_SQLAcceso(aRep)
    End Sub
End Class

Public Class cCalculoScriptEvaluator_Repositorio_SQLTitulo
    Inherits cCalculoScriptEvaluator_Repositorio

    Public Sub New(aCom As cComunArea, aRep As cRepositorio)
        MyBase.New(aCom)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_SQLTitulo
        pResult = New cCalcResultadoScript_Repositorio_SQLTitulo(aRep)
    End Sub
End Class

Public Class cCalculoScriptEvaluator_Repositorio_SQLIdFormulario
    Inherits cCalculoScriptEvaluator_Repositorio

    Public Sub New(aCom As cComunArea, aRep As cRepositorio)
        MyBase.New(aCom)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_SQLIdFormulario
        pResult = New cCalcResultadoScript_Repositorio_SQLIdFormulario(aRep)
    End Sub
End Class

Public Class cCalculoScriptEvaluator_Repositorio_SQLNbFormulario
    Inherits cCalculoScriptEvaluator_Repositorio

    Public Sub New(aCom As cComunArea, aRep As cRepositorio)
        MyBase.New(aCom)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_NBFormulario
        pResult = New cCalcResultadoScript_Repositorio_NBFormulario(aRep)
    End Sub
End Class

''' <summary>
''' Adds a third `Eval` parameter, `sysIdPadre`, and stores the selected id in `pSys` for `$sys`. A
''' Nothing parent list becomes an empty array, so the script never receives null there.
''' </summary>
Public Class cCalculoScriptEvaluator_RepositorioElemento
    Inherits cCalculoScriptEvaluator

    Protected pSysIdPadre As String() = Nothing
    Public Sub New(aCom As cComunArea, aSysIdElementoSeleccionado As String, aSysIdPadre As String())
        MyBase.New(aCom, Nothing, Nothing)
        pSys.idSelected = aSysIdElementoSeleccionado
        If aSysIdPadre Is Nothing Then
            pSysIdPadre = New String() {}
        Else
            pSysIdPadre = aSysIdPadre
        End If
    End Sub
    Protected Overrides ReadOnly Property pListaParametros_jscriptsource As String
        Get
            ' Must stay in step with `pCrearArrayListDeParametros` below, which appends
            ' `pSysIdPadre` as the third argument.
            Return MyBase.pListaParametros_jscriptsource & ",sysIdPadre"
        End Get
    End Property

    Protected Overrides ReadOnly Property pCrearArrayListDeParametros As ArrayList
        Get
            Dim Ret As ArrayList = MyBase.pCrearArrayListDeParametros
            Ret.Add(pSysIdPadre)
            Return Ret
        End Get
    End Property
End Class

''' <summary>
''' Passes Nothing as the repository, unlike the `cCalculoScriptEvaluator_Repositorio` subclasses,
''' which receive one.
''' </summary>
Public Class cCalculoScriptEvaluator_RepositorioElemento_SQLAcceso
    Inherits cCalculoScriptEvaluator_RepositorioElemento

    Public Sub New(aCom As cComunArea, aSysIdElementoSeleccionado As String, aSysIdPadre As String())
        MyBase.New(aCom, aSysIdElementoSeleccionado, aSysIdPadre)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_SQLAcceso
        pResult = New cCalcResultadoScript_Repositorio_SQLAcceso(Nothing)
    End Sub
End Class

Public Class cCalculoScriptEvaluator_RepositorioElemento_SQLNbFormulario
    Inherits cCalculoScriptEvaluator_RepositorioElemento

    Public Sub New(aCom As cComunArea, aSysIdElementoSeleccionado As String, aSysIdPadre As String())
        MyBase.New(aCom, aSysIdElementoSeleccionado, aSysIdPadre)
        'Inicializamos la propiedad result con un cCalcResultadoScript_Repositorio_NBFormulario
        pResult = New cCalcResultadoScript_Repositorio_NBFormulario(Nothing)
    End Sub
End Class

''' <summary>
''' Exposes a `cProceso` to scripts as `$P`. Most getters return -1 or an empty string when no
''' process was given.
''' </summary>
Public Class cCalcProceso
    Protected pPr As cProceso
    Protected pControl As Boolean
    Protected ReadOnly Property MiCom As cComunArea
        Get
            If pPr Is Nothing Then Return Nothing
            Return pPr.MiCom
        End Get
    End Property
    Protected ReadOnly Property CPr As cCatalogProceso
        Get
            If pPr Is Nothing Then Return Nothing
            Return pPr.CatalogProceso
        End Get
    End Property
    Public Sub New(aAg As cProceso)
        pPr = aAg
    End Sub
    ''' <summary>
    ''' -1 means no process; otherwise the value is the agenda id.
    ''' </summary>
    Public ReadOnly Property id As Integer
        Get
            If pPr Is Nothing Then
                Return -1
            Else
                Return pPr.AgendaId
            End If
        End Get
    End Property
    Public ReadOnly Property name As String
        Get
            If pPr Is Nothing Then
                Return String.Empty
            Else
                Return pPr.CatalogProceso.Nombre
            End If
        End Get
    End Property
    Public ReadOnly Property title As String
        Get
            If pPr Is Nothing Then
                Return String.Empty
            Else
                Return pPr.Agenda.Titulo
            End If
        End Get
    End Property
    Public ReadOnly Property control As Boolean
        Get
            Return pControl
        End Get
    End Property
    Public ReadOnly Property phaseId As Integer
        Get
            Return pPr.CatalogFaseId
        End Get
    End Property
    Public Function mailParticipants() As Boolean
        If pPr Is Nothing Then Return False

    End Function

    ''' <summary>
    ''' Requires `CONFIG_AUTO_URL` to be enabled and non-empty. It saves a link record with the
    ''' agenda and contract ids, then requests `PreviewAgenda.aspx` with that record's id, mail=1
    ''' and the app key, and returns the response body. A "/" is added only when the configured base
    ''' lacks one. Failures return an error text instead of throwing.
    ''' </summary>
    Public Function HTMLTest() As String
        Try
            If pPr Is Nothing Then
                Return String.Empty
            End If
            Dim AutoURL As String = String.Empty
            If MiCom.Habilitado("CONFIG_AUTO_URL") = False Then
                Return String.Empty
            End If
            AutoURL = MiCom.Get_ConfigValue2("CONFIG_AUTO_URL").Trim
            If cUtilCadena.IsNull(AutoURL) Then
                Return String.Empty
            End If
            Dim Ret = String.Empty
            'Primer parametro el idAgenda
            Dim MyEnlacePlan = New cEnlacePlan_URLParams(MiCom.BaseDatos)

            MyEnlacePlan.IdAgenda = pPr.AgendaId
            MyEnlacePlan.IdContrato = MiCom.MiContratoId
            ' The saved record's `Id` is needed in the URL, so nothing is requested if saving
            ' fails.
            If Not MyEnlacePlan.Save() Then
                Return String.Empty
            End If
            Dim CadenaURL As String = AutoURL & IIf(AutoURL.EndsWith("/"), String.Empty, "/") & "PreviewAgenda.aspx?IdEnlace=" & cUtilCadena.Str2URLEncode(MyEnlacePlan.Id) & "&mail=1&app=" & cUtilCadena.Str2URLEncode(MiCom.AppKey)

            Dim mywebrequest As HttpWebRequest

            MiCom.Log("ExecUrl:" & CadenaURL, "OpenUrl")

            mywebrequest = WebRequest.Create(CadenaURL)
            mywebrequest.CookieContainer = New CookieContainer()

            If mywebrequest Is Nothing Then
                Ret = MiCom.GetWord("¬Error al Crear la Llamada a la url") & ":" & CadenaURL
                MiCom.Log("HTMLTest:" & Ret, "ERROR")
                Return Ret
            End If
            Dim webResponse As HttpWebResponse = mywebrequest.GetResponse()

            If webResponse.StatusCode = HttpStatusCode.OK Then
                Dim getResponseStream As Stream = webResponse.GetResponseStream
                Dim oStreamReader As StreamReader = Nothing
                ' The body is decoded with the charset the server declares, or with
                ' `StreamReader`'s default when none is given.
                If webResponse.CharacterSet Is Nothing Then
                    oStreamReader = New StreamReader(getResponseStream)
                Else
                    oStreamReader = New StreamReader(getResponseStream, System.Text.Encoding.GetEncoding(webResponse.CharacterSet))
                End If
                Ret = oStreamReader.ReadToEnd()
                webResponse.Close()
                oStreamReader.Close()

            Else
                Ret = MiCom.GetWord("¬Error al Crear la Llamada a la url") & ": wrong HttpWebRequest.StatusCode "
                MiCom.Log("HTMLTest:" & Ret, "ERROR")
            End If
            Return Ret

        Catch ex As Exception
            MiCom.TrataError(ex.Message, "HTMLTest")
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Alias of `name`.
    ''' </summary>
    Public ReadOnly Property nombre As String
        Get
            Return name
        End Get
    End Property

End Class
''' <summary>
''' clase de uso de un web service basado en REST
''' </summary>
Public Class cCalcWS
    Protected Micom As cComunArea = Nothing
    Protected pRequest As System.Net.HttpWebRequest = Nothing
    Protected pResponse As cCalWSResponse = Nothing

    Protected pBaseUri As String = String.Empty
    Protected pMethod As String = String.Empty
    ''' <summary>
    ''' preferiblemente ha de ser "GET" o "POST"
    ''' </summary>
    Protected pMethodType As String = String.Empty

    ''' <summary>
    ''' por defecto ha de ser "application/json; charset=utf-8"
    ''' </summary>
    Protected pContentType As String = String.Empty
    Protected pMediaType As String = String.Empty
    Protected pAuthType As String = String.Empty
    Protected pTsec As String = String.Empty
    Protected pCredentials As cCalCredential = Nothing
    Protected pBody As String = Nothing

    Public Sub New(aCom As cComunArea)
        Micom = aCom
    End Sub
    Public Property baseUri As String
        Get
            Return pBaseUri
        End Get
        Set(value As String)
            pBaseUri = value
        End Set
    End Property
    Public Property method As String
        Get
            Return pMethod
        End Get
        Set(value As String)
            pMethod = value
        End Set
    End Property
    Public Sub setMethodType(value As String)
        methodType = value
    End Sub

    Public Property methodType As String
        Get
            Return pMethodType
        End Get
        Set(value As String)
            pMethodType = value
        End Set
    End Property

    Public Property contentType As String
        Get
            Return pContentType
        End Get
        Set(value As String)
            pContentType = value
        End Set
    End Property

    Public Property mediaType As String
        Get
            Return pMediaType
        End Get
        Set(value As String)
            pMediaType = value
        End Set
    End Property

    Public Property tsec As String
        Get
            Return pTsec
        End Get
        Set(value As String)
            pTsec = value
        End Set
    End Property

    Public Property authType As String
        Get
            Return pAuthType
        End Get
        Set(value As String)
            pAuthType = value
        End Set
    End Property
    Public Property body As String
        Get
            Return pBody
        End Get
        Set(value As String)
            pBody = value
        End Set
    End Property
    Public Sub setBodyContent(value As String)
        body = value
    End Sub
    ''' <summary>
    ''' The getter creates a credential object on demand. Because `callws` tests the `pCredentials`
    ''' field, credentials are applied whenever this getter or the setter has been used beforehand.
    ''' </summary>
    Public Property credentials As cCalCredential
        Get
            If pCredentials Is Nothing Then
                pCredentials = New cCalCredential
            End If
            Return pCredentials
        End Get
        Set(value As cCalCredential)
            pCredentials = value
        End Set
    End Property

    Public ReadOnly Property response As cCalWSResponse
        Get
            Return pResponse
        End Get
    End Property
    ''' <summary>
    ''' Joins base and method with one slash: "api" or "api/" plus "items" both give "api/items".
    ''' When `method` is empty, the trimmed base alone is used. Only the base is trimmed.
    ''' </summary>
    Public ReadOnly Property FullUrl As String
        Get
            Return pBaseUri.Trim & If(cUtilCadena.IsNull(pMethod), String.Empty, If(pBaseUri.Trim.EndsWith("/"), String.Empty, "/") & pMethod)
        End Get
    End Property
    ''' <summary>
    ''' Each call builds a new request, so settings apply per call. It returns Nothing when creating
    ''' credentials fails or when getting the response throws, and `pResponse` keeps its previous
    ''' value in those cases.
    ''' </summary>
    Public Function callws() As cCalWSResponse
        pRequest = WebRequest.Create(FullUrl)

        If cUtilCadena.IsNotNull(pMethodType) Then
            pRequest.Method = pMethodType
        End If
        If cUtilCadena.IsNotNull(pContentType) Then
            pRequest.ContentType = pContentType
        End If
        If cUtilCadena.IsNotNull(pMediaType) Then
            pRequest.MediaType = pMediaType
        End If

        If pCredentials IsNot Nothing Then
            Try
                pRequest.Credentials = credentials.CreateNetWorkCredential_
            Catch ex As Exception
                Micom.Log(ex, "callws.CreateCredential")
                Return Nothing
            End Try
        End If

        ' The body is written after the method and headers are set, because the request stream
        ' opens the request. With the default GET method, `HttpWebRequest` refuses a body, so
        ' `methodType` must be set to a method such as "POST" first.
        If cUtilCadena.IsNotNull(pBody) Then
            Using streamWriter As StreamWriter = New StreamWriter(pRequest.GetRequestStream())
                streamWriter.Write(pBody)
                streamWriter.Flush()
                streamWriter.Close()
            End Using
        End If
        Try
            pResponse = New cCalWSResponse(Micom, pRequest.GetResponse())
            Return pResponse
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, Micom, "callws", False)
            Return Nothing
        End Try

    End Function

End Class
