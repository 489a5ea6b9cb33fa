' Registers the modal Oe_InsCad command. The command inserts cadastre data by calling
' OE_Cadastre_F.OE_Inserer_Cadastre with no arguments.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports System.Windows.Forms
Namespace Global.CallaLix
Public Class OE_Cadastre
    <CommandMethod("Oe_InsCad", CommandFlags.Modal)>
    Public Sub Oe_InsCad()
        CallaLix.OE_Cadastre_F.OE_Inserer_Cadastre()
    End Sub
End Class
End Namespace
