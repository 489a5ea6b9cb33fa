''' <summary>
''' Seeds the add-in's registry options with defaults. Each entry is read through Bdr_LireOption and
''' written through Bdr_EcrireOption. Most entries are written only when their stored value is empty
''' or missing. Running this again therefore keeps whatever the user already chose.
''' </summary>
Module OE_Initialisation_Base_de_registres


    Sub Initialiser_Base_de_registres()

        If Bdr_LireOption("Cadastre_dxf_chemin") = "" Then Bdr_EcrireOption("Cadastre_dxf_chemin", "C:\Elysee_zw\_tmp\_cad\Dxf\")
        ' Unlike every other entry, this URL is written on each call, replacing any stored value.
        Bdr_EcrireOption("Cadastre_dxf_url", "https://cadastre.data.gouv.fr/data/dgfip-pci-vecteur/2026-06-01/dxf/feuilles/")


        ' From here on, each default is seeded only when the option reads back as an empty string,
        ' so repeated calls leave existing settings untouched.
        If Bdr_LireOption("InsIgn_LastCalque") = "" Then Bdr_EcrireOption("InsIgn_LastCalque", "0")
        If Bdr_LireOption("InsIgn_LastClef_r") = "" Then Bdr_EcrireOption("InsIgn_LastClef_r", "selection_oe")
        If Bdr_LireOption("InsIgn_LastFader") = "" Then Bdr_EcrireOption("InsIgn_LastFader", "0")
        If Bdr_LireOption("InsIgn_LastFormat_r") = "" Then Bdr_EcrireOption("InsIgn_LastFormat_r", "image/jpeg")
        If Bdr_LireOption("InsIgn_LastPath") = "" Then Bdr_EcrireOption("InsIgn_LastPath", "C:\Wellevio_zw\_tmp\_Ign tiles")
        If Bdr_LireOption("InsIgn_LastService_r") = "" Then Bdr_EcrireOption("InsIgn_LastService_r", "HR.ORTHOIMAGERY.ORTHOPHOTOS")
        If Bdr_LireOption("InsIgn_LastSize_r") = "" Then Bdr_EcrireOption("InsIgn_LastSize_r", "1024")
        If Bdr_LireOption("InsIgn_LastSrc_r") = "" Then Bdr_EcrireOption("InsIgn_LastSrc_r", "IGNF:LAMB93")
        If Bdr_LireOption("InsIgn_LastTileSize") = "" Then Bdr_EcrireOption("InsIgn_LastTileSize", "1000")

    End Sub

End Module
