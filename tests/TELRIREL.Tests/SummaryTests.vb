''' <summary>
''' Fills the booking, detail, master and history tables with three fixed bookings and drives
''' frm0000Cancel as a user would. Summary picks a basis radio button, the extras box and the date
''' range, clicks Button1, and reads the grid's DataTable. The tests trace which bookings and detail
''' lines each basis counts, along with captions, hidden columns, formats, a failing query and the
''' extra address columns shown for one database user.
''' </summary>
Public Class SummaryTests

    Public Sub New()
        FillBookings()
    End Sub

    Friend Shared Sub FillBookings()
        ' Each table is emptied first so only the rows below exist, and ExportTests reuses this
        ' Friend Shared method.
        For Each table As String In {"trn_yoyaku_kihon", "trn_yoyaku_meisai", "mst_syohin", "mst_tiku", "mst_course", "mst_gyosya", "mst_kokyaku", "trn_chnge_history"}
            Exec("delete from " & table)
        Next
        Exec("insert into mst_syohin values (100,1),(200,2),(300,3),(700,7)")
        Exec("insert into mst_tiku values (1,'東京')")
        Exec("insert into mst_course values (5,'松コース')")
        Exec("insert into mst_gyosya values (7,'旅行社A')")
        Exec("insert into mst_kokyaku (kokyaku_code, zip_code, address1, address2) values ('K1','100-0001','東京都','千代田区1-1')")
        ' 1: cancelled, arriving in March; 2: not cancelled; 3: cancelled, arriving in April but
        ' registered in March.
        Booking(1, 1, #3/10/2026#, #3/12/2026#, #2/1/2026 10:00:00 AM#, #3/5/2026 3:30:00 PM#)
        ' Booking 2 has akaden_flg 0, and no basis below lists it.
        Booking(2, 0, #3/10/2026#, #3/11/2026#, #2/1/2026 10:00:00 AM#, #3/5/2026 3:30:00 PM#)
        Booking(3, 1, #4/20/2026#, #4/20/2026#, #3/15/2026 9:00:00 AM#, #4/1/2026 9:00:00 AM#)
    End Sub

    Private Shared Sub Booking(no As Integer, akaden As Integer, arrival As Date, departure As Date, registered As Date, cancelled As Date)
        Exec("insert into trn_yoyaku_kihon (yoyaku_no, totyaku_dt, syuppatu_dt, kokyaku_code, kokyaku_name2, tiku_code, course_code, gyosya_code, heya_suryo, akaden_flg) values (@p0,@p1,@p2,'K1','山田',1,5,7,2,@p3)", no, arrival, departure, akaden)
        ' Room lines (kbn 1 and 2) on the first two days, an extra (kbn 3) and a kbn 7 line.
        For Each line In {({100, 1, 2, 20000, 0}), ({200, 2, 1, 5000, 1}), ({300, 3, 1, 1500, 0}), ({700, 7, 1, 999, 0})}
            ' Each line holds syohin_code, syohin_kbn, suryo, kingaku and a day offset from
            ' arrival. kingaku also fills rakingaku, and the taxes are zero.
            Exec("insert into trn_yoyaku_meisai (yoyaku_no, syohin_code, syohin_kbn, suryo, kingaku, rakingaku, syohizei, nyutozei, serviceryo, riyo_dt) values (@p0,@p1,@p2,@p3,@p4,@p4,0,0,0,@p5)", no, line(0), line(1), line(2), line(3), arrival.AddDays(line(4)))
        Next
        ' The kosin_kbn 1 row supplies the registration time, and the kosin_kbn 2 row supplies the
        ' cancellation time and its change text.
        Exec("insert into trn_chnge_history (yoyaku_no, update_dt, henko_naiyo, kosin_kbn) values (@p0,@p1,'新規',1),(@p0,@p2,'キャンセル 電話',2)", no, registered, cancelled)
    End Sub

    ''' <summary>
    ''' The end of the range is fixed at the month's last day, so only the start can be moved.
    ''' </summary>
    Friend Shared Function Summary(form As frm0000Cancel, basis As RadioButton, extras As Boolean, Optional from As Date = #3/1/2026#) As DataTable
        basis.Checked = True
        form.CheckBox1.Checked = extras
        form.DateTimePicker1.Value = from
        form.DateTimePicker2.Value = #3/31/2026#
        form.Button1.PerformClick()
        Return CType(form.dg1.DataSource, DataTable)
    End Function

    <Fact>
    Public Sub SummaryByArrivalShowsCancelledBookingsStyled()
        Using dialogs As New Dialogs(), form As New frm0000Cancel()
            form.Show()
            Dim dt As DataTable = Summary(form, form.RadioButton1, False)
            Assert.Equal({1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("yoyaku_no"))))
            ' Without extras, 25000 is the kbn 1 and kbn 2 lines, 20000 + 5000.
            Assert.Equal(25000, CInt(dt.Rows(0)("kingaku")))
            ' 2 rooms × 2 nights between arrival and departure.
            Assert.Equal(4, CInt(dt.Rows(0)("heyasu")))
            ' The suryo of the two room lines, 2 + 1.
            Assert.Equal(3, CInt(dt.Rows(0)("ninzu")))
            Assert.Equal("キャンセル 電話", dt.Rows(0)("henko_naiyo"))
            Assert.Equal(#2/1/2026 10:00:00 AM#, dt.Rows(0)("uketuke_dt"))

            Dim dg = form.dg1
            Assert.Equal("到着", dg.Cols("totyaku_dt").Caption)
            Assert.Equal("地区", dg.Cols("tiku_name").Caption)
            For Each hidden In {"yoyaku_no", "tiku_code", "course_code", "gyosya_code"}
                Assert.False(dg.Cols(hidden).Visible, hidden)
            Next
            Assert.True(dg.Cols("heyasu").Visible)
            Assert.Equal("#,###", dg.Cols("rakingaku").Format)
            ' Every DataTable column has a grid column, hidden or not, and zip_code exists only
            ' for the other user below.
            Assert.Equal(dt.Columns.Count, dg.Cols.Count)
            Assert.Null(dg.Cols("zip_code"))

            ' Extras add the kbn 3 line's 1500 to make 26500, but the kbn 7 line's 999 is still
            ' left out.
            Assert.Equal(26500, CInt(Summary(form, form.RadioButton1, True).Rows(0)("kingaku")))
            Assert.Empty(dialogs.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SummaryByUseCancellationAndRegistrationDate()
        Using dialogs As New Dialogs(), form As New frm0000Cancel()
            form.Show()
            ' Use date: only the lines in range are summed, and the room-nights are hidden.
            Dim dt As DataTable = Summary(form, form.RadioButton2, True, #3/11/2026#)
            ' Starting a day after arrival drops the lines dated on arrival, leaving only the kbn
            ' 2 line dated the next day: 5000 and one person.
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal(5000, CInt(dt.Rows(0)("kingaku")))
            Assert.Equal(1, CInt(dt.Rows(0)("ninzu")))
            Assert.False(form.dg1.Cols("heyasu").Visible)

            ' By cancellation date only booking 1 falls in range, because booking 3 was cancelled
            ' the following month.
            dt = Summary(form, form.RadioButton3, False)
            Assert.Equal({1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("yoyaku_no"))))

            dt = Summary(form, form.RadioButton4, False)
            Assert.Equal({3}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("yoyaku_no"))))
            ' Booking 3 arrives and leaves the same day yet counts as one night for its two rooms.
            Assert.Equal(1 * 2, CInt(dt.Rows(0)("heyasu")))
            Assert.Empty(dialogs.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub FailedSummaryIsShown()
        ' Renaming the table makes the summary query fail, and the form reports it in one message
        ' naming the table. Finally restores the name.
        Exec("alter table mst_gyosya rename to mst_gyosya_away")
        Try
            Using dialogs As New Dialogs(), form As New frm0000Cancel()
                form.Show()
                Summary(form, form.RadioButton1, False)
                Assert.Contains("mst_gyosya", Assert.Single(dialogs.Messages))
            End Using
        Finally
            Exec("alter table mst_gyosya_away rename to mst_gyosya")
        End Try
    End Sub

    <Fact>
    Public Sub SummaryForMivetixAddsPostcodeAndAddress()
        ' Switching [DBUSER] in the live settings file adds zip_code and a joined address column,
        ' and Finally sets the usual user back.
        Dim ini As New INIT("/BRAVITRO_NET/BRAVITRO_NET.ini")
        ini.setVal("[DBUSER]", "MIVETIX")
        Try
            Using dialogs As New Dialogs(), form As New frm0000Cancel()
                form.Show()
                Dim dt As DataTable = Summary(form, form.RadioButton1, False)
                Assert.Equal("100-0001", dt.Rows(0)("zip_code"))
                Assert.Equal("東京都千代田区1-1", dt.Rows(0)("address"))
                Assert.Equal("住所", form.dg1.Cols("address").Caption)
                Assert.Empty(dialogs.Messages)
            End Using
        Finally
            ini.setVal("[DBUSER]", "bravitro")
        End Try
    End Sub
End Class
