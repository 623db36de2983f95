' Stand-in for the outside file stores and HTTP servers that the code calls: starts
' FileStoreServer from the command line.
Namespace FileStore

    ''' <summary>
    ''' FileStore.exe FOLDER [PORT]: serves FOLDER on http://127.0.0.1:PORT/ (8765 by default) until
    ''' the process is ended.
    ''' </summary>
    Public Module Program

        Public Sub Main(args As String())
            If args.Length < 1 Then
                Console.Error.WriteLine("FileStore.exe FOLDER [PORT]")
                Environment.Exit(2)
            End If
            Dim servidor As New FileStoreServer(args(0), If(args.Length > 1, CInt(args(1)), 8765))
            servidor.Start()
            Console.WriteLine("FileStore listening on " & servidor.Url)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub

    End Module

End Namespace
