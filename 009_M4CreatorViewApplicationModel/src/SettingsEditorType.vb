''' <summary>
''' Chooses whether settings are edited in a property grid or a custom control; PropertyGrid is the
''' default (zero) value.
''' </summary>
Public Enum SettingsEditorType
    PropertyGrid
    CustomControl
End Enum
