' List described by singular and plural item names, with settable Items and ItemParameter and a
' read-only ItemType giving the element type.
Namespace ApplicationModel
    Public Interface ITitledList

        ReadOnly Property ItemSingularName As String

        ReadOnly Property ItemPluralName As String

        Property Items As TitledListItems

        Property ItemParameter As TitledListItemParameter

        ReadOnly Property ItemType As Type

    End Interface
End Namespace
