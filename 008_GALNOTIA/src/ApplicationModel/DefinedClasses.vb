' Holds the selection, by guid, of one standard class among the settings entries that share a key.
' Intro builds that filtered list from the key both on construction and after deserialization,
' because only the key and the guid are serialized. SelectedStandardClassData looks the guid up in
' that list, and SelectedStandardClassDataObject exposes the same selection as Object for binding.
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract()> Public Class DefinedClasses
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Sub New()
        Me.Intro()
    End Sub
    Public Sub New(definedClassKey As String, setDefaultClass As Boolean)
        ' The key must be stored before Intro, which reads it; a default is applied only when
        ' matching entries exist and one of them is marked default.
        Me._DefinedClassKey = definedClassKey
        Me.Intro()
        If setDefaultClass Then
            If Me._DefinedClassesSource IsNot Nothing AndAlso
                Me._DefinedClassesSource.DefaultClassData IsNot Nothing Then
                Me.SelectedClassGuid = Me._DefinedClassesSource.DefaultClassData.Guid
            End If
        End If
    End Sub
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        Me.Intro()
    End Sub
    Private Sub Intro()
        ' An empty key, or a key with no matching entries, leaves the source Nothing; changing
        ' DefinedClassKey later does not rebuild it.
        If Me._DefinedClassKey <> "" Then
            Dim matchingClasses As New DefinedClassesData
            For Each itm In M4App.AppSettings.DefinedClassesData.Items
                If itm.Key = Me._DefinedClassKey Then
                    matchingClasses.Items.Add(itm)
                End If
            Next
            If matchingClasses.Items.Count > 0 Then
                Me._DefinedClassesSource = matchingClasses
            End If
        End If
    End Sub
    <DataMember(EmitDefaultValue:=False)> <Browsable(False)> _
    Public Property DefinedClassKey As String

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Public Property SelectedClassGuid As System.Nullable(Of System.Guid)
        Get
            Return Me._ClassGuid
        End Get
        Set(value As Guid?)
            Me._ClassGuid = value
            RaisePropertyChanged("SelectedClassGuid")
            ' Both names are raised on every set, even for an unchanged value.
            RaisePropertyChanged("SelectedStandardClassDataObject")
        End Set
    End Property
    Private _ClassGuid As System.Nullable(Of System.Guid)

    <IgnoreDataMember> _
    <Browsable(False)>
    Public ReadOnly Property SelectedStandardClassData As ApplicationModel.DefinedClassData
        Get
            For Each stndCls In Me.DefinedClassesSource.Items
                ' Nullable comparison: with no guid selected nothing matches, so the result is
                ' Nothing, just as it is for a guid absent from the list.
                If stndCls.Guid = Me._ClassGuid Then
                    Return stndCls
                End If
            Next
            Return Nothing
        End Get
    End Property
    <IgnoreDataMember> _
    <Browsable(False)>
    Public Property SelectedStandardClassDataObject As Object
        Get
            Return Me.SelectedStandardClassData
        End Get
        Set(value As Object)
            ' Anything other than a DefinedClassData, Nothing included, clears the selection.
            If TypeOf value Is DefinedClassData Then
                Me.SelectedClassGuid = DirectCast(value, DefinedClassData).Guid
            Else
                Me.SelectedClassGuid = Nothing
            End If
        End Set
    End Property
    <IgnoreDataMember> _
    <Browsable(False)>
    Public ReadOnly Property DefinedClassesSource As DefinedClassesData
        Get
            ' While no source exists, a new empty list is returned on every read, so callers can
            ' enumerate without a null check.
            If Me._DefinedClassesSource Is Nothing Then
                Return New DefinedClassesData
            Else
                Return Me._DefinedClassesSource
            End If
        End Get
    End Property
    Private _DefinedClassesSource As DefinedClassesData
End Class
End Namespace
