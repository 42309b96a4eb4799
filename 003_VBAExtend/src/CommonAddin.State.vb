Partial Public MustInherit Class CommonAddin
    ''' <summary>
    ''' Set by the first OnConnection, so a second connection does nothing.
    ''' </summary>
    Protected Property Connected As Boolean

    ''' <summary>
    ''' Runs on connection before the commands are added; derived classes find the host's menu here.
    ''' </summary>
    Protected Overridable Sub InitializeAddin()
    End Sub
End Class
