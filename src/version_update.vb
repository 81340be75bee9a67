''' <summary>
''' Module exposing one public procedure, CheckNewVer, whose body is empty.
''' </summary>
Module version_update
    ''' <summary>
    ''' Takes no arguments and returns at once, so calling it changes nothing.
    ''' </summary>
    Public Sub CheckNewVer()

    End Sub
End Module
