''' <summary>
''' Wraps two ZwCAD host calls: reading the application's major version as an integer, and queuing a
''' command string on the active drawing.
''' </summary>
Module OE_Application


    Function OE_Get_version_As_Number() As Integer
        Dim VStr As String = ZwSoft.ZwCAD.ApplicationServices.Application.Version.ToString()

        Try
            Dim sp() = Split(VStr, ".")
            If IsNothing(sp) Then Return 0
            ' A non-numeric first segment fails the implicit conversion to Integer and falls into
            ' the Catch, which gives 0.
            Return sp(0)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function Oe_Send_Command_As_String(Command As String)

        Dim doc = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        doc.SendStringToExecute(Command, True, False, False)

    End Function

End Module
