Imports System.IO

Public Class IniTests
    Inherits TestGame

    <Fact>
    Public Sub GetString_WritesMissingDefault_ThenReadsStoredValue()
        Dim ini As New CustomIniFile()
        ' A missing key returns the default and, by default, also writes it to the main ini under
        ' its section, which the next assertion finds as the line "name=def".
        Assert.Equal("def", ini.settingsGetString("name", "general", "def"))
        Assert.Contains("name=def", File.ReadAllText(mainIni))
        ' Passing False as the last argument returns the default without storing it, so "other"
        ' never appears in the file.
        Assert.Equal("def", ini.settingsGetString("other", "general", "def", False))
        Assert.DoesNotContain("other", File.ReadAllText(mainIni))
        ini.WriteINI("name", "general", "stored")
        ' Once a value is stored, it wins over the default passed in.
        Assert.Equal("stored", ini.settingsGetString("name", "general", "def"))
    End Sub

    <Fact>
    Public Sub GetDouble_ReadsEitherSeparator_DefaultOnNoNumber()
        Dim ini As New CustomIniFile(".\Scripts\x.ini")
        Assert.Equal(2.5, ini.settingsGetDouble("d", "s", 2.5))
        ' The first call stored 2.5, so a different default of 7 is now ignored.
        Assert.Equal(2.5, ini.settingsGetDouble("d", "s", 7))
        ini.WriteINI("d", "s", "1.5")
        Assert.Equal(1.5, ini.settingsGetDouble("d", "s", 7))
        ' A comma is accepted as the decimal separator as well as a dot.
        ini.WriteINI("d", "s", "1,5")
        Assert.Equal(1.5, ini.settingsGetDouble("d", "s", 7))
        ' Text with no number gives back the default instead of throwing.
        ini.WriteINI("d", "s", "abc")
        Assert.Equal(7.0, ini.settingsGetDouble("d", "s", 7))
        ' Where ',' is the decimal separator and '.' groups thousands.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ini.WriteINI("d", "s", "1.5")
            ' The stored "1.5" must still read as 1.5 under this culture, not as a grouped 15.
            Assert.Equal(1.5, ini.settingsGetDouble("d", "s", 7))
            Assert.Equal(7.0, ini.settingsGetDouble("missing", "s", 7, False))
        Finally
            ' The culture is restored in Finally so later tests on the same thread see the
            ' original culture even if an assertion fails.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub GetInt32_WritesMissingDefault_DefaultOnNoNumber()
        Dim ini As New CustomIniFile(".\Scripts\x.ini")
        Assert.Equal(4, ini.settingsGetInt32("i", "s", 4))
        ' The first call stored 4, so the second call's default of 9 is not used.
        Assert.Equal(4, ini.settingsGetInt32("i", "s", 9))
        ini.WriteINI("i", "s", "12")
        Assert.Equal(12, ini.settingsGetInt32("i", "s", 9))
        ' A leading non-digit makes the value count as no number, so the default comes back.
        ini.WriteINI("i", "s", "x1")
        Assert.Equal(9, ini.settingsGetInt32("i", "s", 9))
    End Sub

    <Fact>
    Public Sub SameKeyInTwoSections_StaysApart()
        Dim ini As New CustomIniFile(".\Scripts\x.ini")
        ini.WriteINI("k", "one", "1")
        ini.WriteINI("k", "two", "2")
        ' Rewriting k in section one replaces only that section's value and leaves section two's
        ' entry alone.
        ini.WriteINI("k", "one", "3")
        Assert.Equal("3", ini.settingsGetString("k", "one", "0"))
        Assert.Equal("2", ini.settingsGetString("k", "two", "0"))
    End Sub
End Class
