' Registers the modal Oe_InsIgn command. It inserts IGN tiles by calling Oe_Ign_F.InsertIgnTiles
' with the fixed arguments "r" and "N".
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports System.Windows.Forms
Namespace Global.CallaLix
Public Class OE_Ign_Tiles

    <CommandMethod("Oe_InsIgn", CommandFlags.Modal)>
    Public Sub Oe_InsIgn()
        CallaLix.Oe_Ign_F.InsertIgnTiles("r", "N")
    End Sub
End Class
End Namespace
