' ZWCAD stand-in: reads and writes a drawing as DXF text.
Imports ZwSoft.ZwCAD.DatabaseServices

Friend Module DxfFile
    Sub Read(db As Database, fileName As String)
        Throw New NotImplementedException()
    End Sub
    Sub Write(db As Database, fileName As String)
        Throw New NotImplementedException()
    End Sub
End Module
