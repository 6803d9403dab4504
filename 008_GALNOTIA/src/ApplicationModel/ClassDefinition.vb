' Holds the choice of a class to instantiate and builds objects of it. The class is either a
' standard class picked by guid from a keyed list (through DefinedClasses) or a custom ClassData.
' DefinedClass resolves which one applies, and the standard selection wins whenever it has a guid;
' Header, DefinedClassName, IsEmpty and IsDefined all read that same choice. Changes inside the
' selection, the custom class and the template are re-raised on this item under prefixed names.
' GetObject either copies the stored template or loads a fresh instance, then attaches it to the
' app model and to this item and checks it against RequiredType.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit
Namespace ApplicationModel
<DataContract()> _
Public Class ClassDefinition
    Inherits AppModelItem

    ''' <summary>
    ''' Same as the three-argument constructor with setDefaultClass True, so the list's default
    ''' class is preselected when one exists.
    ''' </summary>
    Public Sub New(definedClassKey As String, appModelItem As AppModelItem)
        MyBase.New(appModelItem)
        _SelectedClass = New DefinedClasses(definedClassKey, True)
    End Sub
    Public Sub New(definedClassKey As String, setDefaultClass As Boolean, appModelItem As AppModelItem)
        MyBase.New(appModelItem)
        _SelectedClass = New DefinedClasses(definedClassKey, setDefaultClass)
    End Sub

    Private _RequiredType As Type
    ''' <summary>
    ''' Mirror of RequiredType: Object reads back as Nothing here, while RequiredType maps Nothing
    ''' to Object, so both views mean "no restriction", under which any result passes the
    ''' IsAssignableFrom check in GetObject.
    ''' </summary>
    <IgnoreDataMember> <Browsable(False)> Public Property RequiredTypeData As Type
        Get
            If Me._RequiredType Is GetType(Object) Then
                Return Nothing
            Else
                Return Me._RequiredType
            End If
        End Get
        Set(value As Type)
            Me._RequiredType = value
        End Set
    End Property
    <IgnoreDataMember> _
    <Browsable(True)> <Description("Type the defined class must be assignable to.")> <Category("ClassDefinition")> _
    <[ReadOnly](True)> <PropertyGrid.Attributes.PropertyOrderAttribute(0)> Public ReadOnly Property RequiredType As Type
        Get
            If Me._RequiredType Is Nothing Then
                Return GetType(Object)
            Else
                Return Me._RequiredType
            End If
        End Get
    End Property
    ''' <summary>
    ''' Order of choice: explicit Title, then the selected standard class's header, then the custom
    ''' class's header, then "[none]". The custom class is read through the field, so building a
    ''' header never creates an empty ClassData.
    ''' </summary>
    <IgnoreDataMember> _
    <Browsable(False)> _
    Public Overrides ReadOnly Property Header As String
        Get
            If Me.Title <> "" Then
                Return Me.Title
            End If
            If Not Me._SelectedClass Is Nothing Then
                If Me._SelectedClass.SelectedClassGuid.HasValue Then
                    Return Me._SelectedClass.SelectedStandardClassData.Header
                End If
            End If
            If Not Me._CustomClass Is Nothing Then
                Return Me._CustomClass.Header
            End If
            Return "[none]"
        End Get
    End Property
    <IgnoreDataMember> _
    <Browsable(True)> <Description("Class name of defined class.")> <Category("ClassDefinition")> _
    <PropertyGrid.Attributes.PropertyOrderAttribute(1)> _
    Public ReadOnly Property DefinedClassName As String
        Get
            ' Goes through DefinedClass, so this throws when the selected guid has no matching
            ' standard class, and it creates an empty custom class when nothing is selected.
            If Me.DefinedClass.ClassName <> "" Then Return Me.DefinedClass.ClassName
            Return "[none]"
        End Get
    End Property
    <IgnoreDataMember()> _
    <Browsable(False)> Public ReadOnly Property TitleResourceKey As String
        Get
            Dim resourceKey As String = Nothing
            ' Only a standard selection yields a DefinedClassData; a plain custom ClassData leaves
            ' the key Nothing.
            Dim defClass As DefinedClassData = TryCast(Me.DefinedClass, DefinedClassData)
            If TypeOf defClass Is DefinedClassData Then
                resourceKey = DirectCast(defClass, DefinedClassData).TitleResourceKey
            End If
            Return resourceKey
        End Get
    End Property
    Private WithEvents _SelectedClass As DefinedClasses
    <Browsable(True)> <Description("Allows you to select defined classes if available or a custom class. If custom class is selected you need to specify class library and full name under CustomClass.")> _
    <Category("ClassDefinition")> <DataMember(EmitDefaultValue:=False)> <PropertyGrid.Attributes.PropertyOrderAttribute(2)> _
    Public Property SelectedClass As DefinedClasses
        Get
            Return Me._SelectedClass
        End Get
        Set(value As DefinedClasses)
            ' Compared by reference, so assigning the same instance raises nothing; Header and
            ' DefinedClassName are announced too because both derive from the selection.
            If Not Me._SelectedClass Is value Then
                Me._SelectedClass = value
                RaisePropertyChanged("Header")
                RaisePropertyChanged("SelectedClass")
                RaisePropertyChanged("DefinedClassName")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Because _SelectedClass is WithEvents, this handler follows whatever instance is assigned. A
    ''' guid change alters the defined class, so the derived properties are refreshed, and every
    ''' nested change is also re-raised as, for example, "SelectedClass.SelectedClassGuid".
    ''' </summary>
    Private Sub OnSelectedClassPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectedClass.PropertyChanged
        Select Case e.PropertyName
            Case "SelectedClassGuid"
                RaisePropertyChanged("Header")
                RaisePropertyChanged("DefinedClass")
                RaisePropertyChanged("DefinedClassName")
        End Select
        RaisePropertyChanged(sender, "SelectedClass." & e.PropertyName)
    End Sub
    Private WithEvents _CustomClass As ClassData
    ''' <summary>
    ''' Serialized form of the custom class: an empty ClassData reads as Nothing and, with
    ''' EmitDefaultValue False, is left out of the stream; assigning the WithEvents field on
    ''' deserialization also hooks its events.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    <PropertyGrid.Attributes.PropertyOrderAttribute(3)> _
    Private Property CustomClassData As ClassData
        Get
            If Me._CustomClass Is Nothing OrElse Me._CustomClass.IsEmpty Then
                Return Nothing
            Else
                Return Me._CustomClass
            End If
        End Get
        Set(value As ClassData)
            Me._CustomClass = value
        End Set
    End Property
    <IgnoreDataMember> _
    <Browsable(True)> <Description("Custom class. Must be specified if SelectedClass is custom class.")> <Category("ClassDefinition")> _
    <PropertyGrid.Attributes.ExpandableObjectAttribute()> _
    Public Property CustomClass As ClassData
        Get
            ' Created lazily and without a change notification, so callers and the property grid
            ' always get an instance to edit.
            If Me._CustomClass Is Nothing Then
                Me._CustomClass = New ClassData()
            End If
            Return Me._CustomClass
        End Get
        Set(value As ClassData)
            If Not Me._CustomClass Is value Then
                Me._CustomClass = value
                RaisePropertyChanged("Header")
                RaisePropertyChanged("CustomClass")
                RaisePropertyChanged("DefinedClassName")
            End If
        End Set
    End Property
    Private Sub OnCustomClassDataPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _CustomClass.PropertyChanged
        RaisePropertyChanged(sender, "CustomClassData." & e.PropertyName)
        ' Only ClassName triggers the derived Header and DefinedClassName notifications; other
        ' nested changes are forwarded just with the "CustomClassData." prefix.
        Select Case e.PropertyName
            Case "ClassName"
                RaisePropertyChanged("Header")
                RaisePropertyChanged("DefinedClassName")
        End Select
    End Sub

    <IgnoreDataMember> _
    <Browsable(False)> _
    Public ReadOnly Property DefinedClass As ClassData
        Get
            ' A set guid overrides any custom class data. If the keyed list holds no item with
            ' that guid, an exception carrying the key, the guid and the parent header is thrown
            ' rather than falling back to the custom class.
            If Not Me.SelectedClass Is Nothing Then
                If Me.SelectedClass.SelectedClassGuid.HasValue Then
                    If SelectedClass.SelectedStandardClassData Is Nothing Then
                        Dim errText As String = "No SelectedStandardClassData found."
                        errText &= vbNewLine & "ClassKey: " & SelectedClass.DefinedClassKey
                        errText &= vbNewLine & "ClassGuid: " & SelectedClass.SelectedClassGuid.ToString
                        If ParentItem IsNot Nothing Then
                            errText &= vbNewLine & "ParentItem: " & ParentItem.Header
                        End If
                        Throw New Exception("ClassDefinition.DefinedClass: " & errText)
                    End If
                    Return Me.SelectedClass.SelectedStandardClassData
                End If
            End If
            ' Without a selection the custom class is returned, created empty if needed, so this
            ' property never returns Nothing.
            Return Me.CustomClass
        End Get
    End Property
    <IgnoreDataMember> _
    <Browsable(False)> _
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Reads the field, not CustomClass, so testing emptiness creates nothing. It relies on
            ' ClassData.IsEmpty while IsDefined relies on ClassData.IsDefined, so the two need not
            ' be exact opposites.
            If Not Me.SelectedClass Is Nothing Then
                If Me.SelectedClass.SelectedClassGuid.HasValue Then
                    Return False
                End If
            End If
            If Not Me._CustomClass Is Nothing AndAlso Not Me._CustomClass.IsEmpty Then
                Return False
            End If
            Return True
        End Get
    End Property
    <IgnoreDataMember> _
    <Browsable(False)> _
    Public ReadOnly Property IsDefined As Boolean
        Get
            If Not Me.SelectedClass Is Nothing Then
                If Me.SelectedClass.SelectedClassGuid.HasValue Then
                    Return True
                End If
            End If
            ' Unlike IsEmpty, this reads CustomClass and so creates an empty custom class when
            ' none exists.
            Return Me.CustomClass.IsDefined
        End Get
    End Property
    ''' <summary>
    ''' Set only when the template raises change events, so WithEvents attaches the handler below to
    ''' it. It is reset to Nothing for a template without events, so the previous template stops
    ''' being listened to.
    ''' </summary>
    Private WithEvents _TemplateNotify As INotifyPropertyChanged
    Private _Template As ITemplate
    <PropertyGrid.Attributes.PropertyOrderAttribute(4)> _
    <Description("Template of your class with properties. To create a template your class must implement ITemplate or inherit DataObject which has a default implementation of ITemplate. If you do not want to preset properties a template is not needed.")> _
    <Category("ClassDefinition")> <DataMember(EmitDefaultValue:=False)> _
    <PropertyGrid.Attributes.ExpandableObjectAttribute()> _
    Public Property Template As ITemplate
        Get
            Return Me._Template
        End Get
        Set(value As ITemplate)
            If Not Me._Template Is value Then
                Me._Template = value
                If TypeOf Me._Template Is INotifyPropertyChanged Then
                    Me._TemplateNotify = DirectCast(Me._Template, INotifyPropertyChanged)
                Else
                    Me._TemplateNotify = Nothing
                End If
                RaisePropertyChanged("Template")
            End If
        End Set
    End Property
    Private Sub OnTemplatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _TemplateNotify.PropertyChanged
        RaisePropertyChanged(sender, "Template." & e.PropertyName)
    End Sub
    Public Sub SetTemplate()
        ' False forces a freshly loaded instance instead of a copy of the current template. An
        ' undefined class makes GetObject return Nothing, which also ends in the "not ITemplate"
        ' exception.
        Dim template = Me.GetObject(False)
        If TypeOf template Is ITemplate Then
            Me.Template = DirectCast(template, ITemplate)
        Else
            Throw New Exception("Type of template  is not ITemplate.")
        End If
    End Sub
    Public Function GetObject() As Object
        Return GetObject(True)
    End Function
    Public Function GetObject(keepTemplate As Boolean) As Object
        ' Reading DefinedClass may throw for an unmatched guid; an undefined class simply yields
        ' Nothing and skips the checks below.
        If Not Me.DefinedClass.IsDefined Then Return Nothing
        Dim resultObject As Object
        ' A stored template wins, and its TemplateCopy carries the preset values; otherwise
        ' ClassLoader builds the object from DefinedClass.
        If keepTemplate AndAlso Me.Template IsNot Nothing Then
            resultObject = Me.Template.TemplateCopy
        Else
            Dim clsLoader As New GALNOTIA.Tools.ClassLoader(Of Object)
            resultObject = clsLoader.GetObject(Me.DefinedClass)
        End If
        ' set use model and parent item if objects is of any of these types
        If TypeOf resultObject Is IComponent Then
            DirectCast(resultObject, IComponent).AppModel = Me.AppModel
        End If
        If TypeOf resultObject Is AppModelItem Then
            DirectCast(resultObject, AppModelItem).ParentItem = Me
        End If
        ' Runs after the wiring above, which is harmless because TypeOf is False for Nothing; a
        ' null result then reaches this exception with the class name and assembly in the message.
        If resultObject Is Nothing Then
            Throw New Exception("Exception in ClassDefinition.GetObject: Object is nothing. Class name: " & Me.DefinedClass.ClassName & " Assembly: " & Me.DefinedClass.AssemblyLocator & ".")
        End If
        ' Example: with RequiredType set to ITemplate, a loaded type that does not implement
        ' ITemplate fails here, while with no required type any result passes.
        If Not Me.RequiredType.IsAssignableFrom(resultObject.GetType) Then
            Throw New Exception("Exception in ClassDefinition.GetObject: " & Me.RequiredType.ToString & " is not assignable from " & resultObject.GetType.ToString & ".")
        End If
        Return resultObject
    End Function
End Class
End Namespace
