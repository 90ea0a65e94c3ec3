Imports System.Text

Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Ends with a slash because names are joined onto it by plain concatenation.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "telrirel-ini-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly sjis As Encoding = Encoding.GetEncoding(932)

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Function Write(name As String, ParamArray lines() As String) As String
        File.WriteAllLines(folder & name, lines, sjis)
        Return folder & name
    End Function

    <Fact>
    Public Sub GetValAndSetValReadAndWriteKeys()
        ' Each value is the first line after its bracketed key that does not start with a quote
        ' mark, since quote lines are comments.
        Dim ini As New INIT(Write("a.ini", "'設定", "[DBSERVER]", "'サーバー名", "localhost", "[SID]", "bravitro", "[DBUSER]", "bravitro"))
        Assert.Equal("localhost", ini.getVal("[DBSERVER]"))
        ini.setVal("[SID]", "本番")
        Assert.Equal("本番", ini.getVal("[SID]"))
        Assert.Equal("", ini.getVal("[DBPASS]"))
        ' The key was missing, so setVal appends the key and the value at the end and leaves every
        ' earlier line, comments included, in place.
        ini.setVal("[DBPASS]", "secret")
        Assert.Equal({"'設定", "[DBSERVER]", "'サーバー名", "localhost", "[SID]", "本番", "[DBUSER]", "bravitro", "[DBPASS]", "secret"},
                     File.ReadAllLines(ini.FilePath, sjis))
    End Sub

    <Fact>
    Public Sub NewWritesDefaultsBesideApplicationData()
        Dim file As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TELRIREL", "TELRIREL.ini")
        IO.File.Delete(file)
        ' Given no path, INIT writes these defaults to TELRIREL\TELRIREL.ini under application
        ' data, because the test deleted that file first.
        Dim ini As New INIT()
        Assert.Equal({"[DBMODE]", "postgres", "[DBSERVER]", "localhost", "[SID]", "BRAVITRO", "[DBUSER]", "BRAVITRO", "[DBPASS]", "<DB_PASSWORD>"},
                     IO.File.ReadAllLines(file, sjis))
        Assert.Equal("postgres", ini.getVal("[DBMODE]"))
        ' Dialogs closes any message box that txtToXML opens, so the call cannot block.
        Using dialogs As New Dialogs()
            ini.txtToXML()
        End Using
        Assert.True(IO.File.Exists(file.Replace(".ini", ".xml")))
    End Sub

    <Fact>
    Public Sub TxtToXmlWritesSectionsAsOneRow()
        ' The blank line is skipped, so the single row holds three values, each in a column named
        ' after its key without brackets.
        Dim ini As New INIT(Write("a.ini", "[DBMODE]", "postgres", "[SID]", "bravitro", "", "[EXIT_MSG]", "0"))
        ini.txtToXML()
        Dim ds As New DataSet
        ds.ReadXmlSchema(folder & "aS.xml")
        ds.ReadXml(folder & "a.xml")
        Dim row As DataRow = ds.Tables("TBL_INIT").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"postgres", "bravitro", "0"}, row.ItemArray)
        Assert.Equal("DBMODE", ds.Tables("TBL_INIT").Columns(0).ColumnName)
    End Sub

    <Fact>
    Public Sub CreateFormSizeXmlMovesSizesAndKeepsBackup()
        ' createFormSizeXML finds its files through the GSTR_PATH and GSTR_INI globals, so the
        ' test points them at the temporary folder and restores them in Finally.
        Dim savedPath As String = GSTR_PATH, savedIni As String = GSTR_INI
        GSTR_PATH = folder
        GSTR_INI = "TELRIREL.ini"
        Try
            Dim ini As New INIT(Write("TELRIREL.ini", "[DBMODE]", "postgres", "[3_WIDTH]", "800", "[3_HEIGHT]", "600", "[12MAXIMIZED]", "1", "[3_UDPER]", "0.5", "[EXIT_MSG]", "0"))
            ini.createFormSizeXML()
            ' Keys such as [3_WIDTH] 800 or [12MAXIMIZED] 1 move into FORM_SIZE rows keyed by
            ' their number, for example FORM_NUM 3 with FORM_WIDTH 800. Only the other keys stay
            ' in the ini.
            Assert.Equal({"[DBMODE]", "postgres", "[EXIT_MSG]", "0"}, File.ReadAllLines(folder & "TELRIREL.ini", sjis))
            ' One backup file matching 2*.ini is left in the same folder.
            Assert.Single(Directory.GetFiles(folder, "2*.ini"))
            Dim ds As New DataSet
            ds.ReadXml(folder & "TELRIREL.xml")
            Dim sizes As DataTable = ds.Tables("FORM_SIZE")
            Dim form3 As DataRow = sizes.Select("FORM_NUM = 3").Single()
            Assert.Equal(800, form3("FORM_WIDTH"))
            Assert.Equal(600, form3("FORM_HEIGHT"))
            Assert.Equal(0.5, form3("FORM_UDPER"))
            Assert.Equal(1, sizes.Select("FORM_NUM = 12").Single()("FORM_MAXIMIZED"))
        Finally
            GSTR_PATH = savedPath
            GSTR_INI = savedIni
        End Try
    End Sub

    <Fact>
    Public Sub ReadIniFileSkipsCommentsAndGivesEmptyForMissingKey()
        ' The comment line between key and value is skipped, and a key at the end of the file with
        ' no value reads as empty, just like a missing key.
        Dim file As String = Write("b.ini", "[DBUSER]", "'利用者", "bravitro", "[DBPASS]")
        Assert.Equal("bravitro", readIniFile(file, "[DBUSER]"))
        Assert.Equal("", readIniFile(file, "[DBPASS]"))
        Assert.Equal("", readIniFile(file, "[SID]"))
    End Sub
End Class
