''' <summary>
''' Holds the alert-type enumeration, Undefined = 0 through Confirm = 5.
''' </summary>
Public Class cApunteGen

    Public Enum eTiposDeAlert As Integer
        Undefined = 0
        Info = 1
        Ok = 2
        Err = 3
        Warning = 4
        Confirm = 5
    End Enum

End Class
