Imports System.IO
Imports ClassLibrary
Imports NUnit.Framework

<TestFixture>
Public Class IniFileTests

    ''' <summary>
    ''' With Nothing as the file name, the functions fall back to the system profile. The last
    ''' assertion expects that profile as win.ini in the working folder.
    ''' </summary>
    <TestCase("ini\named.ini")>
    <TestCase(Nothing)>
    Public Sub WritesThenReadsValues(ByVal iniFile As String)
        ' The named case writes into ini\, so that folder has to exist before the first write.
        Directory.CreateDirectory("ini")
        clsIniFile.WriteString(iniFile, "Main", "Name", "first")
        ' A second write to the same key replaces the value, so the read below gets "second".
        clsIniFile.WriteString(iniFile, "Main", "Name", "second")
        clsIniFile.WriteInteger(iniFile, "Numbers", "Count", -42)
        clsIniFile.WriteBoolean(iniFile, "Main", "Flag", True)

        Assert.AreEqual("second", clsIniFile.GetString(iniFile, "Main", "Name", "none"))
        ' For a missing key, GetString, GetInteger and GetBoolean all return the default they are
        ' given.
        Assert.AreEqual("none", clsIniFile.GetString(iniFile, "Main", "Missing", "none"))
        Assert.AreEqual(-42, clsIniFile.GetInteger(iniFile, "Numbers", "Count", 0))
        Assert.AreEqual(7, clsIniFile.GetInteger(iniFile, "Numbers", "Missing", 7))
        Assert.IsTrue(clsIniFile.GetBoolean(iniFile, "Main", "Flag", False))
        Assert.IsFalse(clsIniFile.GetBoolean(iniFile, "Main", "Missing", False))
        Assert.IsTrue(File.Exists(If(iniFile Is Nothing, "win.ini", Path.Combine("ini", "named.ini"))))
    End Sub

    <Test>
    Public Sub ReadsSectionsLeavingOutEmptyValues()
        ' The Empty= line, the bare NoValue line and the blank line all check how getSection trims
        ' and filters entries.
        File.WriteAllText("sections.ini", "[One]" & vbLf & "A=1" & vbLf & "Empty=" & vbLf & "NoValue" & vbLf & " B = 2 " & vbLf & vbLf & "[Two]" & vbLf & "C=3" & vbLf)

        Dim section As Dictionary(Of String, String) = clsIniFile.getSection("sections.ini", "One")
        ' Only A and B survive: the empty value and the line without "=" are dropped, and " B = 2
        ' " is trimmed to key B with value 2.
        CollectionAssert.AreEquivalent(New String() {"A", "B"}, section.Keys)
        Assert.AreEqual("2", section("B"))
        ' The values come back in file order.
        CollectionAssert.AreEqual(New String() {"1", "2"}, clsIniFile.getSectionValues("sections.ini", "One"))
        CollectionAssert.AreEqual(New String() {"One", "Two"}, clsIniFile.getAllSectionNames("sections.ini"))
    End Sub

    <Test>
    Public Sub AbsentSectionOrFileIsInvalid()
        File.WriteAllText("small.ini", "[One]" & vbLf & "A=1" & vbLf)

        ' A missing section and a missing file both throw a plain Exception carrying the same
        ' message.
        Assert.AreEqual("Invalid INI file.", Assert.Throws(Of Exception)(Sub() clsIniFile.getSection("small.ini", "Two")).Message)
        Assert.AreEqual("Invalid INI file.", Assert.Throws(Of Exception)(Sub() clsIniFile.getAllSectionNames("absent.ini")).Message)
    End Sub
End Class
