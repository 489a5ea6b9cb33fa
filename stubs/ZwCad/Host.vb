' ZWCAD stand-in: the host program that loads the plug-in and types its commands.
Module Host
    Sub Main(args As String())
    End Sub
End Module
