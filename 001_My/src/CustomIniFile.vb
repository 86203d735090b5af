' Reads and writes typed settings in a Windows INI file through the Kernel32 profile-string
' functions. The constructor uses the given path, or one derived from the executing assembly's
' name, and creates the file empty if it is absent. Each settingsGet method reads a key through
' ReadINI with a sentinel default, so a missing key can be told apart from a present one. It can
' then write the caller's default back through WriteINI, and it parses the text into the requested
' type, falling back to the default on failure.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Class CustomIniFile

    Private iniFile As String

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" Alias _
        "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As _
        String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" Alias _
        "WritePrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As _
        String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Private Function getMainIniFile() As String
        Dim mainIniFile As String = IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
        ' The last four characters of the assembly name are dropped before .ini is added; a name
        ' of Foo.net gives .\Scripts\Foo.ini, relative to the current working directory.
        mainIniFile = mainIniFile.Substring(0, mainIniFile.Length - 4) & ".ini"
        Return ".\Scripts\" & mainIniFile
    End Function

    Public Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String, _
                                      Optional ByVal bWriteDefault As Boolean = True) As String
        ' The sentinel comes back only when the key or section is absent, which is how a missing
        ' setting is detected.
        Dim sValue As String = ReadINI(sOption, sCategory, "-666.666.666")
        If (bWriteDefault And sValue = "-666.666.666") Then
            WriteINI(sOption, sCategory, sDefault)
            Return sDefault
        Else
            Return If(sValue = "-666.666.666", sDefault, sValue)
        End If
    End Function

    Public Function settingsGetDouble(ByVal sOption As String, ByVal sCategory As String, ByVal dDefault As Double, _
                                      Optional ByVal bWriteDefault As Boolean = True) As Double
        Dim sValue As String = ReadINI(sOption, sCategory, "-666.666.666")
        Dim dValue As Double
        If (bWriteDefault And sValue = "-666.666.666") Then
            WriteINI(sOption, sCategory, dDefault)
            Return dDefault
        End If
        ' Parsing uses the current culture, and swapping separators lets either decimal style
        ' succeed: under a dot culture, 1,5 fails twice and parses as 1.5 on the third try. The
        ' unwritten sentinel, with its several separators, fails all three tries and yields
        ' dDefault.
        If Not Double.TryParse(sValue, Globalization.NumberStyles.Float, Nothing, dValue) Then
            sValue = sValue.Replace(".", ",")
            If Not Double.TryParse(sValue, Globalization.NumberStyles.Float, Nothing, dValue) Then
                sValue = sValue.Replace(",", ".")
                If Not Double.TryParse(sValue, Globalization.NumberStyles.Float, Nothing, dValue) Then
                    dValue = dDefault
                End If
            End If
        End If
        Return dValue
    End Function

    Public Function settingsGetInt32(ByVal sOption As String, ByVal sCategory As String, ByVal iDefault As Integer, _
                                     Optional ByVal bWriteDefault As Boolean = True) As Integer
        Dim sValue As String = ReadINI(sOption, sCategory, "-666.666.666")
        ' Even after the default is written, sValue is still the sentinel, which fails to parse,
        ' so iDefault is returned.
        If (bWriteDefault And sValue = "-666.666.666") Then WriteINI(sOption, sCategory, iDefault)
        Dim iValue As Integer
        Try
            If Not Integer.TryParse(sValue, iValue) Then
                Throw New System.Exception("error")
            End If
        Catch
            iValue = iDefault
        End Try
        Return iValue
    End Function

    Public Sub New(Optional ByVal sFile As String = "")
        If (sFile <> "") Then
            iniFile = sFile
        Else
            iniFile = getMainIniFile()
        End If
        If Not checkIniExists() Then Throw New System.Exception("Can't create the .ini file: " & iniFile)
    End Sub

#Region "Functions"
    Public Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim result As Integer
        Dim output As New StringBuilder(500)
        output.Clear()
        ' Key and section are taken in the opposite order to the API's parameters; values longer
        ' than the 500-character buffer come back truncated.
        result = GetPrivateProfileString(section_name, key_name, default_value, output, 500, iniFile)
        Return output.ToString()
    End Function

    Public Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    Private Function checkIniExists() As Boolean
        ' An empty file is created when none exists so that later writes have a target; the
        ' constructor throws if it still does not exist.
        If Not File.Exists(iniFile) Then File.CreateText(iniFile).Dispose()
        Return File.Exists(iniFile)
    End Function
#End Region

End Class
