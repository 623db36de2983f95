Imports _Comunes

''' <summary>
''' Serializable base that gathers the fixed texts shared by the licence code. It also holds the
''' shared bracket encoder that nested classes use to build identifier strings.
''' </summary>
<Serializable()> _
Public Class cLicBase
#Region "Cadenas de validacion"
    Protected Const P1 As String = "D9255A5C-8EAE-4E6A-AE51-4D127D303FDD"
    Protected Const P2 As String = "0B17067B-07B0-4260-A208-F8438F55594C"
    Protected Const P3 As String = "F74820DC-3C7D-45A7-9EDB-9AB30FFC2FAC"
    Protected Const P4 As String = "F27A70DE-19D5-4152-8F35-BA00B713729F"
    Protected Const P5 As String = "6A658C5A-615E-4AE0-A2DF-92A41EEAFDE6"
    Protected Const P6 As String = "32C4D615-ADEB-445F-8F54-27EEFE8952E6"
    Protected Const P7 As String = "10DC9B1A-CE0D-4CD0-B604-3C2B6155FDA2"
    Protected Const P8 As String = "DB25C143-579A-4154-B7A6-0949AFD63249"
    Protected Const P9 As String = "016C5065-E0DE-4D84-9203-84010C0EABE7"
    Protected Const P10 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789abcdefghijklmnopqrstuvwxyz---"
    Protected Const P30 As String = "5FC226A5592C44F1"
#End Region
#Region "Errores"
    ''' <summary>
    ''' Each error and alert text starts with the same marker character. Callers such as
    ''' GetServerParameters append a colon and the exception message to these texts.
    ''' </summary>
    Public Const ErrGenRequest As String = "¬Error al generar la solicitud"
    Public Const ErrBuildRequest As String = "¬Error al construir el fichero de solicitud"
    Public Const ErrSaveRequest As String = "¬Error al guardar el fichero de solicitud"
    Public Const ErrLicFormat As String = "¬Error al cargar el fichero de licencia. Formato no válido"
    Public Const ErrLicValidate As String = "¬Error al Validar el fichero de licencia"
    Public Const ErrLicLimits As String = "¬Se han excedido los límites de la licencia"
    Public Const ErrLoaddRequest As String = "¬Error al cargar el fichero de solicitud"
    Public Const ErrLoadLic As String = "¬Error al cargar el fichero de licencia"
    Public Const ErrNoLic As String = "¬No hay licencia"
    Public Const ErrNoRequest As String = "¬No existe la solicitud de licencia"
    Public Const ErrVerifParams As String = "¬Error al verificar los parámetros de la licencia"
    Public Const ErrVerifCurrentParams As String = "¬Error al verificar los parámetros de la licencia actual"
    Public Const ErrDiferentRequest As String = "¬La licencia no se corresponde con la solicitud"
    Public Const ErrTipoDeLicenciamientoErroneo As String = "¬Tipo de licenciamiento erróneo"
    Public Const ErrLimiteDeUsuariosRebasado As String = "¬Límite de usuarios rebasado"
    Public Const ErrLimiteDeFasesRebasado As String = "¬Límite de fases rebasado"
    Public Const ErrLimiteDeProcesosRebasado As String = "¬Límite de proceso rebasado"
    Public Const ErrLicenciaCaducada As String = "¬Licencia caducada"
#End Region
#Region "Alertas"
    Public Const AlertBorrarSolicitudDeLicencia As String = "¬Se va borrar la socicitud. Esta operación no podrá deshacerse"
    Public Const AlertBorrarLicencia As String = "¬Se va borrar la licencia de esta instalación. Esta operación no podrá deshacerse"
    Public Const AlertBorrarLicenciaBackup As String = "¬Asegurese de tener una copia de la licencia actual antes de borrar la licencia actual"
#End Region

    ''' <summary>
    ''' Wraps one value in square brackets so that several values can be concatenated and later
    ''' split on "][". Brackets inside the value are escaped first. For example "a[b]" becomes
    ''' "[a-[[-b-]]-]", and a value that cUtilCadena.IsNull treats as null becomes "[]".
    ''' </summary>
    Public Shared Function pGen(ByVal param As String, ByVal Clave As String) As String
        If cUtilCadena.IsNull(param) Then
            pGen = "[]"
        Else
            pGen = "[" & param.Replace("[", "-[[-").Replace("]", "-]]-") & "]"
        End If
    End Function


    ''' <summary>
    ''' Gathers five machine and database identifiers, serialises them with ToString, and parses
    ''' them back with LoadText. IdentifV2List is filled by GetServerParameters but is not part of
    ''' ToString, so it does not survive a round trip through the text.
    ''' </summary>
    <Serializable()> _
    Public Class cLServerInfo
        Public IdentifV1 As String
        Public IdentifV2 As String
        Public IdentifV3 As String
        Public IdentifV4 As String
        Public IdentifV5 As String
        Public IdentifV2List As String = String.Empty

        ''' <summary>
        ''' Parses text in ToString's format. "[a][b][c][d][e]" splits on "][" into "[a", "b", "c",
        ''' "d", "e]". The leading bracket is then stripped from the first piece and the trailing
        ''' bracket from the last. The method returns False for Nothing, for fewer than five pieces,
        ''' or for an empty first piece. Pieces beyond the fifth are ignored.
        ''' </summary>
        Public Function LoadText(ByVal Texto As String) As Boolean
            Dim i() As String
            If Texto Is Nothing Then Return False
            Texto = Texto.Replace("-[[-", "[")
            Texto = Texto.Replace("-]]-", "]]")
            'Hay que partir a mano por los corchetes
            i = Split(Texto, "][", -1, CompareMethod.Text)
            If i.Length < 5 Then Return False
            If i(0).Length <= 0 Then Return False
            IdentifV1 = i(0).Substring(1, i(0).Length - 1)
            IdentifV2 = i(1)
            IdentifV3 = i(2)
            IdentifV4 = i(3)
            IdentifV5 = i(4).Substring(0, i(4).Length - 1)
            LoadText = True
        End Function

        ''' <summary>
        ''' Fills every identifier in a fixed order and then returns the ToString encoding. If any
        ''' step throws, Mensaje receives ErrGenRequest plus the exception text and the result is an
        ''' empty string. Fields that were set before the failure keep their new values. Mensaje is
        ''' left untouched on success.
        ''' </summary>
        Public Function GetServerParameters(ByVal aCom As cComunArea, ByRef Mensaje As String) As String
            Try
                IdentifV1 = GetVolumeSerial("C")
                IdentifV2 = GetActiveMAC()
                IdentifV2List = GetAllMACs()
                IdentifV3 = GetVolumeCapacity("C")
                'Nombre del ordenador
                IdentifV4 = GetCompName()
                'Nombre de la Base de Datos
                IdentifV5 = GetDataBaseName(aCom.BaseDatos)
            Catch ex As Exception
                Mensaje = ErrGenRequest & ":" & ex.Message
                Return String.Empty
            End Try
            Return Me.ToString()
        End Function

        ''' <summary>
        ''' Concatenates the five bracketed identifiers in the order V1 to V5, which is the order
        ''' LoadText expects when it assigns the pieces.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return pGen(IdentifV1, P1) & pGen(IdentifV2, P2) & pGen(IdentifV3, P3) & pGen(IdentifV4, P4) & pGen(IdentifV5, P5)
        End Function

        ''' <summary>
        ''' Win32 call used by GetVolumeSerial and GetVolumeCapacity. Its return value is ignored by
        ''' both callers.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetVolumeInformation")> _
        Private Shared Function GetVolumeInformation(ByVal PathName As String, _
                                    ByVal VolumeNameBuffer As System.Text.StringBuilder, _
                                    ByVal VolumeNameSize As UInt32, _
                                    ByRef VolumeSerialNumber As UInt32, _
                                    ByRef MaximumComponentLength As UInt32, _
                                    ByRef FileSystemFlags As UInt32, _
                                    ByVal FileSystemNameBuffer As System.Text.StringBuilder, _
                                    ByVal FileSystemNameSize As UInt32) As Long
        End Function

        ''' <summary>
        ''' Win32 call. nSize passes the buffer capacity in and receives the length written.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetComputerName")> _
        Private Shared Function GetComputerName(ByVal lpBuffer As System.Text.StringBuilder, ByRef nSize As UInt32) As Boolean
        End Function


        Private Function GetDataBaseName(ByVal BD As cbasedatos)
            Return BD.BDName()
        End Function

        ''' <summary>
        ''' Lists the MAC of every IP-enabled adapter, in enumeration order. Colons are removed and
        ''' each address is wrapped in braces, so "00:1A:2B:3C:4D:5E" becomes "{001A2B3C4D5E}". With
        ''' no enabled adapter the result is an empty string.
        ''' </summary>
        Private Function GetAllMACs() As String
            'find the array of MACs
            Dim tMACs As String = String.Empty
            'struct Win32_NetworkAdapterConfiguration accesed attributes:
            '   String MacAddress
            '   Boolean IPEnabled
            Dim dir As New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim objs As System.Management.ManagementObjectCollection = dir.GetInstances()
            For Each obj As System.Management.ManagementObject In objs
                If CBool(obj("IPEnabled")) Then
                    Dim sMacAddr As String = obj("MacAddress").ToString
                    sMacAddr = sMacAddr.Replace(":", String.Empty)
                    tMACs &= "{" & sMacAddr & "}"
                End If
                ' Every instance is disposed, whether it was used or not.
                obj.Dispose()
            Next
            Return tMACs
        End Function

        ''' <summary>
        ''' Keeps the first IP-enabled adapter's MAC, with colons removed. The loop still visits
        ''' every adapter so that each one gets disposed. With no enabled adapter the result is an
        ''' empty string.
        ''' </summary>
        Private Function GetActiveMAC() As String
            'find the first active MAC
            'struct Win32_NetworkAdapterConfiguration accesed attributes:
            '   String MacAddress
            '   Boolean IPEnabled
            Dim dir As New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim objs As System.Management.ManagementObjectCollection = dir.GetInstances()
            Dim sMacAddr As String = String.Empty
            For Each obj As System.Management.ManagementObject In objs
                If (sMacAddr = String.Empty) AndAlso CBool(obj("IPEnabled")) Then sMacAddr = obj("MacAddress").ToString
                obj.Dispose()
            Next
            sMacAddr = sMacAddr.Replace(":", String.Empty)
            Return sMacAddr
        End Function

        ''' <summary>
        ''' Returns the volume serial number as decimal text. If the call fails, serNum keeps its
        ''' initial 0 and the result is "0".
        ''' </summary>
        Private Function GetVolumeSerial(ByVal strDriveLetter As String) As String
            Dim serNum As UInt32 = 0
            Dim maxCompLen As UInt32 = 0
            Dim VolLabel As System.Text.StringBuilder = New System.Text.StringBuilder(256) ' Label
            Dim Flags As UInt32
            Dim FSName As System.Text.StringBuilder = New System.Text.StringBuilder(256) ' File System Name

            strDriveLetter += ":\\"
            GetVolumeInformation(strDriveLetter, VolLabel, VolLabel.Capacity, serNum, maxCompLen, Flags, FSName, FSName.Capacity)

            Return Convert.ToString(serNum)
        End Function

        ''' <summary>
        ''' Makes the same volume call as GetVolumeSerial, but the returned text is the label
        ''' buffer's capacity rather than any value written by the call.
        ''' </summary>
        Private Function GetVolumeCapacity(ByVal strDriveLetter As String) As String
            Dim serNum As UInt32 = 0
            Dim maxCompLen As UInt32 = 0
            Dim VolLabel As System.Text.StringBuilder = New System.Text.StringBuilder(256) ' Label
            Dim Flags As UInt32
            Dim FSName As System.Text.StringBuilder = New System.Text.StringBuilder(256) ' File System Name

            strDriveLetter += ":\\"
            GetVolumeInformation(strDriveLetter, VolLabel, VolLabel.Capacity, serNum, maxCompLen, Flags, FSName, FSName.Capacity)

            Return VolLabel.Capacity.ToString
        End Function

        ''' <summary>
        ''' Reads the computer name into a 256-character buffer and returns its text with
        ''' surrounding spaces trimmed.
        ''' </summary>
        Private Function GetCompName() As String
            Dim lpBuff As System.Text.StringBuilder = New System.Text.StringBuilder(256)
            Dim nSize As UInt32 = lpBuff.Capacity

            GetComputerName(lpBuff, nSize)
            Return Convert.ToString(lpBuff).Trim
        End Function
    End Class

End Class
