' Container for a list of standard class entries, with a lazily created collection and a cached
' lookup of the default entry.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports System.ComponentModel
Namespace ApplicationModel
<DataContract()> Public Class DefinedClassesData
    <DataMember()> <Browsable(False)> _
    Public Property Items As ObservableCollection(Of DefinedClassData)
        Get
            If Me._Items Is Nothing Then
                Me._Items = New ObservableCollection(Of DefinedClassData)
            End If
            Return Me._Items
        End Get
        Set(value As ObservableCollection(Of DefinedClassData))
            Me._Items = value
        End Set
    End Property
    Private _Items As ObservableCollection(Of DefinedClassData)
    Public ReadOnly Property DefaultClassData As DefinedClassData
        Get
            ' The first item flagged IsDefault is cached on the first read. The flag is set even
            ' when none is found, so items added or flagged later are not seen and a missing
            ' default stays Nothing.
            If Not Me._IsDefaultClassDataSet Then
                For Each classData In Me.Items
                    If classData.IsDefault Then
                        Me._DefaultClassData = classData
                        Exit For
                    End If
                Next
                Me._IsDefaultClassDataSet = True
            End If
            Return Me._DefaultClassData
        End Get
    End Property
    Private _IsDefaultClassDataSet As Boolean
    Private _DefaultClassData As DefinedClassData
End Class
End Namespace
