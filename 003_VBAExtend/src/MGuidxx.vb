''' <summary>
''' A GUID prefix two digits short; the MonthCalendar and Panel GUIDs extend it.
''' </summary>
Module MGuidxx

    ' VBAExtend
    Public Const Guidxx As String = "AAA00961-7605-8392-AAAA-0000000000"

End Module
