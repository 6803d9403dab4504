' Enumerates nine main control kinds, from the start control to the options control.
Namespace Main
    Public Enum MainControlType
        StartControl
        UserDBDefinitionsControl
        DBDefinitionSelectorControl
        AppDBCreatorControl
        AppModelControl
        LicenseControl
        ClientControl
        AboutControl
        OptionsControl
    End Enum
End Namespace
