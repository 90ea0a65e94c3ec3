' Adds missing columns to an existing database table and fills the rows that were already there
' with starting values. For each requested name the table lacks, ColExistAdd runs ALTER TABLE,
' then looks up the table/column pair in a fixed chain of branches; a matching branch runs a
' one-time UPDATE, or in a few cases helper routines, an INSERT or key changes. The connection is
' opened only if GINT_STATE was 0 on entry, and then closed on each exit path, so a caller that
' already holds it keeps it open. A table that doesn't exist yet is passed to deleteREPVIEW and
' createREPVIEW instead, and a name for which ViewExist is true is skipped. All SQL goes through
' the shared gadp and gcmd objects, and getDpendView's result is always handed to setDpendView in
' the Finally block.
Partial Public Module mdlDBUtil
    ''' <summary>
    ''' strFieldName and strFieldType are parallel arrays read at the same index, so strFieldType
    ''' needs at least as many elements as strFieldName; a shorter one throws inside the loop and
    ''' ends in the Catch block. An empty strFieldName gives GetUpperBound(0) = -1, so the loop
    ''' never runs and only the connection and dependency steps take place.
    ''' </summary>
    Public Sub ColExistAdd(ByVal strTableName As String, ByVal strFieldName() As String, ByVal strFieldType() As String)
        Dim strSQL As String
        Dim blnExist As Boolean
        Dim dtsData As DataSet
        Dim dtbData As DataTable
        Dim dtbDpend As DataTable
        Dim insCnt As Integer
        Dim loopCnt As Integer


        '---切断中フラグ
        Dim intStateBk As Integer = GINT_STATE

        ' Filled only by the empty schema query below, so it holds column definitions and no rows.
        dtsData = New DataSet

        ' Created before Try so that Finally can always pass it to setDpendView, even on the early
        ' returns that happen before getDpendView has filled it.
        dtbDpend = New DataTable

        Try
            'テーブルがなければ作成
            '開始時の接続状態でDB接続する必要があるかを判断
            If intStateBk = 0 Then
                ' Only opened when the caller had no connection; every exit path below checks the
                ' same saved flag before closing, so the connection is left as the caller had it.
                openDB()
            End If

            ' A table that doesn't exist gets no ALTER and no backfill; control goes to the two
            ' view routines and returns.
            If Not TableExist(strTableName) Then
                deleteREPVIEW(strTableName)
                createREPVIEW(strTableName)
                ' Needed here because Return skips the close after the loop; Finally still runs
                ' setDpendView with the still-empty dtbDpend.
                If intStateBk = 0 Then closeDB()
                Return
            End If

            '２月分ビューならOUT
            If ViewExist(strTableName) Then
                ' Same early exit as above: a name that ViewExist accepts is never altered.
                If intStateBk = 0 Then closeDB()
                Return
            End If

            ' Runs only after both early exits, so dependency data is gathered only for a real
            ' table that is about to be altered, and Finally passes it on whether or not the loop
            ' succeeds.
            getDpendView(dtbDpend, strTableName)

            strSQL = "select * from " & strTableName
            ' The always-false condition returns zero rows, but Fill still builds the table's
            ' columns, which is all the comparison loop needs.
            strSQL = strSQL & " where 1=0"
            gadp.SelectCommand.CommandText = strSQL
            gadp.Fill(dtsData, strTableName)
            ' The DataTable is named after strTableName by the Fill call above, so this lookup
            ' finds it by the same name.
            dtbData = dtsData.Tables(strTableName)


            ' Columns are handled in array order, so a later branch that updates several columns
            ' at once assumes the earlier ones in the same array were added first or already
            ' existed.
            For insCnt = 0 To strFieldName.GetUpperBound(0)

                ' Reset for each requested name; it stays False only if no existing column
                ' matches.
                blnExist = False
                '既存のカラムと比較
                For loopCnt = 0 To dtbData.Columns.Count - 1
                    ' Both sides are upper-cased, so "prt_flg" and "PRT_FLG" count as the same
                    ' column.
                    If dtbData.Columns(loopCnt).ColumnName.ToUpper = strFieldName(insCnt).ToUpper Then
                        blnExist = True
                        Exit For
                    End If

                Next

                ' Everything inside this block, including all backfills, runs only in the pass
                ' that actually adds the column, so each backfill happens once per database.
                If Not blnExist Then  '無ければ追加

                    strSQL = "ALTER TABLE "
                    strSQL = strSQL & strTableName & " ADD "
                    strSQL = strSQL & strFieldName(insCnt) & " "
                    ' checkSQL_Type turns the caller's type string into the SQL type text that
                    ' follows the column name.
                    strSQL = strSQL & checkSQL_Type(strFieldType(insCnt))

                    gcmd.CommandText = strSQL
                    ' dtbData isn't refreshed after this, so a name listed twice in strFieldName
                    ' still looks missing the second time and a second ADD of the same column is
                    ' attempted.
                    gcmd.ExecuteNonQuery()

                    'カラム追加時の更新処理

                    If strTableName = "MST_HEYA" And strFieldName(insCnt) = "DISP_INDEX_COL" Then

                        ' Grid positions start at row 1, column 1 and are handed out one room at a
                        ' time.
                        Dim intRow As Integer = 1
                        Dim intCol As Integer = 1
                        Dim dtsBuf As DataSet
                        Dim inti2 As Integer

                        dtsBuf = New DataSet

                        If ginHeyaIndColMax <= 0 Then
                            ' A missing or non-positive width falls back to 11, and this also
                            ' changes the global value for later code.
                            ginHeyaIndColMax = 11
                        End If

                        ' Ordering by HEYA_NO makes the grid follow room number order.
                        strSQL = "select * from MST_HEYA order by HEYA_NO"
                        gadp.SelectCommand.CommandText = strSQL
                        gadp.Fill(dtsBuf, "MST_HEYA")
                        For inti2 = 0 To dtsBuf.Tables("MST_HEYA").Rows.Count - 1
                            strSQL = "update MST_HEYA set "
                            strSQL = strSQL & "DISP_INDEX_ROW=" & intRow & ","
                            strSQL = strSQL & "DISP_INDEX_COL=" & intCol
                            ' Each row is updated by its own HEYA_NO, taken from the ordered
                            ' buffer.
                            strSQL = strSQL & " where HEYA_NO=" & dtsBuf.Tables("MST_HEYA").Rows(inti2).Item("HEYA_NO")
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                            ' Wraps to the next row after the last column; with width 11 and 25
                            ' rooms, rooms 1-11 get row 1, rooms 12-22 get row 2, and rooms 23-25
                            ' get row 3 with columns 1-3.
                            If intCol = ginHeyaIndColMax Then
                                intRow = intRow + 1
                                intCol = 1
                            Else
                                intCol = intCol + 1
                            End If
                        Next
                        ' The buffer is local to this branch and is released as soon as the grid
                        ' is written.
                        dtsBuf.Dispose()
                    ElseIf strTableName = "MST_KOKYAKU" And strFieldName(insCnt) = "PRT_FLG" Then
                        ' Like most single-column branches below, this has no WHERE clause, so
                        ' every row already in the table gets the value.
                        strSQL = "update MST_KOKYAKU set PRT_FLG=0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KOKYAKU" And strFieldName(insCnt) = "HOJOKAMOKU_CODE" Then
                        strSQL = "update MST_KOKYAKU set HOJOKAMOKU_CODE=0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_HEYA" And strFieldName(insCnt) = "DUMMY_FLG" Then
                        strSQL = "update MST_HEYA set DUMMY_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_RYOSYU_MEISAI" And strFieldName(insCnt) = "KONREI_BIKO2" Then
                        'Konrei_BKO2 added 2013/09/11
                        UpdateMeisaiKonrei()
                    ElseIf strTableName = "TRN_RYOSYU_KIHON" And strFieldName(insCnt) = "TEISEI_FLG" Then
                        ' Both helpers run only in the pass that adds TEISEI_FLG, and in this
                        ' order.
                        UpdateKeijoDT()
                        UpdateKyujituKBN()
                    ElseIf strTableName = "MST_HEYA" And strFieldName(insCnt) = "KAKIN_TEL_FLG" Then
                        UpdateKakinFLG()
                    ElseIf strTableName = "TRN_YOYAKU_MEISAI" And strFieldName(insCnt) = "RYORI_RANK" Then
                        strSQL = "update TRN_YOYAKU_MEISAI set RYORI_RANK = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_YOYAKU_MEISAI" And strFieldName(insCnt) = "GU_CODE" Then
                        strSQL = "update TRN_YOYAKU_MEISAI set GU_CODE = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_YOYAKU_MEISAI" And strFieldName(insCnt) = "GU_KINGAKU" Then
                        strSQL = "update TRN_YOYAKU_MEISAI set GU_KINGAKU = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_MACTH_GYOSYA" And strFieldName(insCnt) = "KOMI_SERVICE" Then
                        ' Sets three other columns as well, so they must already exist by the time
                        ' KOMI_SERVICE is added.
                        strSQL = "update MST_MACTH_GYOSYA set "
                        strSQL = strSQL & "KOMI_TEKIYO_FLG = 0,"
                        strSQL = strSQL & "KOMI_SYOHI_ZEI = 0,"
                        strSQL = strSQL & "KOMI_NYUTO_ZEI = 0,"
                        strSQL = strSQL & "KOMI_SERVICE = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYSTEM" And strFieldName(insCnt) = "MAX_COL" Then
                        strSQL = "update MST_SYSTEM set "

                        ' The starting grid size depends on gintUserID; IDs 1, 2 and 8 share one
                        ' pair of values, and any ID without its own case falls to Case Else.
                        Select Case gintUserID
                            Case 1
                                strSQL = strSQL & " MAX_ROW = 7"
                                strSQL = strSQL & ",MAX_COL = 11"
                            Case 2
                                strSQL = strSQL & " MAX_ROW = 7"
                                strSQL = strSQL & ",MAX_COL = 11"
                            Case 8
                                strSQL = strSQL & " MAX_ROW = 7"
                                strSQL = strSQL & ",MAX_COL = 11"
                            Case 9
                                strSQL = strSQL & " MAX_ROW = 7"
                                strSQL = strSQL & ",MAX_COL = 16"
                            Case 10
                                strSQL = strSQL & " MAX_ROW = 5"
                                strSQL = strSQL & ",MAX_COL = 11"
                            Case 12
                                strSQL = strSQL & " MAX_ROW = 7"
                                strSQL = strSQL & ",MAX_COL = 16"
                            Case 15
                                ' For ID 15 the choice depends on the database user name, compared
                                ' in upper case.
                                If GSTR_DBUSER.ToUpper = "DORNEVIA" Then
                                    strSQL = strSQL & " MAX_ROW = 5"
                                    strSQL = strSQL & ",MAX_COL = 11"
                                Else
                                    strSQL = strSQL & " MAX_ROW = 7"
                                    strSQL = strSQL & ",MAX_COL = 16"
                                End If
                            Case Else
                                ' Same values as ID 10.
                                strSQL = strSQL & " MAX_ROW = 5"
                                strSQL = strSQL & ",MAX_COL = 11"
                        End Select

                        ' MAX_ROW is written here too, so it must exist by the time MAX_COL is
                        ' added.
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_RYOSYU_MEISAI" And strFieldName(insCnt) = "TESURYO_PERCENT" Then
                        strSQL = "update TRN_RYOSYU_MEISAI set "
                        strSQL = strSQL & "TESURYO_PERCENT = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_RYOSYU_KIHON" And strFieldName(insCnt) = "DUMMY_FLG" Then
                        strSQL = "update TRN_RYOSYU_KIHON set "
                        strSQL = strSQL & "DUMMY_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_HEYA" And strFieldName(insCnt) = "RYAKUSYO" Then
                        ' RYAKUSYO starts as a copy of each row's own name column; the branches
                        ' below do the same for other tables, each with its matching name column.
                        strSQL = "update " & strTableName & " set RYAKUSYO = HEYA_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_TIKU" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = TIKU_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_ANNAI" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = ANNAI_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_COURSE" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = COURSE_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KOMI" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = KOMI_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KAIJO" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = KAIJO_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_RYORI_RANK" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = RYORIRANK_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_RYORI_RANK2" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = RYORIRANK_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf gintUserID <> 23 And strTableName = "MST_SYAIN" And strFieldName(insCnt) = "RYAKUSYO" Then
                        ' When gintUserID is 23 this branch doesn't match, no other branch matches
                        ' either, and MST_SYAIN.RYAKUSYO is left as ADD created it.
                        strSQL = "update " & strTableName & " set RYAKUSYO = SYAIN_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_CARD" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = CARD_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_DRIVER" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = DRIVER_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_HEYA_TYPE" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = HEYA_TYPE_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYOHIN" And strFieldName(insCnt) = "RYAKUSYO" Then
                        strSQL = "update " & strTableName & " set RYAKUSYO = SYOHIN_NAME"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_YOYAKU_HEYA_RIYO" And strFieldName(insCnt) = "NINZU_CF" Then
                        ' Triggered only by NINZU_CF but writes NINZU_CD and NINZU_CE too, so
                        ' those two must come earlier in the array or already exist.
                        strSQL = "update TRN_YOYAKU_HEYA_RIYO set"
                        strSQL = strSQL & " NINZU_CD = 0"
                        strSQL = strSQL & ",NINZU_CE = 0"
                        strSQL = strSQL & ",NINZU_CF = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_YOYAKU_HEYA_RIYO_KARI" And strFieldName(insCnt) = "NINZU_CF" Then
                        ' Same three-column reset for the table with the _KARI suffix.
                        strSQL = "update TRN_YOYAKU_HEYA_RIYO_KARI set"
                        strSQL = strSQL & " NINZU_CD = 0"
                        strSQL = strSQL & ",NINZU_CE = 0"
                        strSQL = strSQL & ",NINZU_CF = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_MACTH_GYOSYA" And strFieldName(insCnt) = "KOMI_SERVICE1" Then
                        strSQL = "update MST_MACTH_GYOSYA set"
                        ' The three *1 columns are first set to 0.
                        strSQL = strSQL & " KOMI_SYOHI_ZEI1 = 0"
                        strSQL = strSQL & ",KOMI_NYUTO_ZEI1 = 0"
                        strSQL = strSQL & ",KOMI_SERVICE1 = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        strSQL = "update MST_MACTH_GYOSYA set"
                        ' They are then overwritten with the values of the matching columns
                        ' without the suffix, so the *1 columns start as copies of the existing
                        ' ones.
                        strSQL = strSQL & " KOMI_SYOHI_ZEI1 = KOMI_SYOHI_ZEI"
                        strSQL = strSQL & ",KOMI_NYUTO_ZEI1 = KOMI_NYUTO_ZEI"
                        strSQL = strSQL & ",KOMI_SERVICE1 = KOMI_SERVICE"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_COURSE" And strFieldName(insCnt) = "SORT_INDEX" Then
                        strSQL = "update MST_COURSE set"
                        ' Using the code as the starting sort key keeps the present order: a row
                        ' with COURSE_CODE 3 gets SORT_INDEX 3.
                        strSQL = strSQL & " SORT_INDEX = COURSE_CODE"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYOHIN" And strFieldName(insCnt) = "SORT_INDEX" Then
                        strSQL = "update MST_SYOHIN set"
                        strSQL = strSQL & " SORT_INDEX = SYOHIN_CODE"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf (strTableName = "TRN_RYOSYU_MEISAI" Or strTableName = "TRN_RYOSYU_MEISAI_REV" Or strTableName = "TRN_YOYAKU_MEISAI" Or strTableName = "TRN_YOYAKU_MEISAI_REV") And strFieldName(insCnt) = "SYOHIZEI_RITU" Then
                        ' One branch serves four tables. The value is written as a quoted string,
                        ' and gstrDT is placed around each date literal on both sides.
                        strSQL = "update " & strTableName & " set SYOHIZEI_RITU = '3' "
                        strSQL = strSQL & " where RIYO_DT >= " & gstrDT & "1989-04-01" & gstrDT
                        strSQL = strSQL & " and  RIYO_DT <= " & gstrDT & "1998-03-31" & gstrDT
                        ' Rows with SYOHIN_KBN 7, and rows whose RIYO_DT falls outside the listed
                        ' ranges or is null, keep what ADD gave them.
                        strSQL = strSQL & " and  SYOHIN_KBN <> 7"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        strSQL = "update " & strTableName & " set SYOHIZEI_RITU = '5' "
                        strSQL = strSQL & " where RIYO_DT >= " & gstrDT & "1998-04-01" & gstrDT
                        strSQL = strSQL & " and  RIYO_DT <= " & gstrDT & "2014-03-31" & gstrDT
                        strSQL = strSQL & " and  SYOHIN_KBN <> 7"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        ' The last range has no upper bound, so all later RIYO_DT values fall into
                        ' it.
                        strSQL = "update " & strTableName & " set SYOHIZEI_RITU = '8' "
                        strSQL = strSQL & " where RIYO_DT >= " & gstrDT & "2014-04-01" & gstrDT
                        strSQL = strSQL & " and  SYOHIN_KBN <> 7"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYSTEM" And strFieldName(insCnt) = "NYUTOZEI_BUNKATU" Then
                        '+++++追加  22/03/17++++++++
                        If gintUserID = 24 Then
                            ' Only for gintUserID 24; every other ID keeps what ADD gave
                            ' NYUTOZEI_BUNKATU.
                            strSQL = "update MST_SYSTEM set"
                            strSQL = strSQL & " NYUTOZEI_BUNKATU = 1"
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                        End If
                        '+++++   追加  22/03/17++++++++
                    ElseIf strTableName = "MST_SYSTEM" And strFieldName(insCnt) = "NYUTOZEI_CODE_DC" Then
                        '+++++追加  22/07/07++++++++
                        If gintUserID = 24 Then
                            ' Also only for ID 24. It sets NYUTOZEI_CODE_SA and NYUTOZEI_CODE_HA,
                            ' not the column whose addition triggers it, so both must already
                            ' exist.
                            strSQL = "update MST_SYSTEM set"
                            strSQL = strSQL & " NYUTOZEI_CODE_SA = 105"
                            strSQL = strSQL & ",NYUTOZEI_CODE_HA = 106"
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                        End If
                        '+++++   追加  22/07/07++++++++
                    ElseIf strTableName = "TRN_RYOSYU_MEISAI" And strFieldName(insCnt) = "AKAKURO_FLG" Then
                        strSQL = "update TRN_RYOSYU_MEISAI set"
                        ' KEIJO_DT starts equal to RIYO_DT on every row, so KEIJO_DT must already
                        ' exist.
                        strSQL = strSQL & " KEIJO_DT = RIYO_DT"
                        strSQL = strSQL & ",AKAKURO_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_RYOSYU_MEISAI_REV" And strFieldName(insCnt) = "AKAKURO_FLG" Then
                        strSQL = "update TRN_RYOSYU_MEISAI_REV set"
                        strSQL = strSQL & " KEIJO_DT = RIYO_DT"
                        strSQL = strSQL & ",AKAKURO_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KAKARI" And strFieldName(insCnt) = "NODISP_FLG" Then
                        strSQL = "update MST_KAKARI set"
                        strSQL = strSQL & " NODISP_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KAKARI" And strFieldName(insCnt) = "SORT_INDEX" Then
                        strSQL = "update MST_KAKARI set"
                        ' As with the other SORT_INDEX columns, the key starts out equal to the
                        ' row's code.
                        strSQL = strSQL & " SORT_INDEX = KAKARI_CODE"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KAKARI_ENKAI" And strFieldName(insCnt) = "NODISP_FLG" Then
                        strSQL = "update MST_KAKARI_ENKAI set"
                        strSQL = strSQL & " NODISP_FLG = 0"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_KAKARI_ENKAI" And strFieldName(insCnt) = "SORT_INDEX" Then
                        strSQL = "update MST_KAKARI_ENKAI set"
                        strSQL = strSQL & " SORT_INDEX = EN_KAKARI_CODE"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_YOYAKU_MEISAI" And strFieldName(insCnt) = "TESURYO_PERCENT" Then
                        strSQL = "update TRN_YOYAKU_MEISAI set"
                        ' Here the column is set to null, unlike the TRN_RYOSYU_MEISAI branch
                        ' above, which sets 0.
                        strSQL = strSQL & " TESURYO_PERCENT = null"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYOHIN" And strFieldName(insCnt) = "HIRU_FLG" Then
                        strSQL = "update MST_SYOHIN set"
                        ' Adding HIRU_FLG resets YORU_FLG and ASA_FLG as well, so all three must
                        ' exist by then.
                        strSQL = strSQL & "  YORU_FLG = 0 "
                        strSQL = strSQL & " ,ASA_FLG = 0 "
                        strSQL = strSQL & " ,HIRU_FLG = 0 "
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf (strTableName = "TRN_RYOSYU_MEISAI" Or strTableName = "TRN_RYOSYU_MEISAI_REV" Or strTableName = "TRN_RYOSYU_TAIZAI") And strFieldName(insCnt) = "RYOSYU_INDEX" Then
                        ' Only for gintUserID 47; for other IDs this branch matches and does
                        ' nothing.
                        If gintUserID = 47 Then
                            strSQL = ""
                            strSQL = strSQL & " update " & strTableName & " set "
                            strSQL = strSQL & "    WARIBIKI_RITU = 0 "
                            ' For rows with RIYO_KBN other than 3, the discounted unit price and
                            ' amount start equal to TANKA and KINGAKU, so a row with KINGAKU 5000
                            ' gets WARIBIKI_KINGAKU 5000.
                            strSQL = strSQL & "   ,WARIBIKI_TANKA = TANKA "
                            strSQL = strSQL & "   ,WARIBIKI_KINGAKU = KINGAKU "
                            strSQL = strSQL & "   ,RYOSYU_INDEX = 1 "
                            strSQL = strSQL & " where RIYO_KBN <> 3 "
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                            strSQL = ""
                            strSQL = strSQL & " update " & strTableName & " set "
                            strSQL = strSQL & "    WARIBIKI_RITU = 0 "
                            strSQL = strSQL & "   ,WARIBIKI_TANKA = 0 "
                            strSQL = strSQL & "   ,WARIBIKI_KINGAKU = 0 "
                            strSQL = strSQL & "   ,RYOSYU_INDEX = 1 "
                            ' Rows with RIYO_KBN 3 get zeros instead. A row whose RIYO_KBN is null
                            ' matches neither WHERE clause and is left unchanged.
                            strSQL = strSQL & " where RIYO_KBN = 3 "
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                        End If
                    ElseIf strTableName = "TRN_YOYAKU_MEISAI" And strFieldName(insCnt) = "WARIBIKI_KINGAKU" Then
                        ' Same split by RIYO_KBN as the branch above, without RYOSYU_INDEX, and
                        ' again only for ID 47.
                        If gintUserID = 47 Then
                            strSQL = ""
                            strSQL = strSQL & " update " & strTableName & " set "
                            strSQL = strSQL & "    WARIBIKI_RITU = 0 "
                            strSQL = strSQL & "   ,WARIBIKI_TANKA = TANKA "
                            strSQL = strSQL & "   ,WARIBIKI_KINGAKU = KINGAKU "
                            strSQL = strSQL & " where RIYO_KBN <> 3 "
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                            strSQL = ""
                            strSQL = strSQL & " update " & strTableName & " set "
                            strSQL = strSQL & "    WARIBIKI_RITU = 0 "
                            strSQL = strSQL & "   ,WARIBIKI_TANKA = 0 "
                            strSQL = strSQL & "   ,WARIBIKI_KINGAKU = 0 "
                            strSQL = strSQL & " where RIYO_KBN = 3 "
                            gcmd.CommandText = strSQL
                            gcmd.ExecuteNonQuery()
                        End If
                    ElseIf strTableName = "MST_HEYA_YOTO" And strFieldName(insCnt) = "NODISP_FLG" Then
                        ' Sets NODISP_FLG to 0 on every existing row.
                        strSQL = ""
                        strSQL = strSQL & " update " & strTableName & " set "
                        strSQL = strSQL & "    NODISP_FLG = 0 "
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_HEYA_YOTO" And strFieldName(insCnt) = "SORT_INDEX" Then
                        strSQL = ""
                        strSQL = strSQL & " update " & strTableName & " set "
                        strSQL = strSQL & "    SORT_INDEX = YOTO_CODE "
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "TRN_ANNAI48" And strFieldName(insCnt) = "RIYO_DT" Then
                        strSQL = ""
                        ' An UPDATE ... FROM join copies TOTYAKU_DT from the TRN_YOYAKU_KIHON row
                        ' with the same YOYAKU_NO; rows with no match there keep their RIYO_DT.
                        strSQL = strSQL & " update " & strTableName & " ANN set "
                        strSQL = strSQL & "    RIYO_DT =  KIH.TOTYAKU_DT "
                        strSQL = strSQL & " from TRN_YOYAKU_KIHON KIH "
                        strSQL = strSQL & " where KIH.YOYAKU_NO = ANN.YOYAKU_NO"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        ' The primary key is dropped and rebuilt only after RIYO_DT is filled,
                        ' because the new key includes RIYO_DT. A row still missing a value, or
                        ' two rows with the same YOYAKU_NO and RIYO_DT, would make the ADD
                        ' CONSTRAINT fail and lead to the Catch block.
                        strSQL = "ALTER TABLE cyravia.trn_annai48 DROP CONSTRAINT pk_trn_annai48"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        strSQL = "ALTER TABLE cyravia.trn_annai48 ADD CONSTRAINT pk_trn_annai48 PRIMARY KEY(yoyaku_no,riyo_dt)"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYOHIN" And strFieldName(insCnt) = "KEIGENZEI_FLG" Then
                        ' Sets KEIGENZEI_FLG to 0 on every row.
                        strSQL = ""
                        strSQL = strSQL & " update MST_SYOHIN set "
                        strSQL = strSQL & "    KEIGENZEI_FLG = 0 "
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf strTableName = "MST_SYOHIZEI" And strFieldName(insCnt) = "ZEIRITU2" Then
                        ' zeiritu2 starts as a copy of zeiritu on every row where zeiritu is below
                        ' 10.
                        gcmd.CommandText = "update mst_syohizei set zeiritu2 = zeiritu where zeiritu < 10"
                        gcmd.ExecuteNonQuery()     '新税率(10%) 独自処理  インボイス制度より
                        ' The rows with zeiritu 8 get a fixed end date.
                        gcmd.CommandText = "update mst_syohizei set end_dt = '2019-09-30' where zeiritu = 8 " '旧税率 終了日更新
                        gcmd.ExecuteNonQuery()
                        ' Adds one row with zeiritu 10 for each row with zeiritu 8. The id is that
                        ' row's syohizei_id + 1, hasu_kbn, fix_keta and fix_kbn are copied, and
                        ' the start and end dates are literals.
                        strSQL = " insert into mst_syohizei "
                        strSQL = strSQL & " select "
                        strSQL = strSQL & "  syohizei_id + 1,10,hasu_kbn,'2019/10/01','9998/12/31',fix_keta,fix_kbn,8 "
                        strSQL = strSQL & "  from mst_syohizei "
                        strSQL = strSQL & " where zeiritu = 8 "
                        ' The NOT EXISTS guard skips the insert when a row with zeiritu 10 is
                        ' already present, so a second run doesn't add another.
                        strSQL = strSQL & "   and not exists (select 1 from mst_syohizei where zeiritu = 10) "
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                        ' Runs after the insert, so both the new row and any earlier zeiritu 10
                        ' row end up with zeiritu2 = 8.
                        gcmd.CommandText = "update mst_syohizei set zeiritu2 = 8 where zeiritu = 10 " '旧新税率(8%)
                        gcmd.ExecuteNonQuery()
                    End If


                End If


            Next
            '---切断中の時は、切断する。
            If intStateBk = 0 Then
                ' Normal exit: the connection is closed only if this method opened it.
                closeDB()
            End If
            dtsData.Dispose()

        Catch ex As Exception
            '---切断中の時は、切断する。
            If intStateBk = 0 Then
                ' On an error, columns handled before the failing one have already been processed,
                ' and names after it in the array aren't reached.
                closeDB()
            End If

            ' The DataSet is released on the error path as well as on the normal path.
            dtsData.Dispose()

            ' The exception goes to ERMS; this method doesn't rethrow it, and Finally still runs
            ' afterwards.
            ERMS(ex, "", True)
        Finally
            '削除した依存ビューを再作成
            setDpendView(dtbDpend)
        End Try

    End Sub

End Module
