' TemplateCopy returns its result typed as ITemplate, so callers need not know the concrete type.
Namespace ApplicationModel
    Public Interface ITemplate
        Function TemplateCopy() As ITemplate
    End Interface

End Namespace
