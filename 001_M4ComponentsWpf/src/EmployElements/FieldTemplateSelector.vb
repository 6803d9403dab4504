' Chooses the display template for each field of an employ row. A custom template registered for
' the row's access node, the field's access key and its data type wins first. Otherwise the choice
' follows read and write permission, then whether a selection list exists, then the data type and
' the phone flag. Any failure is logged and falls back to ExceptionTemplate.
Imports System.Windows
Imports System.Windows.Controls

Namespace EmployElements
Public Class FieldTemplateSelector
    Inherits DataTemplateSelector
    ''' <summary>
    ''' These template properties are assigned from outside, and any of them left unset makes
    ''' SelectTemplate return Nothing for that case.
    ''' </summary>
    Public Property StringFieldTemplate As DataTemplate
    Public Property PhoneNumberFieldTemplate As DataTemplate
    Public Property ReadOnlyPhoneFieldTemplate As DataTemplate
    Public Property ImageFieldTemplate As DataTemplate

    Public Property SelectionFieldTemplate As DataTemplate
    Public Property SelectionFieldImageTemplate As DataTemplate
    Public Property BooleanFieldTemplate As DataTemplate
    Public Property DateFieldTemplate As DataTemplate
    Public Property TimeFieldTemplate As DataTemplate
    Public Property DateTimeFieldTemplate As DataTemplate
    Public Property ReadOnlyFieldTemplate As DataTemplate
    Public Property HiddenFieldTemplate As DataTemplate
    Public Property ExceptionTemplate As DataTemplate
    '>>> implement SelectTemplate>>>
    Public Overrides Function SelectTemplate(ByVal item As Object,
        ByVal container As DependencyObject) As DataTemplate

        ' This is declared outside the Try so the Catch can write the error message onto the view
        ' when the cast has already succeeded.
        Dim employFieldView As M4ComponentsView.EmployElements.EmployFieldView = Nothing
        Try
            ' A null item throws here and is then caught locally, so a null item yields
            ' ExceptionTemplate with no message recorded.
            If item Is Nothing Then
                Throw New ArgumentNullException("item")
            Else
                ' A non-EmployFieldView item throws an invalid cast, and employFieldView stays
                ' Nothing in the Catch.
                employFieldView = CType(item, M4ComponentsView.EmployElements.EmployFieldView)

                ' RETURN ESPECIFIC TEMPLATE (Defined in AdditionalsResources.xaml)
                Dim template = employFieldView.EmployRowView.ComponentCommons.EmployFieldTemplates.GetEmployFieldTemplate(
                        employFieldView.EmployRowView.EmployRow.AccessNode.AccessKey, employFieldView.EmployField.AccessField.AccessKey,
                        employFieldView.EmployField.AccessField.DataField.DataType)

                ' A registered custom template overrides all permission and type rules below.
                If template IsNot Nothing Then
                    ' "AdditionalsResources.xaml" file MUST be added in Component's Resource  (Like: \Country\YesNo\YesNoComponent.xaml)
                    Return template.GetDataTemplate(employFieldView)
                Else
                    ' Without read permission the field is hidden, whatever its type.
                    If employFieldView.EmployField.ReadPermission Then
                        If employFieldView.EmployField.WritePermission Then
                            ' For editable fields a selection list takes precedence over the data
                            ' type, and an image header picks the image variant.
                            If employFieldView.EmployField.AccessField.SelectionList IsNot Nothing Then
                                If employFieldView.EmployField.AccessField.SelectionList.HasImageHeader Then
                                    Return Me.SelectionFieldImageTemplate
                                Else
                                    Return Me.SelectionFieldTemplate
                                End If
                            Else
                                ' Editable fields are matched by data type; any type not listed,
                                ' such as text, becomes a phone or string editor depending on
                                ' IsPhoneNumber.
                                Select Case employFieldView.EmployField.AccessField.DataField.DataType
                                    Case GALNOTIA.ApplicationModel.DataType.BooleanData
                                        Return Me.BooleanFieldTemplate
                                    Case GALNOTIA.ApplicationModel.DataType.ImagePathData
                                        Return Me.ImageFieldTemplate
                                    Case GALNOTIA.ApplicationModel.DataType.DateData
                                        Return Me.DateFieldTemplate
                                    Case GALNOTIA.ApplicationModel.DataType.TimeData
                                        Return Me.TimeFieldTemplate
                                    Case GALNOTIA.ApplicationModel.DataType.DateTimeData
                                        Return Me.DateTimeFieldTemplate
                                    Case Else
                                        If employFieldView.EmployField.AccessField.IsPhoneNumber Then
                                            Return Me.PhoneNumberFieldTemplate
                                        Else
                                            Return Me.StringFieldTemplate
                                        End If
                                End Select
                            End If
                        Else
                            ' Read-only fields keep the boolean and image templates but lose the
                            ' date and time editors. For example, a read-only DateData field that
                            ' is not a phone number gets ReadOnlyFieldTemplate.
                            Select Case employFieldView.EmployField.AccessField.DataField.DataType
                                Case GALNOTIA.ApplicationModel.DataType.BooleanData
                                    Return Me.BooleanFieldTemplate
                                Case GALNOTIA.ApplicationModel.DataType.ImagePathData
                                    Return Me.ImageFieldTemplate
                                Case Else
                                    If employFieldView.EmployField.AccessField.IsPhoneNumber Then
                                        Return Me.ReadOnlyPhoneFieldTemplate
                                    Else
                                        Return Me.ReadOnlyFieldTemplate
                                    End If
                            End Select
                        End If
                    Else
                        Return Me.HiddenFieldTemplate
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is logged with its message, and the message is copied onto the view so
            ' that ExceptionTemplate can show it.
            GALNOTIA.Tools.LogManager.LogException("Exception in FieldTemplateSelector.SelectTemplate:" & vbNewLine & ex.Message, ex)
            If employFieldView IsNot Nothing Then
                employFieldView.ExceptionMessage = ex.Message
            End If
            Return Me.ExceptionTemplate
        End Try

    End Function
End Class
End Namespace
