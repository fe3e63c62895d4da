Imports System.IO
Imports Xunit

Public Class IniFileTests
    <Fact>
    Public Sub SetKeyValueChangesAddsAndKeepsOtherLines()
        ' A random temp file name keeps runs from sharing a file.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' A comment line, spaces around "=" and a blank line between sections check that Save
        ' writes untouched lines back as they were.
        File.WriteAllLines(fileName, {"; key search", "[Common]", "SearchFlag=0", "Other = kept", "", "[TCPUDP]", "SearchList=10.0.0.1"})
        Try
            Dim ini As New IniFile
            ini.Load(fileName)
            Assert.Equal("0", ini.GetKeyValue("Common", "SearchFlag"))
            ' Section and key names are given in a different case than in the file, so the match
            ' must ignore case.
            Assert.Equal("10.0.0.1", ini.GetKeyValue("tcpudp", "SEARCHLIST"))
            ini.SetKeyValue("Common", "SearchFlag", "1")
            ' Added goes after "Other = kept", the last non-blank line of Common, so it lands
            ' before the blank line.
            ini.SetKeyValue("Common", "Added", "2")
            ' Section New is absent, so it is appended with its key at the end of the file.
            ini.SetKeyValue("New", "Key", "3")
            ini.Save(fileName)

            Dim reloaded As New IniFile
            reloaded.Load(fileName)
            Assert.Equal("1", reloaded.GetKeyValue("Common", "SearchFlag"))
            Assert.Equal("2", reloaded.GetKeyValue("Common", "Added"))
            Assert.Equal("3", reloaded.GetKeyValue("New", "Key"))
            ' GetKeyValue trims the spaces around the value.
            Assert.Equal("kept", reloaded.GetKeyValue("Common", "Other"))
            Assert.Equal("10.0.0.1", reloaded.GetKeyValue("TCPUDP", "SearchList"))
            Assert.Equal({"; key search", "[Common]", "SearchFlag=1", "Other = kept", "Added=2", "", "[TCPUDP]", "SearchList=10.0.0.1", "[New]", "Key=3"},
                         File.ReadAllLines(fileName))
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub AbsentSectionOrKeyGivesNothing()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        File.WriteAllLines(fileName, {"[Common]", "SearchFlag=1"})
        Try
            Dim ini As New IniFile
            ini.Load(fileName)
            ' An absent section and, below, an absent key in a present section both give Nothing.
            Assert.Null(ini.GetKeyValue("TCPUDP", "SearchFlag"))
            Assert.Null(ini.GetKeyValue("Common", "SearchList"))
        Finally
            File.Delete(fileName)
        End Try
    End Sub
End Class
