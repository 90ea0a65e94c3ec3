' Maintenance routines that rewrite derived date and flag columns in bulk and widen string
' columns. The update routines read GINT_STATE first: when it is 0 they open the shared connection
' themselves and close it afterwards; otherwise they run on the caller's open connection. All SQL
' goes through the shared gcmd and gadp objects, and GINT_DBMODE picks the SQL dialect. gintUserID
' switches per-user branches throughout. Every failure is passed to ERMS with the exception, an
' empty string and True.
Partial Public Module mdlDBUtil

#Region "メンテナンス用変数"
#End Region

#Region "計上日更新"

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     計上日更新 </summary>
    '''--------------------------------------------------------------------------------------
    Private Sub UpdateKeijoDT()

        Dim strSQLstring As String

        Dim intState As Integer

        ' Saved before the Try, so the routine closes only a connection it opened itself when it
        ' returns normally.
        intState = GINT_STATE

        Try

            If intState = 0 Then
                Call openDB()
            End If
            ' Each branch runs two updates with disjoint WHERE clauses (> and =), so their order
            ' does not matter. Rows where SYUPPATU_DT is earlier than TOTYAKU_DT are never
            ' touched, and every matched row has TEISEI_FLG reset to 0.
            If gintUserID = 12 Then
                '発着日が同一でない場合

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                strSQLstring = strSQLstring & "KEIJO_DT = SYUPPATU_DT,"
                strSQLstring = strSQLstring & "TEISEI_FLG = 0"
                strSQLstring = strSQLstring & " where SYUPPATU_DT > TOTYAKU_DT"
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

                '発着日が同一の場合
                strSQLstring = "update TRN_RYOSYU_KIHON set "
                ' Same-day rows for user 12 are booked one day later: a departure on day 10 gives
                ' KEIJO_DT day 11. The dateadd form is used in integrated mode and plain date
                ' arithmetic elsewhere.
                If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then
                    strSQLstring = strSQLstring & "KEIJO_DT = dateadd('d',1,SYUPPATU_DT),"
                Else
                    strSQLstring = strSQLstring & "KEIJO_DT = SYUPPATU_DT + 1,"
                End If
                strSQLstring = strSQLstring & "TEISEI_FLG = 0"
                strSQLstring = strSQLstring & " where SYUPPATU_DT = TOTYAKU_DT"
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()
            Else
                '発着日が同一でない場合

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                ' Outside user 12, rows where SYUPPATU_DT is later than TOTYAKU_DT are booked one
                ' day before departure: day 10 gives day 9.
                If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then
                    strSQLstring = strSQLstring & "KEIJO_DT = dateadd('d',-1,SYUPPATU_DT),"
                Else
                    strSQLstring = strSQLstring & "KEIJO_DT = cast(SYUPPATU_DT as date) -1,"
                End If
                strSQLstring = strSQLstring & "TEISEI_FLG = 0"
                strSQLstring = strSQLstring & " where SYUPPATU_DT > TOTYAKU_DT"
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

                '発着日が同一の場合
                strSQLstring = "update TRN_RYOSYU_KIHON set "
                ' Same-day rows take the departure date itself, cast to date so any time part is
                ' dropped.
                strSQLstring = strSQLstring & "KEIJO_DT = cast(SYUPPATU_DT as date),"
                strSQLstring = strSQLstring & "TEISEI_FLG = 0"
                strSQLstring = strSQLstring & " where SYUPPATU_DT = TOTYAKU_DT"
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()
            End If

            If intState = 0 Then
                Call closeDB()
            End If

        Catch ex As Exception
            ' On failure the connection is closed whether or not this routine opened it, and then
            ' the error is reported.
            Call closeDB()
            Call ERMS(ex, "", True)
        End Try

    End Sub
#End Region

#Region "冷蔵庫,TEL課金フラグ更新"

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     冷蔵庫,TEL課金フラグ更新 </summary>
    '''--------------------------------------------------------------------------------------
    Private Sub UpdateKakinFLG()

        Dim strSQLstring As String

        Dim intState As Integer

        intState = GINT_STATE

        Try

            If intState = 0 Then
                Call openDB()
            End If

            ' There is no WHERE clause, so both charge flags are set to 1 on every room row.
            strSQLstring = "update MST_HEYA set "
            strSQLstring = strSQLstring & "KAKIN_REIZOKO_FLG = 1,"
            strSQLstring = strSQLstring & "KAKIN_TEL_FLG = 1"
            gcmd.CommandText = strSQLstring
            gcmd.ExecuteNonQuery()

            If intState = 0 Then
                Call closeDB()
            End If

        Catch ex As Exception
            Call closeDB()
            Call ERMS(ex, "", True)
        End Try

    End Sub
#End Region

#Region "明細見直し箇所（再利用対応明細）"

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     UpdateMeisaiKonrei </summary>
    '''--------------------------------------------------------------------------------------
    Private Sub UpdateMeisaiKonrei()

        Dim strSQLstring As String

        Dim intState As Integer

        intState = GINT_STATE

        Try

            If intState = 0 Then
                Call openDB()
            End If

            ' There is no WHERE clause, so both KONREI slots are cleared on every detail row:
            ' numbers become 0 and the BIKO fields become empty strings.
            strSQLstring = "update TRN_RYOSYU_MEISAI set "
            strSQLstring = strSQLstring & "KONREI_PERCENTAGE1 = 0,"
            strSQLstring = strSQLstring & "KONREI_NINZU1 = 0,"
            strSQLstring = strSQLstring & "KONREI_SURYO1 = 0,"
            strSQLstring = strSQLstring & "KONREI_KINGAKU1 = 0,"
            strSQLstring = strSQLstring & "KONREI_BIKO1 = '',"
            strSQLstring = strSQLstring & "KONREI_PERCENTAGE2 = 0,"
            strSQLstring = strSQLstring & "KONREI_NINZU2 = 0,"
            strSQLstring = strSQLstring & "KONREI_SURYO2 = 0,"
            strSQLstring = strSQLstring & "KONREI_KINGAKU2 = 0,"
            strSQLstring = strSQLstring & "KONREI_BIKO2 = ''"

            gcmd.CommandText = strSQLstring
            gcmd.ExecuteNonQuery()

            If intState = 0 Then
                Call closeDB()
            End If

        Catch ex As Exception
            Call closeDB()
            Call ERMS(ex, "", True)
        End Try

    End Sub
#End Region

#Region "KYUJITU_KBN(休日区分)更新"

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     KYUJITU_KBN(休日区分)更新 </summary>
    '''--------------------------------------------------------------------------------------
    Private Sub UpdateKyujituKBN()

        Dim i As Integer
        Dim strSQLstring As String

        Dim ds As DataSet
        Dim intState As Integer

        intState = GINT_STATE

        ds = New DataSet

        Try

            If intState = 0 Then
                Call openDB()
            End If

            ' The steps must run in this order because each one overwrites the one before. All
            ' rows are reset to 0, then weekday matches become 1, then KUBUN_CODE 1 dates become
            ' 1, and last KUBUN_CODE 2 dates become 2. A Saturday that is also a KUBUN_CODE 2
            ' holiday therefore ends as 2.
            strSQLstring = "update TRN_RYOSYU_KIHON set "
            strSQLstring = strSQLstring & "KYUJITU_KBN = 0"

            gcmd.CommandText = strSQLstring
            gcmd.ExecuteNonQuery()

            strSQLstring = "update TRN_RYOSYU_KIHON set "
            strSQLstring = strSQLstring & "KYUJITU_KBN = 1"
            strSQLstring = strSQLstring & " where SYUPPATU_DT > TOTYAKU_DT"
            ' For these rows the departure date itself is tested: weekday 1, Oracle 'D' 1 or
            ' PostgreSQL 'Sun'. When GINT_DBMODE is none of the three modes, no weekday condition
            ' is appended and every such row gets 1.
            If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then
                strSQLstring = strSQLstring & " and weekday(SYUPPATU_DT) = 1"
            ElseIf GINT_DBMODE = 1 Then
                strSQLstring = strSQLstring & " and to_char(SYUPPATU_DT,'D') = 1"
            ElseIf GINT_DBMODE = eyDBMode.POSTGRESQL Then
                strSQLstring = strSQLstring & " and to_char(SYUPPATU_DT,'Dy') = 'Sun'"
            End If

            gcmd.CommandText = strSQLstring
            gcmd.ExecuteNonQuery()

            ' Same-day rows are tested on the departure date being the day before the rest day:
            ' weekday 7, 'D' 7 or 'Sat'.
            strSQLstring = "update TRN_RYOSYU_KIHON set "
            strSQLstring = strSQLstring & "KYUJITU_KBN = 1"
            strSQLstring = strSQLstring & " where SYUPPATU_DT = TOTYAKU_DT"
            If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then
                strSQLstring = strSQLstring & " and weekday(SYUPPATU_DT) = 7"
            ElseIf GINT_DBMODE = 1 Then
                strSQLstring = strSQLstring & " and to_char(SYUPPATU_DT,'D') = 7"
            ElseIf GINT_DBMODE = eyDBMode.POSTGRESQL Then
                strSQLstring = strSQLstring & " and to_char(SYUPPATU_DT,'Dy') = 'Sat'"
            End If
            gcmd.CommandText = strSQLstring
            gcmd.ExecuteNonQuery()

            ' The holiday rows come through the shared adapter into a local DataSet table named
            ' MST_HOLIDAY.
            strSQLstring = "select * from MST_HOLIDAY"
            strSQLstring = strSQLstring & " where KUBUN_CODE = 1"
            gadp.SelectCommand.CommandText = strSQLstring
            gadp.Fill(ds, "MST_HOLIDAY")

            For i = 0 To ds.Tables("MST_HOLIDAY").Rows.Count - 1

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                strSQLstring = strSQLstring & "KYUJITU_KBN = 1"
                strSQLstring = strSQLstring & " where SYUPPATU_DT > TOTYAKU_DT"
                ' gstrDT is placed on both sides of the date, which is formatted as yyyy/MM/dd.
                ' The date is spliced into the SQL text as a literal.
                strSQLstring = strSQLstring & " and SYUPPATU_DT = " & gstrDT
                strSQLstring = strSQLstring & CDate(ds.Tables("MST_HOLIDAY").Rows(i).Item("HOLIDAY_DATE")).ToString("yyyy/MM/dd") & gstrDT
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                strSQLstring = strSQLstring & "KYUJITU_KBN = 1"
                strSQLstring = strSQLstring & " where SYUPPATU_DT = TOTYAKU_DT"
                strSQLstring = strSQLstring & " and SYUPPATU_DT = " & gstrDT

                ' Same-day rows are matched one day before the holiday, following the weekday
                ' rule. For a holiday on day 5, a row with SYUPPATU_DT = TOTYAKU_DT = day 4 gets
                ' KYUJITU_KBN 1.
                strSQLstring = strSQLstring & DateAdd(DateInterval.Day, -1, CDate(ds.Tables("MST_HOLIDAY").Rows(i).Item("HOLIDAY_DATE"))).ToString("yyyy/MM/dd") & gstrDT
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

            Next

            ' Fill adds rows to an existing table. Without this Clear, the KUBUN_CODE 1 dates
            ' would be processed again in the second loop and set to 2.
            ds.Tables("MST_HOLIDAY").Clear()

            strSQLstring = "select * from MST_HOLIDAY"
            strSQLstring = strSQLstring & " where KUBUN_CODE = 2"
            gadp.SelectCommand.CommandText = strSQLstring
            gadp.Fill(ds, "MST_HOLIDAY")

            ' This loop mirrors the one above but writes 2. Because it runs last, KUBUN_CODE 2
            ' wins over every earlier rule.
            For i = 0 To ds.Tables("MST_HOLIDAY").Rows.Count - 1

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                strSQLstring = strSQLstring & "KYUJITU_KBN = 2"
                strSQLstring = strSQLstring & " where SYUPPATU_DT > TOTYAKU_DT"
                strSQLstring = strSQLstring & " and SYUPPATU_DT = " & gstrDT
                strSQLstring = strSQLstring & CDate(ds.Tables("MST_HOLIDAY").Rows(i).Item("HOLIDAY_DATE")).ToString("yyyy/MM/dd") & gstrDT
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

                strSQLstring = "update TRN_RYOSYU_KIHON set "
                strSQLstring = strSQLstring & "KYUJITU_KBN = 2"
                strSQLstring = strSQLstring & " where SYUPPATU_DT = TOTYAKU_DT"
                strSQLstring = strSQLstring & " and SYUPPATU_DT = " & gstrDT

                strSQLstring = strSQLstring & DateAdd(DateInterval.Day, -1, CDate(ds.Tables("MST_HOLIDAY").Rows(i).Item("HOLIDAY_DATE"))).ToString("yyyy/MM/dd") & gstrDT
                gcmd.CommandText = strSQLstring
                gcmd.ExecuteNonQuery()

            Next

            ' Reached only on success. The DataSet is not disposed on the error path.
            ds.Dispose()

            If intState = 0 Then
                Call closeDB()
            End If

        Catch ex As Exception
            Call closeDB()
            Call ERMS(ex, "", True)
        End Try

    End Sub
#End Region

#Region "View Replace"

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     文字列型カラムサイズ拡張（テーブル指定）</summary>
    ''' <remarks>
    ''' この関数は、MODULE_MAINの起動後にお願いします</remarks>
    '''--------------------------------------------------------------------------------------
    Private Sub SizeUpStringColumn(strTable As String, strField As String, intSize As Integer)
        Dim dtDpend As New DataTable

        Try
            Dim strSQL As String

            ' When the name is a view, no column is altered. The view is dropped and re-created,
            ' and the routine returns. No dependent views have been collected at that point, so
            ' the Finally block receives the empty table from the declaration.
            If ViewExist(strTable) Then
                'ビューが存在する場合、ビューを削除して新規作成
                deleteREPVIEW(strTable)
                createREPVIEW(strTable)
                Return
            End If

            '従属するビューを削除
            getDpendView(dtDpend, strTable)

            ' No connection is opened here, so gcmd must already be connected when this is called.
            Select Case gintUserID
                Case 15
                    strSQL = "alter table " & strTable
                    strSQL += " alter " & strField
                    strSQL += " type VARCHAR(" & intSize & ")"
                    ' For user 15 the ALTER runs only when IsSynonym returns False for the table
                    ' and statement.
                    If Not IsSynonym(strTable, strSQL) Then
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    End If
                    Return
                Case Else
                    ' In integrated mode the column becomes memo and intSize is ignored.
                    If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then       '--接続先:ACCESSの時
                        strSQL = "alter table " & strTable
                        strSQL = strSQL & " alter column " & strField & " memo"

                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    ElseIf GINT_DBMODE = 1 Then   '--接続先:Oracleの時
                        strSQL = "alter table " & strTable
                        ' For example, MST_KOKYAKU, NAME and 100 give "alter table MST_KOKYAKU
                        ' modify(NAME VARCHAR2(100))".
                        strSQL += " modify(" & strField & " VARCHAR2(" & intSize & "))"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    Else                                        '--接続先:PostgreSQL または SQLServerの時
                        strSQL = "alter table " & strTable
                        strSQL += " alter " & strField
                        strSQL += " type VARCHAR(" & intSize & ")"
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    End If
                    Return

            End Select
        Catch ex As Exception
            Call ERMS(ex, "", True)
        Finally
            ' setDpendView gets the collected dependents on every exit: after the early Returns,
            ' after an ALTER and after a failure.
            setDpendView(dtDpend)
        End Try
    End Sub

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     View削除（リプレース）</summary>
    '''--------------------------------------------------------------------------------------
    Private Sub deleteREPVIEW(strTable As String)

        Dim strSQLstring As String

        Try

            ' Only user 38 drops anything, and only for the two tables below. The view is
            ' addressed through the obvelin schema.
            Select Case gintUserID

                Case 38

                    ' The table name is compared in upper case, but the DROP statement uses
                    ' strTable exactly as passed. Any other table does nothing, without an error.
                    Select Case strTable.ToUpper
                        Case "MST_KOKYAKU", "MST_KOKYAKU_TEKIYO"
                            strSQLstring = "drop view obvelin." & strTable
                            gcmd.CommandText = strSQLstring
                            gcmd.ExecuteNonQuery()
                        Case Else
                    End Select
                Case Else
                    Return
            End Select

        Catch ex As Exception
            Call ERMS(ex, "", True)
        End Try

    End Sub

    '''--------------------------------------------------------------------------------------
    ''' <summary>
    '''     View作成（リプレース）</summary>
    '''--------------------------------------------------------------------------------------
    Private Sub createREPVIEW(strTable As String)

        Dim blnReplace As Boolean

        Try

            ' replaceView is called for users 38 and 23 only, for any table. For user 23
            ' deleteREPVIEW drops nothing beforehand, and for user 38 the same holds for tables
            ' other than the two listed there.
            Select Case gintUserID
                Case 38, 23
                    blnReplace = True
                Case Else
                    blnReplace = False
            End Select

            If blnReplace Then
                replaceView(strTable)
            Else
                Return
            End If

        Catch ex As Exception
            Call ERMS(ex, "", True)
        End Try

    End Sub
#End Region


End Module
