Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Text.RegularExpressions
Imports AuroraWeb.HtmlHelpers
Imports Valvivio

''' <summary>
''' Static library for commonly used utility functions
''' </summary>
Public Module Utils
    ''' <summary>
    ''' The path to the "temp" images directory
    ''' </summary>
    Property TempImagesPath As String

    ''' <summary>
    ''' Regular expression for a GUID, as a part of a larger Regex
    ''' </summary>
    Public GUIDRegex As String = "(([a-fA-F0-9]{8}(?:-[a-fA-F0-9]{4}){3}-[a-fA-F0-9]{12}))"

    ''' <summary>
    ''' Deletes all "temp" photos for a person, given the ID of the Principal and the Person
    ''' </summary>
    ''' <param name="principalIDRegexMatch">An active session's ID as a Regex Match</param>
    ''' <param name="personIDRegexMatch">A Person's ID as a Regex Match</param>
    Public Sub CleanUpPersonPhotos(principalIDRegexMatch As String, personIDRegexMatch As String)
        ' The two arguments are inserted as regex text, not escaped. A match needs one digit,
        ' underscore, principal, underscore, person and a 3-4 letter extension, e.g.
        ' "TempImages\3_<principal>_<person>.jpg".
        Dim fileNameValidationRegexPattern As String = String.Concat("TempImages\\[0-9]_", principalIDRegexMatch, "_", personIDRegexMatch, "\.[a-zA-Z]{3,4}$")
        Dim validationRegexp As Regex = New Regex(fileNameValidationRegexPattern)

        Dim photoFilesAtPath = Directory.GetFiles(TempImagesPath)
        For Each filePath In photoFilesAtPath
            ' GetFiles returns paths rooted in TempImagesPath. Path.Combine returns a rooted
            ' second argument unchanged, so filePath itself is deleted.
            If validationRegexp.IsMatch(filePath) Then File.Delete(Path.Combine(TempImagesPath, filePath))
        Next
    End Sub

    ''' <summary>
    ''' Nothing means no custom logo is loaded; HasCustomLogo tests exactly this.
    ''' </summary>
    Private _customLogo As Byte() = Nothing

    ''' <summary>
    ''' Boolean indicating whether a custom logo is currently loaded 
    ''' </summary>
    Public ReadOnly Property HasCustomLogo As Boolean
        Get
            Return _customLogo IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Aurora custom logo as a byte array, or nothing if no custom logo has been set
    ''' </summary>
    ''' <returns>Image as a byte array or nothing if no custom logo is set</returns>
    Public ReadOnly Property AuroraCustomLogo As Byte()
        Get
            'Return cached copy
            Return _customLogo
        End Get
    End Property

    ''' <summary>
    ''' Called from Application_Start, so a changed setting is seen only when this runs again. On
    ''' any failure the cache is cleared, never left holding an older logo.
    ''' </summary>
    Sub LoadCustomLogo()
        'Cache a local copy to avoid disk access for every call
        Try
            _customLogo = Valvivio.ApplicationSettings.AuroraCustomLogo
        Catch ex As Exception
            ErrorManagement.LogError(ex.Message)
            'clear the cache
            _customLogo = Nothing
        End Try
    End Sub

End Module
