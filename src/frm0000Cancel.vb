' Lists reservations whose kih.akaden_flg is 1, with totals from their detail rows, in the grid
' dg1, and exports that grid. The Load handler prepares the environment, sets the date range to
' the last month and turns on the optional zip and address columns for one database user. Button1
' builds the SQL from the radio buttons, CheckBox1 and the two date pickers, and binds the result
' to dg1. Button2 and Button3 export whatever dg1 holds at that moment, so they only produce data
' after a search. blZipAddress is set once in Load and read in three places in readdata.
Imports System.Data.OleDb.OleDbConnection
Imports System.Data.OleDb.OleDbCommand
Imports C1.Win.C1FlexGrid


Public Class frm0000Cancel
    ''' <summary>
    ''' Set only in Load. When True, the select list, the group by list and the grid styling each
    ''' add zip_code and address. All three places must change together, or the grouped query or the
    ''' column styling will not match.
    ''' </summary>
    Dim blZipAddress As Boolean = False

    ''' <summary>
    ''' Each of the four radio handlers copies its button's caption into Label1, so the label names
    ''' the date field the range applies to.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton1.CheckedChanged
        Label1.Text = sender.Text
    End Sub

    Private Sub RadioButton2_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton2.CheckedChanged
        Label1.Text = sender.Text
    End Sub

    Private Sub RadioButton3_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton3.CheckedChanged
        Label1.Text = sender.Text
    End Sub

    Private Sub RadioButton4_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton4.CheckedChanged
        Label1.Text = sender.Text
    End Sub

    Private Sub frm0000Cancel_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try
            ' The process's command-line arguments are passed to initBRAVITRO_LITE before
            ' GSTR_DBUSER is read below.
            Dim commands() As String = System.Environment.GetCommandLineArgs
            Call initBRAVITRO_LITE(commands)

            Label1.Text = RadioButton1.Text
            ' The range starts one calendar month before today. DateAdd clamps to the month's last
            ' day when the day does not exist there, so the 31st maps to the 30th or earlier.
            DateTimePicker1.Value = DateAdd(DateInterval.Month, -1, Today)
            DateTimePicker2.Value = Today

            ' ToUpper makes this comparison ignore case.
            If GSTR_DBUSER.ToUpper = "MIVETIX" Then
                blZipAddress = True
            End If

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Builds a single SQL string from the current filter controls, fills a new DataTable and
    ''' rebinds dg1 to it. The cursor and the connection are restored in Finally whether or not the
    ''' query fails.
    ''' </summary>
    Private Sub readdata()
        Dim dba As New DBAC(Nothing, False)
        Dim dt As New DataTable

        Try

            Me.Cursor = Cursors.WaitCursor
            '============================================================================
            ' ＤＢオープン
            '============================================================================
            Call dba.OpenDB(False)

            '============================================================================
            ' ＳＱＬ編集
            '============================================================================
            Dim strsel As String

            strsel = " select "
            strsel &= "     kih.yoyaku_no, "
            strsel &= "     kih.totyaku_dt, "
            strsel &= "     kih.syuppatu_dt, "
            strsel &= "     sin.update_dt as uketuke_dt, "
            strsel &= "     cgh.update_dt, "
            strsel &= "     cgh.henko_naiyo, "
            strsel &= "     kih.kokyaku_code, "
            strsel &= "     kih.kokyaku_name2, "
            If blZipAddress Then
                strsel &= "     kok.zip_code,"
                strsel &= "     coalesce(kok.address1,'') || coalesce(kok.address2,'') as address,"
            End If
            strsel &= "     kih.TIKU_CODE, "
            strsel &= "     tik.tiku_name, "
            strsel &= "     kih.COURSE_CODE, "
            strsel &= "     cou.course_name, "
            strsel &= "     kih.GYOSYA_CODE, "
            strsel &= "     gyo.gyosya_name, "
            ' Room count times nights, with a same-day stay counted as one night. For example, 2
            ' rooms with departure 3 days after arrival gives 6, and 2 rooms arriving and
            ' departing the same day gives 2.
            strsel &= "     kih.heya_suryo * (case when kih.syuppatu_dt = kih.totyaku_dt then 1 else kih.syuppatu_dt - kih.totyaku_dt end) as heyasu, "
            strsel &= "     nin.ninzu, "
            ' The sums cover only the detail rows that passed the mei subquery filters. Because
            ' this is an inner join, a reservation with no matching detail rows is dropped
            ' entirely.
            strsel &= "     sum(mei.kingaku) as kingaku, "
            strsel &= "     sum(mei.rakingaku) as rakingaku, "
            strsel &= "     sum(mei.syohizei) as syohizei, "
            strsel &= "     sum(mei.nyutozei) as nyutozei, "
            strsel &= "     sum(mei.serviceryo) as serviceryo "
            strsel &= " from "
            strsel &= "     trn_yoyaku_kihon kih "
            strsel &= "     inner join ( "
            strsel &= "        select * from trn_yoyaku_meisai mei "
            strsel &= "        where 1 = 1 "
            ' When checked, every syohin_kbn except 7 is included. Otherwise only kinds 1 and 2
            ' are included.
            If CheckBox1.Checked Then
                strsel &= " and mei.syohin_kbn <> 7"
            Else
                strsel &= " and mei.syohin_kbn in (1,2)"
            End If
            ' In RadioButton2 mode the date range filters the detail rows by riyo_dt, not the
            ' reservation header. So a reservation appears if any detail falls in range, and its
            ' sums cover only those details.
            If RadioButton2.Checked Then
                strsel &= "        and mei.riyo_dt between '" & DateTimePicker1.Value.ToString("yyyy/MM/dd") & "' and '" & DateTimePicker2.Value.ToString("yyyy/MM/dd") & "'"
            End If
            strsel &= "     ) mei "
            strsel &= "     on kih.yoyaku_no = mei.yoyaku_no "
            strsel &= "     left outer join ( "
            ' The guest count sums suryo for product kinds 1 and 2 taken from mst_syohin. It
            ' ignores CheckBox1 and follows only the riyo_dt range in RadioButton2 mode.
            strsel &= "        select mei.yoyaku_no,sum(suryo) as ninzu from trn_yoyaku_meisai mei "
            strsel &= "        inner join mst_syohin syo "
            strsel &= "           on mei.syohin_code = syo.syohin_code "
            strsel &= "        where syo.syohin_kbn in (1,2) "
            If RadioButton2.Checked Then
                strsel &= "        and mei.riyo_dt between '" & DateTimePicker1.Value.ToString("yyyy/MM/dd") & "' and '" & DateTimePicker2.Value.ToString("yyyy/MM/dd") & "'"
            End If
            strsel &= "        group by mei.yoyaku_no "
            strsel &= "     ) nin "
            strsel &= "     on kih.yoyaku_no = nin.yoyaku_no "
            strsel &= "     left outer join mst_tiku tik "
            strsel &= "     on kih.tiku_code = tik.tiku_code "
            strsel &= "     left outer join mst_course cou "
            strsel &= "     on kih.course_code = cou.course_code "
            strsel &= "     left outer join mst_gyosya gyo "
            strsel &= "     on kih.gyosya_code = gyo.gyosya_code "
            strsel &= "     left outer join mst_kokyaku kok "
            strsel &= "     on kih.kokyaku_code = kok.kokyaku_code "
            ' Takes one row per reservation from the history rows with kosin_kbn 2 whose
            ' henko_naiyo starts with キャンセル. Both values are separate maxima, so the henko_naiyo
            ' shown can come from a different row than the latest update_dt.
            strsel &= "     left outer join ( "
            strsel &= "       select  "
            strsel &= "         yoyaku_no "
            strsel &= "        ,max(update_dt) as update_dt "
            strsel &= "        ,max(henko_naiyo) as henko_naiyo "
            strsel &= "        from trn_chnge_history  "
            strsel &= "       where kosin_kbn = 2 "
            strsel &= "         and henko_naiyo like 'キャンセル%' "
            strsel &= "       group by "
            strsel &= "         yoyaku_no "
            strsel &= "     ) cgh "
            strsel &= "     on kih.yoyaku_no = cgh.yoyaku_no "
            ' The earliest history timestamp per reservation, shown as the registration date
            ' (uketuke_dt).
            strsel &= "     left outer join ( "
            strsel &= "       select  "
            strsel &= "         yoyaku_no "
            strsel &= "        ,min(update_dt) as update_dt "
            strsel &= "        from trn_chnge_history  "
            strsel &= "       group by "
            strsel &= "         yoyaku_no "
            strsel &= "     ) sin "
            strsel &= "     on kih.yoyaku_no = sin.yoyaku_no "
            strsel &= "  "
            ' Only reservations whose akaden_flg is 1 are listed.
            strsel &= " where kih.akaden_flg = 1 "
            If RadioButton1.Checked Then
                strsel &= " and kih.totyaku_dt between '" & DateTimePicker1.Value.ToString("yyyy/MM/dd") & "' and '" & DateTimePicker2.Value.ToString("yyyy/MM/dd") & "'"
            End If
            If RadioButton3.Checked Then
                ' The 00:00:00 and 23:59:59 bounds make the range cover both end days in full,
                ' because these columns hold times. The date strings use the yyyy/MM/dd format.
                strsel &= " and cgh.update_dt between '" & DateTimePicker1.Value.ToString("yyyy/MM/dd") & " 00:00:00' and '" & DateTimePicker2.Value.ToString("yyyy/MM/dd") & " 23:59:59'"
            End If
            If RadioButton4.Checked Then
                strsel &= " and sin.update_dt between '" & DateTimePicker1.Value.ToString("yyyy/MM/dd") & " 00:00:00' and '" & DateTimePicker2.Value.ToString("yyyy/MM/dd") & " 23:59:59'"
            End If
            ' Every non-aggregated select expression is repeated here, including the computed
            ' heyasu expression. Editing one without the other breaks the query.
            strsel &= " group by "
            strsel &= "     kih.yoyaku_no, "
            strsel &= "     kih.totyaku_dt, "
            strsel &= "     kih.syuppatu_dt, "
            strsel &= "     sin.update_dt, "
            strsel &= "     cgh.update_dt, "
            strsel &= "     cgh.henko_naiyo, "
            strsel &= "     kih.kokyaku_code, "
            strsel &= "     kih.kokyaku_name2, "
            If blZipAddress Then
                strsel &= "     kok.zip_code,"
                strsel &= "     coalesce(kok.address1,'') || coalesce(kok.address2,'') ,"
            End If
            strsel &= "     kih.TIKU_CODE, "
            strsel &= "     tik.tiku_name, "
            strsel &= "     kih.COURSE_CODE, "
            strsel &= "     cou.course_name, "
            strsel &= "     kih.GYOSYA_CODE, "
            strsel &= "     gyo.gyosya_name, "
            strsel &= "     kih.heya_suryo * (case when kih.syuppatu_dt = kih.totyaku_dt then 1 else kih.syuppatu_dt - kih.totyaku_dt end), "
            strsel &= "     nin.ninzu "
            ' The sort follows the chosen date mode, and RadioButton2 also sorts by arrival date.
            strsel &= " order by "
            If RadioButton1.Checked Then
                strsel &= " kih.totyaku_dt"
            End If
            If RadioButton2.Checked Then
                strsel &= " kih.totyaku_dt"
            End If
            If RadioButton3.Checked Then
                strsel &= " cgh.update_dt"
            End If
            If RadioButton4.Checked Then
                strsel &= " sin.update_dt"
            End If

            ' The finished SQL string is executed and the result is loaded into dt.
            Call dba.Fill(strsel, dt)

            dg1.DataSource = dt

            ' The reservation number and the three code columns get 0 in the width-like argument
            ' where the visible columns get 10.
            Call setColumnStyle(dg1, "yoyaku_no", "", GetType(Integer), 0, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "totyaku_dt", "到着", GetType(DateTime), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "syuppatu_dt", "出発", GetType(DateTime), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "uketuke_dt", "登録日", GetType(DateTime), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "update_dt", "キャンセル", GetType(DateTime), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "henko_naiyo", "備考", GetType(String), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "kokyaku_code", "顧客コード", GetType(String), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "kokyaku_name2", "顧客名", GetType(String), 10, "", CType(-1, TextAlignEnum))
            If blZipAddress Then
                Call setColumnStyle(dg1, "zip_code", "郵便番号", GetType(String), 10, "", CType(-1, TextAlignEnum))
                Call setColumnStyle(dg1, "address", "住所", GetType(String), 10, "", CType(-1, TextAlignEnum))
            End If
            Call setColumnStyle(dg1, "tiku_code", "", GetType(Integer), 0, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "tiku_name", "地区", GetType(String), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "course_code", "", GetType(Integer), 0, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "course_name", "コース", GetType(String), 10, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "gyosya_code", "", GetType(Integer), 0, "", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "gyosya_name", "業者", GetType(String), 10, "", CType(-1, TextAlignEnum))
            ' In RadioButton2 mode heyasu gets 0 in the width-like argument, like the code
            ' columns. In that mode the sums cover only in-range details, while heyasu still
            ' counts the whole stay.
            Call setColumnStyle(dg1, "heyasu", "部屋数", GetType(Integer), If(RadioButton2.Checked, 0, 10), "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "ninzu", "人数", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "kingaku", "金額", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "rakingaku", "裸金額", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "syohizei", "消費税", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "nyutozei", "入湯税", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))
            Call setColumnStyle(dg1, "serviceryo", "サービス料", GetType(Integer), 10, "#,###", CType(-1, TextAlignEnum))

            ' Columns are resized to their content after styling.
            dg1.AutoSizeCols()

        Catch ex As Exception
            ' Any failure in building, querying or styling goes to ERMS. The Finally block still
            ' runs.
            Call ERMS(ex, "", True)
        Finally
            '============================================================================
            ' ＤＢクローズ
            '============================================================================
            Call dba.CloseDB()
            ' The cursor is restored here, paired with the WaitCursor set at the start of the Try.
            Me.Cursor = Cursors.Default
        End Try


    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' Each click re-queries with the current control values and replaces dg1's data source.
        Call readdata()

    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' Saves the grid as currently loaded under the name キャンセル集計.
        Call saveC1Grid(Me.dg1, "キャンセル集計")
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        ' Writes the same grid contents as CSV under the same name.
        Call saveC1GridCSV(Me.dg1, "キャンセル集計")
    End Sub
End Class
