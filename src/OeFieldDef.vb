' Holds a field's name and its OeFieldType, both set by the constructor and changeable through
' public properties.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Public Class OeFieldDef

    Public Property Name As String
    Public Property FieldType As OeFieldType

    Public Sub New(ByVal name As String, ByVal fieldType As OeFieldType)
        Me.Name = name
        Me.FieldType = fieldType
    End Sub

End Class
