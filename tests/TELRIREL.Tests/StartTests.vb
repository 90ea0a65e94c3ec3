Imports System.Text

Public Class StartTests

    <Fact>
    Public Sub StartReadsSettingsAndOpensWindowOnLastMonth()
        ' Opening the form reads the settings and mst_system, so the date set here appears in
        ' gdtKeijoDT.
        Exec("update mst_system set nitiji_dt = @p0", New Date(2026, 4, 1))
        Using form As New frm0000Cancel()
            form.Show()
            Assert.Equal("キャンセル集計", form.Text)
            ' The range opens one month before today and ends today.
            Assert.Equal(Today.AddMonths(-1), form.DateTimePicker1.Value.Date)
            Assert.Equal(Today, form.DateTimePicker2.Value.Date)
        End Using
        Assert.Equal(3, GINT_DBMODE)
        Assert.Equal("localhost", GSTR_DBSERVER)
        Assert.Equal("bravitro", GSTR_DBUSER)
        Assert.Equal(New Date(2026, 4, 1), gdtKeijoDT)
        ' Put back so later tests see the usual date.
        Exec("update mst_system set nitiji_dt = current_date")
    End Sub

    <Fact>
    Public Sub StartWithoutSettingsFileSaysSoAndFails()
        ' Moving the settings folder away makes the start fail, and Finally moves it back because
        ' the other tests read it.
        Directory.Move("/BRAVITRO_NET", "/BRAVITRO_NET.away")
        Try
            Using dialogs As New Dialogs()
                Assert.False(initBRAVITRO_LITE(New String() {}))
                Assert.Equal({"BRAVITRO_NET.iniがありません。"}, dialogs.Messages)
            End Using
        Finally
            Directory.Move("/BRAVITRO_NET.away", "/BRAVITRO_NET")
        End Try
    End Sub

    <Fact>
    Public Sub ErrorIsShownAndAppendedToLogBesideSettings()
        Start()
        Dim log As String = "/BRAVITRO_NET/ERROR_LOG.txt"
        File.Delete(log)
        Using dialogs As New Dialogs()
            ERMS(New InvalidOperationException("一件目"), "select 1")
            ERMS(New InvalidOperationException("二件目"))
            Assert.Equal(2, dialogs.Messages.Count)
            Assert.Contains("一件目", dialogs.Messages(0))
        End Using
        Dim text As String = File.ReadAllText(log, Encoding.GetEncoding("Shift_JIS"))
        Assert.Contains("一件目", text)
        Assert.Contains("select 1", text)
        ' The second entry follows the first, so ERMS appends to the log, and it adds the SQL text
        ' when one is given.
        Assert.True(text.IndexOf("二件目") > text.IndexOf("一件目"))
    End Sub
End Class
