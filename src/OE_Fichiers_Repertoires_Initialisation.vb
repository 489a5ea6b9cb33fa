' Makes sure the fixed local working folders for DXF files, logs and tiles exist, creating any
' that are missing.
Imports ZwSoft.ZwCAD.ApplicationServices
Module OE_Fichiers_Repertoires_Initialisation

    Public Sub Initialiser_Repertoires()
        Test_et_creer_repertoire("C:\Wellevio_zw\_tmp\_cad\Dxf\")
        Test_et_creer_repertoire("C:\Wellevio_zw\_tmp\_log\")
        Test_et_creer_repertoire("C:\Wellevio_zw\_tmp\_log")
        Test_et_creer_repertoire("C:\Wellevio_zw\_tmp\_Ign tiles")
    End Sub


End Module
