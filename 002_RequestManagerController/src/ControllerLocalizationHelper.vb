Imports System.Globalization
Imports System.Reflection
Imports System.Resources

''' <summary>
''' Helper class for retrieving localized messages for the Controller
''' </summary>
Public Class ControllerLocalizationHelper
    ''' <summary>
    ''' Gets a localized string by key
    ''' </summary>
    ''' <param name="resourceKey">The resource key</param>
    ''' <param name="language">The language code (en, fr)</param>
    ''' <returns>The localized string or the key if not found</returns>
    ''' <summary>
    ''' Récupère une chaîne de ressources localisée
    ''' </summary>
    ''' <param name="resourceKey">Clé de ressource</param>
    ''' <param name="language">Code de langue (en, fr)</param>
    ''' <returns>Chaîne localisée ou clé si non trouvée</returns>
    Public Shared Function GetString(resourceKey As String, Optional language As String = "en") As String
        ' Any failure, including a missing resource or bad culture, returns the key instead of
        ' throwing.
        Try
            ' Set the culture based on the language
            If String.IsNullOrEmpty(language) Then language = "en"
            ' Only exact lowercase "en" or "fr" are kept; "FR" or "fr-CA" fall back to
            ' English.
            If language <> "en" AndAlso language <> "fr" Then language = "en"

            ' A new ResourceManager is created on every call.
            Dim culture As CultureInfo = New CultureInfo(language)

            ' Load from RequestManager.Controller.ControllerStrings.resx
            Dim manager As ResourceManager = New ResourceManager("RequestManager.Controller.ControllerStrings", Assembly.GetExecutingAssembly())
            ' ResourceManager falls back to neutral resources when the French set lacks a key.
            Dim value As String = manager.GetString(resourceKey, culture)

            ' An empty or missing value returns the key itself, so missing translations show
            ' up as their keys.
            Return If(String.IsNullOrEmpty(value), resourceKey, value)
        Catch ex As Exception
            ' If there's an error, return the key as fallback
            Return resourceKey
        End Try
    End Function

    ''' <summary>
    ''' Gets available languages
    ''' </summary>
    ''' <returns>Dictionary of language code and display name</returns>
    ''' <summary>
    ''' Récupère les langues disponibles
    ''' </summary>
    ''' <returns>Dictionnaire code de langue et nom d'affichage</returns>
    Public Shared Function GetAvailableLanguages() As Dictionary(Of String, String)
        ' A new dictionary is returned on each call, so callers may change it freely. The
        ' codes match those GetString accepts.
        Return New Dictionary(Of String, String) From {
            {"en", "English"},
            {"fr", "Français"}
        }
    End Function
End Class
