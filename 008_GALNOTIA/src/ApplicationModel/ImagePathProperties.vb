Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.IO

Namespace ApplicationModel

    <DataContract()>
    Public Class ImagePathProperties
        Inherits NullableDataProperties

        Private Const PATH_LENGTH As Integer = 255

        Private _Height As Double?
        Private _Width As Double?
        Private _ImageRepository As String


        Public Overrides ReadOnly Property Size As Integer
            Get
                ' Image paths are limited to PATH_LENGTH (255) characters.
                Return PATH_LENGTH
            End Get
        End Property


        <DataMember()>
        <Browsable(True), Category("ImagePathProperties"), Description("Height of image.")>
        Public Property Height As Double?
            Get
                Return Me._Height
            End Get
            Set(value As Double?)
                Me._Height = value
                RaisePropertyChanged("Height")
            End Set
        End Property


        <DataMember()>
        <Browsable(True), Category("ImagePathProperties"), Description("Width of image.")>
        Public Property Width As Double?
            Get
                Return Me._Width
            End Get
            Set(value As Double?)
                Me._Width = value
                RaisePropertyChanged("Width")
            End Set
        End Property

        <DataMember()>
        <Browsable(True), Category("ImagePathProperties"), Description("Path to image repository.")>
        Public Property ImageRepository As String
            Get
                Return Me._ImageRepository
            End Get
            Set(value As String)
                Me._ImageRepository = value
                RaisePropertyChanged("ImageRepository")
            End Set
        End Property


        Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
            ' Any object type passes the type check. Only the null rule applies.
            Return BasicValidation(value, GetType(Object), targetIsMandatory)
        End Function


        ' Retrieves the full path including the given value in the ImageValue of the repository directory of the imagePathProperties.
        Public Function GetRepositoryPath(imageValue As String) As String
            ' An empty or Nothing repository gives Nothing, with no fallback to the import path.
            If Me.ImageRepository = "" Then
                Return Nothing
            End If
            Return GetRepositoryPath(imageValue, Me.ImageRepository)
        End Function


        ' Retrieves the full path including the given value in the ImageValue of
        ' 1) the repository directory of the imagePathProperties if the ImageValue contains the necessary information or else
        ' 2) the original directory of the imported image.
        Public Function GetRepositoryOrImportPath(imageValue As String) As String
            Dim resultPath As String = Nothing
            If Me.ImageRepository <> "" Then
                resultPath = GetRepositoryPath(imageValue, Me.ImageRepository)
            End If
            ' Falls back to the import path when there is no repository or the value holds no
            ' usable repository part.
            If resultPath = "" Then
                Return GetImportPath(imageValue)
            Else
                Return resultPath
            End If
        End Function


        ' Retrieves the full path including the given value in the ImageValue of
        ' 1) the repository directory given in the separated repositoryPath or else
        ' 2) the original directory of the imported image.
        Public Shared Function GetRepositoryOrImportPath(imageValue As String, repositoryPath As String) As String
            Dim resultPath As String = Nothing
            If repositoryPath <> "" Then
                resultPath = GetRepositoryPath(imageValue, repositoryPath)
            End If
            If resultPath = "" Then
                Return GetImportPath(imageValue)
            Else
                Return resultPath
            End If
        End Function


        ' Retrieves the value with the origin directory of the imported image including GUID and FileExtension.
        Public Shared Function GetImportPath(imageValue As String) As String
            ' VB compares Nothing as "", so a Nothing value also throws here.
            If imageValue = "" Then
                Throw New System.ArgumentNullException("imageValue")
            End If

            ' The import path is the part before the first "|". A value without "|" is returned
            ' whole.
            Return imageValue.Split("|")(0)
        End Function


        ' Retrieves the full path including the given value in the ImageValue of the given repository directory
        Public Shared Function GetRepositoryPath(imageValue As String, repositoryPath As String) As String
            'Returns filePath from ImageValue that was stored in the repository with GUID, FileExtension and the optional repositoryPath if it contains the optional repositoryPath or from given repositoryPath.
            If imageValue = "" Then
                Throw New System.ArgumentNullException("imageValue")
            End If

            ' Expected formats are "importPath|guid" or "importPath|guid|repositoryPath".
            Dim splittedImageValue = imageValue.ToString.Split("|")

            ' A repository stored in the value overrides the repositoryPath argument. For example,
            ' "a.png|abc|D:\repo" always uses D:\repo.
            If splittedImageValue.Count = 3 Then
                Return GetRepositoryPath(splittedImageValue(0), splittedImageValue(1), splittedImageValue(2))
            ElseIf splittedImageValue.Count = 2 AndAlso repositoryPath <> "" Then
                Return GetRepositoryPath(splittedImageValue(0), splittedImageValue(1), repositoryPath)
            Else
                ' Any other number of parts, or two parts with no repositoryPath, gives Nothing.
                Return Nothing
            End If
        End Function


        ' Retrieves a path with the filename consisting of the given guid and extension concatenated with the given repositoryPath 
        Public Shared Function GetRepositoryPath(importPath As String, guid As String, repositoryPath As String) As String

            ' All three parts are required. An empty one throws ArgumentNullException.
            If importPath = "" Then Throw New System.ArgumentNullException("importPath")
            If guid = "" Then Throw New System.ArgumentNullException("guid")
            If repositoryPath = "" Then Throw New System.ArgumentNullException("repositoryPath")

            ' The file name is built from the guid and the import file's extension. The import
            ' directory is not used.
            Return Path.Combine(repositoryPath, guid & Path.GetExtension(importPath))

        End Function

    End Class

End Namespace
