' Loads WPF resource dictionaries into the running Application and looks up keys in them.
' ResourceWpf resolves keys against Application.Current and turns a failed lookup into Nothing.
' ResourceAdapter.SetResources first makes sure the library's app resources and English language
' dictionary are merged. It then picks a language dictionary from the user setting, or else from
' the installed OS UI language, and appends it through TryMergeResource. Because that dictionary
' is added after the English one, its entries take precedence for keys both define.
Imports System.Windows
Imports GALNOTIA.Tools

Namespace Common

    Public Class ResourceWpf
        Implements IResource

        ''' <summary>
        ''' Returns the resource with key as an object.
        ''' If the lookup failed, the Nothing is returned
        ''' </summary>
        Public Function FindResource(key As String) As Object Implements IResource.FindResource

            Try
                ' Application.FindResource throws when the key is absent, and the catch below is
                ' what turns that into a Nothing result.
                Return Application.Current.FindResource(key)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

    End Class

    Public Class ResourceAdapter

        ' Component URIs of this library: a plain relative Uri would resolve against the program.
        Private Const RESOURCE_PATH As String = "/M4LibWpf;component/Resources/Xaml/"
        Private Const LANGUAGE_EN_RESOURCE As String = RESOURCE_PATH & "LanguageEN.xaml"
        Private Const UI_LANGUAGE_RESOURCE As String = RESOURCE_PATH & "Language[UI].xaml"
        Private Const APP_RESOURCE As String = RESOURCE_PATH & "AppResources.xaml"

        Public Shared Sub SetResources()
            Dim indexAppResource As Integer?
            Dim hasLang As Boolean
            Dim res As ResourceDictionary
            Dim sLanguageResourceFileName As String = ""
            ' Scanning the existing merged dictionaries by their exact Source string keeps a
            ' repeated call from merging the app or English dictionary a second time.
            For Each res In Application.Current.Resources.MergedDictionaries
                If res.Source.ToString = APP_RESOURCE Then
                    indexAppResource = Application.Current.Resources.MergedDictionaries.IndexOf(res)
                End If
                If res.Source.ToString = LANGUAGE_EN_RESOURCE Then
                    hasLang = True
                End If
            Next

            If Not indexAppResource.HasValue Then
                indexAppResource = 0
                ' Only loaded when absent; it goes in at the front of the list.
                res = Application.LoadComponent(New Uri(APP_RESOURCE, UriKind.Relative))
                Application.Current.Resources.MergedDictionaries.Insert(indexAppResource, res)
            End If

            If Not hasLang Then
                res = Application.LoadComponent(New Uri(LANGUAGE_EN_RESOURCE, UriKind.Relative))
                ' Also inserted at index 0, ahead of the app resources, so any later dictionary
                ' defining the same key overrides the English text.
                Application.Current.Resources.MergedDictionaries.Insert(0, res)
            End If

            If GALNOTIA.M4App.UserSettings.LanguageKey <> "" Then
                ' The first language file whose key matches the user setting wins; an empty
                ' setting skips the search entirely.
                For Each languageFile In GALNOTIA.M4App.LanguageFiles
                    If languageFile.LanguageKey = GALNOTIA.M4App.UserSettings.LanguageKey Then
                        sLanguageResourceFileName = RESOURCE_PATH + languageFile.FileName
                        Exit For
                    End If
                Next
            End If
            ' No matching user setting: use the installed OS UI language, e.g. de gives
            ' LanguageDE.xaml.
            If sLanguageResourceFileName = "" Then
                sLanguageResourceFileName = UI_LANGUAGE_RESOURCE.Replace("[UI]", System.Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.ToUpper(GALNOTIA.M4App.InvariantCulture))
            End If
            ' The English dictionary is already merged above, so it is not added again: an OS
            ' language of en gives LanguageEN.xaml, which equals LANGUAGE_EN_RESOURCE and is
            ' skipped.
            If sLanguageResourceFileName <> LANGUAGE_EN_RESOURCE Then
                TryMergeResource(sLanguageResourceFileName)
            End If

        End Sub

        ''' <summary>
        ''' Returns False for an empty name or when the component cannot be loaded, for example no
        ''' dictionary exists for the OS language; the merged list is then left unchanged.
        ''' </summary>
        Private Shared Function TryMergeResource(resource As String) As Boolean
            If resource = "" Then Return False
            Try
                Dim res As ResourceDictionary = Application.LoadComponent(New Uri(resource, UriKind.Relative))
                Application.Current.Resources.MergedDictionaries.Add(res)
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

End Namespace
