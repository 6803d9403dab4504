' Sets up a property grid for application-model objects by pairing edit targets with editing
' templates taken from resources. Each EditorTemplateDefinition lists targets, either a Type
' (matching properties of that type) or a string (matching properties with that name), and one
' template found with FindResource. The definitions are built after InitializeComponent so that
' the resources FindResource searches are already loaded; a missing key makes FindResource throw
' and the constructor fail.
Imports GALNOTIA.ApplicationModel

Imports Xceed.Wpf.Toolkit.Core
Imports Xceed.Wpf.Toolkit.Core.Utilities
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports Xceed.Wpf.Toolkit.PropertyGrid.Editors

Namespace Common

    Partial Public Class AppModelPropertyGrid
        Inherits Xceed.Wpf.Toolkit.PropertyGrid.PropertyGrid


        Public Sub New()
            Me.InitializeComponent()

            ' Must stay after InitializeComponent, because every template key used in
            ' DefineCustomEditors is looked up in resources that the XAML loads.
            DefineCustomEditors()

        End Sub


        Private Sub DefineCustomEditors()

            ' The variable def is reused, but each block assigns a fresh instance before filling
            ' it, so definitions already added to EditorDefinitions are not altered.
            Dim def As New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(Boolean))
            def.EditingTemplate = FindResource("BoolenTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' One definition can mix kinds of target: every property named AccessKey, and every
            ' Guid property whatever its name, gets the copy editor.
            def.TargetProperties.Add(NameOf(AccessField.AccessKey))
            def.TargetProperties.Add(GetType(Guid))
            def.EditingTemplate = FindResource("CopyEditorTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(TimeSpanInfo))
            def.EditingTemplate = FindResource("TimeSpanEditorTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' NameOf yields only the member name, so this matches a property of that name on any
            ' selected object, not just on ParameterField.
            def.TargetProperties.Add(NameOf(ParameterField.ParameterDataField))
            def.EditingTemplate = FindResource("ParameterDataFieldTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' A plain string literal matches by name exactly like the NameOf entries, but unlike
            ' them a renamed property is not caught at compile time.
            def.TargetProperties.Add("ValueField")
            def.EditingTemplate = FindResource("ValueFieldTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(AccessModelNode))
            def.EditingTemplate = FindResource("AccessModelNodeTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' These type targets can overlap with name targets elsewhere; for example a String
            ' property named Description matches both this definition and the multiline one below,
            ' so the grid has to choose between two templates.
            def.TargetProperties.Add(GetType(String))
            def.TargetProperties.Add(GetType(Integer))
            def.TargetProperties.Add(GetType(Decimal))
            ' ParameterValue gets the text box by name, whatever type that property is declared
            ' with.
            def.TargetProperties.Add(NameOf(ParameterField.ParameterValue))
            def.EditingTemplate = FindResource("TextBoxTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(DefaultValueObject))
            def.EditingTemplate = FindResource("DefaultValueTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' Name-only targets such as Description, Version and Template apply to a property of
            ' that name on any selected object.
            def.TargetProperties.Add("Description")
            def.EditingTemplate = FindResource("MultilineTextBoxTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add("Version")
            def.EditingTemplate = FindResource("VersionTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add("Template")
            def.EditingTemplate = FindResource("TemplateTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(DefinedClasses))
            def.EditingTemplate = FindResource("DefinedClassesTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' All of these model types share the one template keyed HeaderTemplate.
            def.TargetProperties.Add(GetType(ClassData))
            def.TargetProperties.Add(GetType(DBStatusData))
            def.TargetProperties.Add(GetType(Permission))
            def.TargetProperties.Add(GetType(RootPermission))
            def.TargetProperties.Add(GetType(DataField))
            def.TargetProperties.Add(GetType(DataNode))
            def.TargetProperties.Add(GetType(DataProperties))
            def.TargetProperties.Add(GetType(AccessDataProperties))
            def.TargetProperties.Add(GetType(DataFilter))
            def.TargetProperties.Add(GetType(ClassDefinition))

            def.EditingTemplate = FindResource("HeaderTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' ClassDefinition values use HeaderTemplate by type, while a property named
            ' DefinedClassName gets its own template by name.
            def.TargetProperties.Add(NameOf(ClassDefinition.DefinedClassName))
            def.EditingTemplate = FindResource("ClassDefinitionHeaderTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(NameOf(ClassData.Library))
            def.EditingTemplate = FindResource("LibraryDataTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(NameOf(ComponentNode.IconSource))
            def.EditingTemplate = FindResource("IconSourceTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(AppModelGroups))
            def.EditingTemplate = FindResource("AppModelGroupsTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(PermissionRoles))
            def.EditingTemplate = FindResource("PermissionTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(NameOf(DataModel.DBDefinitionInfo))
            def.EditingTemplate = FindResource("DBDefinitionInfoTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(NameOf(AccessField.SelectionList))
            def.EditingTemplate = FindResource("SelectionListTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' The target is the ITitledList interface, not a concrete list class.
            def.TargetProperties.Add(GetType(ITitledList))
            def.EditingTemplate = FindResource("CollectionTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            def.TargetProperties.Add(GetType(DataModelIDObject))
            def.EditingTemplate = FindResource("DataModelIDEditorTemplate")
            Me.EditorDefinitions.Add(def)

            def = New EditorTemplateDefinition

            ' System.Enum is the base type of every enum, so this is the entry aimed at enum-typed
            ' properties.
            def.TargetProperties.Add(GetType(System.Enum))
            def.EditingTemplate = FindResource("EnumTemplate")
            Me.EditorDefinitions.Add(def)
        End Sub
    End Class
End Namespace
