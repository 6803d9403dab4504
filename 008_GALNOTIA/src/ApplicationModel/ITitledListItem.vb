' Item shown in a titled list, with a read-only Header and an editable Title.
Namespace ApplicationModel
    Public Interface ITitledListItem

        ReadOnly Property Header As String

        Property Title As String

    End Interface
End Namespace
