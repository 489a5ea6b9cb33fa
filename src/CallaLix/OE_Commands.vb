' Registers the modal Oe_Ribbon command. Its only action is a call to
' CallaLix_Ribbon.CallaLix_Ribbon_Maker, so everything that builds the ribbon lives in that
' method.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports System.Windows.Forms
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports System.Data.SQLite



Namespace Global.CallaLix
Public Class OE_Commands
    <CommandMethod("Oe_Ribbon", CommandFlags.Modal)>
    Public Sub Oe_Ribbon()
        CallaLix.CallaLix_Ribbon.CallaLix_Ribbon_Maker()
    End Sub
End Class
End Namespace
