' Wraps the Windows profile API to read and write key/value pairs in one INI file. The constructor
' resolves the file path, creating an empty file if needed. The typed getters all call ReadINI
' with a sentinel default, so they can tell a missing key from a stored value. When bWriteDefault
' is set, they write the caller's default back to the file.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
''' <summary>
''' Create a New INI file To store Or load data
''' </summary>
Public Class CustomIniFile

    Private iniFile As String

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Private Function getMainIniFile() As String
        ' Drops the last four characters of the assembly's simple name and appends ".ini". The
        ' result is relative to the current working directory's Scripts folder.
        Dim sFile As String = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name)
        sFile = sFile.Substring(0, sFile.Length - 4) & ".ini"
        Return ".\Scripts\" & sFile
    End Function

    Public Function settingsGetString(ByVal sOption As String, sCategory As String, sDefault As String, Optional bWriteDefault As Boolean = True) As String
        ' The sentinel comes back only when the key or section is absent, which marks the value as
        ' missing.
        Dim out As String = ReadINI(sOption, sCategory, "-666.666.666")

        If bWriteDefault AndAlso out = "-666.666.666" Then
            WriteINI(sOption, sCategory, sDefault)
            Return sDefault
        End If
        Return If(out = "-666.666.666", sDefault, out)
    End Function

    Public Function settingsGetDouble(ByVal sOption As String, sCategory As String, dDefault As Double, Optional bWriteDefault As Boolean = True) As Double
        Dim out As Double
        Dim OutS As String = ReadINI(sOption, sCategory, "-666.666.666")

        If bWriteDefault AndAlso OutS = "-666.666.666" Then
            ' The Double is turned into text with the current culture before it is written.
            WriteINI(sOption, sCategory, dDefault)
            Return dDefault
        End If
        ' Passing Nothing parses with the current culture. If that fails, "1.5" is retried as
        ' "1,5" for comma-decimal cultures, then with commas turned to dots. If every attempt
        ' fails, the default is returned.
        If Not Double.TryParse(OutS, Globalization.NumberStyles.Float, Nothing, out) Then
            OutS = OutS.Replace(".", ",")
            If Not Double.TryParse(OutS, Globalization.NumberStyles.Float, Nothing, out) Then
                OutS = OutS.Replace(",", ".")
                If Not Double.TryParse(OutS, Globalization.NumberStyles.Float, Nothing, out) Then
                    out = dDefault
                End If
            End If
        End If
        Return out
    End Function

    Public Function settingsGetInt32(ByVal sOption As String, sCategory As String, iDefault As Integer, Optional bWriteDefault As Boolean = True) As Integer
        Dim out As Integer
        Dim OutS As String = ReadINI(sOption, sCategory, "-666.666.666")

        ' This getter does not return early. The sentinel then fails TryParse, so iDefault is
        ' returned anyway.
        If bWriteDefault AndAlso OutS = "-666.666.666" Then
            WriteINI(sOption, sCategory, iDefault)
        End If

        Try
            If Not Int32.TryParse(OutS, out) Then
                Throw New System.Exception("error")
            End If
        Catch
            out = iDefault
        End Try

        Return out
    End Function

    ''' <summary>
    ''' An empty argument selects the assembly-derived path. The constructor throws if the file
    ''' still cannot be created.
    ''' </summary>
    Public Sub New(Optional sFile As String = "")
        If sFile = "" Then
            iniFile = getMainIniFile()
        Else
            iniFile = sFile
        End If
        If Not checkIniExists() Then
            Throw (New System.Exception("Can't create the .ini file: " + iniFile))
        End If
    End Sub

    Public Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim sb As New StringBuilder(500)

        sb.Clear()

        ' The API copies at most 499 characters plus a terminator, so longer values come back cut
        ' short.
        Dim iRetval As Integer = GetPrivateProfileString(section_name, key_name, default_value, sb, 500, iniFile)

        Return sb.ToString
    End Function

    Public Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)

        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    Private Function checkIniExists() As Boolean
        If Not File.Exists(iniFile) Then
            ' The writer is disposed at once so that no handle stays open on the new empty file.
            File.CreateText(iniFile).Dispose()
        End If
        Return File.Exists(iniFile)
    End Function
End Class
