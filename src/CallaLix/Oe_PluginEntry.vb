Imports ZwSoft.ZwCAD.Runtime
Namespace Global.CallaLix
''' <summary>
''' Classe d'entrée du module externe, responsable de l'initialisation et de la terminaison du plugin.
''' </summary>
Public Class Oe_PluginEntry
    Implements IExtensionApplication

    ''' <summary>
    ''' Méthode appelée lors de l'initialisation du plugin.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' Runs once when ZWCAD loads the module. Steps run in this order, and an exception from
        ' any step skips the ones after it.
        OE_Fichiers_Repertoires_Initialisation.Initialiser_Repertoires()
        OE_Initialisation_Base_de_registres.Initialiser_Base_de_registres()
        CallaLix_Ribbon.CallaLix_Ribbon_Maker()

        Call OE_GDAL_Native.OE_Init_Crs_Authority()


    End Sub

    ''' <summary>
    ''' Méthode appelée lors de la terminaison du plugin.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

End Class
End Namespace
