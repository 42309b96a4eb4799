''' <summary>
''' Names shared by the add-ins' code.
''' </summary>
Module Tools
    ''' <summary>
    ''' The regex group that holds an OpenRecordset call's options.
    ''' </summary>
    Public Const scOption As String = "Option"
End Module
