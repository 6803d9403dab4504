' Supplies two shared sets of string rules for labels, both limited to 255 characters, and only
' the mandatory set requiring a value.
Imports GALNOTIA.ApplicationModel


Namespace NamedProperties
    Public Class NamedDataProperties
        Public Shared ReadOnly Property MandatoryLabelProperties As StringProperties
            Get
                ' The Static local is created on the first call and reused afterwards. Every
                ' caller gets the same instance, so a change one caller makes to it is seen by
                ' all.
                Static labelProperties As StringProperties
                If labelProperties Is Nothing Then
                    labelProperties = New StringProperties
                    labelProperties.MaxLength = 255
                    labelProperties.NotNull = True
                End If
                Return labelProperties
            End Get
        End Property

        Public Shared ReadOnly Property NullableLabelProperties As StringProperties
            Get
                Static labelProperties As StringProperties
                If labelProperties Is Nothing Then
                    labelProperties = New StringProperties
                    labelProperties.MaxLength = 255
                End If
                Return labelProperties
            End Get
        End Property

    End Class
End Namespace
