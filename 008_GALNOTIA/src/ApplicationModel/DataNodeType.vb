' Node kinds whose EnumMember values fix the data contract names, so renaming a member leaves
' serialized text unchanged.
Imports System.Runtime.Serialization

Namespace ApplicationModel
    <DataContract>
    Public Enum DataNodeType
        <EnumMember(Value:="M4Node")> M4Node
        <EnumMember(Value:="AuxiliaryNode")> AuxiliaryNode
    End Enum
End Namespace
