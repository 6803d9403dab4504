' Immutable, serializable record of one test outcome: its result type, description, details and
' the local time it was created. The shorter constructors chain down to the three-argument one,
' passing empty strings. When no description is given, that constructor fills in a default based
' on the result.
Imports System.Runtime.Serialization

Namespace ApplicationModel
<DataContract>
Public Class TestResult
    Inherits DataObject

    Public Sub New(passed As TestResultType)
        MyClass.New(passed, "")

    End Sub

    Public Sub New(passed As TestResultType, description As String)

        MyClass.New(passed, description, "")
    End Sub

    Public Sub New(passed As TestResultType, description As String, details As String)
        ResultData = passed
        ' In VB, Nothing compares equal to "", so a null description also gets the default; a
        ' result outside the three listed cases leaves DescriptionData unset.
        If description = "" Then
            Select Case passed
                Case TestResultType.NotFound
                    DescriptionData = "Not Found."
                Case TestResultType.NotPassed
                    DescriptionData = "Not Passed."
                Case TestResultType.Passed
                    DescriptionData = "Passed."
            End Select
        Else
            DescriptionData = description
        End If
        DetailsData = details
        ' Local machine time at the moment of construction.
        TestDateData = Now
    End Sub

    ''' <summary>
    ''' The data-contract members use private setters, so the serializer can fill them while the
    ''' public surface stays read-only.
    ''' </summary>
    <DataMember> Private Property ResultData As TestResultType
    Public ReadOnly Property Result As TestResultType
        Get
            Return ResultData
        End Get
    End Property

    <DataMember> Private Property DescriptionData As String
    Public ReadOnly Property Description As String
        Get
            Return DescriptionData
        End Get
    End Property

    <DataMember> Private Property DetailsData As String
    Public ReadOnly Property Details As String
        Get
            Return DetailsData
        End Get
    End Property

    <DataMember> Private Property TestDateData As Date
    Public ReadOnly Property TestDate As Date
        Get
            Return TestDateData
        End Get
    End Property

End Class
End Namespace
