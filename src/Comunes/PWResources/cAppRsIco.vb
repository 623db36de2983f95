Namespace _PWResources

    ''' <summary>
    ''' Base of the application's icon URL builder (cAppIco). Its builders are shared functions of
    ''' the derived class; callers use nothing of this base directly.
    ''' </summary>
    Public MustInherit Class cAppRsIco
    End Class

End Namespace
