' Registers two commands that open the coordinate reference system manager. OE_CRS_SET calls
' OE_Crs_Manager_All and OE_CRS_SET_F calls OE_Crs_Manager_Fav. Neither command passes arguments
' or keeps any state.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports System.Windows.Forms
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports System.Data.SQLite

Namespace Global.CallaLix
Public Class OE_Crs

    <CommandMethod("OE_CRS_SET")>
    Public Sub OE_CRS_SET()
        CallaLix.OE_Crs_F.OE_Crs_Manager_All()
    End Sub
    <CommandMethod("OE_CRS_SET_F")>
    Public Sub OE_CRS_SET_F()
        CallaLix.OE_Crs_F.OE_Crs_Manager_Fav()
    End Sub

End Class
End Namespace
