Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools

Namespace ValueConverter
''' <summary>
''' Multi-binding converter: values(0) is the image name and values(1) an optional Boolean that
''' allows a new image to be added.
''' </summary>
Public Class ImageValueConverter
  Implements IMultiValueConverter

#Region "Constants"
  Private Const NO_IMAGE_KEY As String = "NoImageIcon"
  Private Const ADD_IMAGE_KEY As String = "AddImageIcon"
  Private Const ERROR_IMAGE_KEY As String = "ErrorImageIcon"
#End Region

#Region "Implementation of IMultiValueConverter"
  Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
    Dim imagePath As String = ""
    Dim isNewAllowed As Boolean
    Try
      ' Take parameters
      If values IsNot Nothing Then
        ' Take the name from values(0)
        If values.Count > 0 AndAlso values(0) IsNot Nothing AndAlso values(0).ToString <> "" Then
          imagePath = ImagePathProperties.GetRepositoryOrImportPath(values(0).ToString, Nothing)
        End If
        ' Take value "is new allowed" from values(1)
        If values.Count > 1 AndAlso TypeOf values(1) Is Boolean Then
          isNewAllowed = CBool(values(1))
        End If
      End If
      ' An empty path, whether no name was bound or the lookup gave none, shows a placeholder icon
      ' instead of a picture.
      If imagePath = "" Then
        ' There is no any image or there is no image file
        If isNewAllowed Then
          ' If there is new allowed to add image then return the "Add Image" icon
          Return Tools.Resources.GetResource(ADD_IMAGE_KEY)
        End If
        ' There is no allow to add image
        Return Tools.Resources.GetResource(NO_IMAGE_KEY)
      Else
        Dim bmp As BitmapImage
        ' There is image and image file exist
        If M4App.ClientAppModel.AccessModel.CacheListImages Then
          ' The key is the resolved path, so different names resolving to one path share a bitmap.
          If CachedImages.ContainsKey(imagePath) Then
            ' The cache contains the the image then take it
            Return CachedImages.Item(imagePath)
          Else
            ' The cache can not contain the image and we must get it
            bmp = GetImage(imagePath)
            ' Add the image to the cache
            If bmp IsNot Nothing Then CachedImages.Add(imagePath, bmp)
          End If
        Else
          ' The cache is not allowed and we only must take the image
          bmp = GetImage(imagePath)
        End If

        ' GetImage returns Nothing when the file does not exist.
        If bmp Is Nothing Then
          Return Tools.Resources.GetResource(ERROR_IMAGE_KEY)
        Else
          Return bmp
        End If
      End If

    Catch ex As Exception
      ' Any failure, including a malformed path in the Uri, is logged and shown as the error icon
      ' instead of breaking the binding.
      Tools.LogManager.LogException("Exception on ImageValueConverter.Convert: " & ex.Message & " Converting value: " & imagePath, ex)
      Return Tools.Resources.GetResource(ERROR_IMAGE_KEY)
    End Try
  End Function

  Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    ' Do nothing
    Return Nothing
  End Function
#End Region

#Region "Public methods"
#End Region

#Region "Private methods"
  Private Function GetImage(imagePath As String) As BitmapImage
    Dim bitmap As New BitmapImage
    If IO.File.Exists(imagePath) = False Then Return Nothing

    bitmap.BeginInit()
    ' OnLoad decodes the whole file at EndInit and then releases it, so the file is not kept
    ' locked.
    bitmap.CacheOption = BitmapCacheOption.OnLoad
    bitmap.UriSource = New Uri(imagePath)
    bitmap.EndInit()
    Return bitmap

  End Function
#End Region

#Region "Properties"
  ''' <summary>
  ''' Shared by all converter instances and created on first read.
  ''' </summary>
  Private Shared ReadOnly Property CachedImages As Dictionary(Of String, BitmapImage)
    Get
      Static dictionary As New Dictionary(Of String, BitmapImage)
      Return dictionary
    End Get
  End Property
#End Region
End Class
End Namespace
