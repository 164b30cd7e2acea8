''' <summary>
''' Three width modes, numbered 0 to 2, with no behavior attached.
''' </summary>
Public Enum AutomatycznaSzerokoscEnum
    JakWProjekcie = 0
    Wzglednie = 1
    WgUzytkownika = 2
End Enum
