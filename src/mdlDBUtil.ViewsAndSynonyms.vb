' Checks whether database views exist, translates generic column types into each database
' dialect's names, handles views that depend on shared tables, and builds space-insensitive LIKE
' conditions, with behaviour chosen by the global GINT_DBMODE. Every routine that opens the
' database reads GINT_STATE first and opens the shared connection only if it was closed, closing
' it again on both the success and the error path. This lets these routines be called from inside
' an already-open session without closing it. ViewExist is the existence check used before
' viewUpdatable installs PostgreSQL rules that send inserts, updates and deletes on a view through
' to its base table. IsSynonym decides from the user ID, the DB user and the table name whether a
' table needs special handling; otherwise it passes a statement to IsViewTo, which drops a view
' depending on the table, runs the statement and recreates the view from its saved definition.
Partial Public Module mdlDBUtil
    'DBアクセス変数
    'DB Access Variables

    '====================================================================
    'ビューの有無を返す関数
    'Function for Checking View Existance
    '====================================================================
    Public Function ViewExist(ByVal strViewName As String) As Boolean
        Dim dtView As DataTable
        Dim drView As DataRow
        Dim intCNT As Integer
        Dim strSQL As String
        Dim blView As Boolean = False
        ' Snapshot of the connection state at entry; zero means this call opened the connection
        ' and must close it on every exit path.
        Dim intDBOpen As Integer = GINT_STATE

        Try
            '処理開始時にDBを開いていなかったら開く
            'Open DB if not opened
            If intDBOpen = 0 Then openDB()
            Select Case GINT_DBMODE
                Case 0
                    ' The restriction array is catalog, schema, table name, table type, so only
                    ' rows whose table type is VIEW are returned.
                    dtView = gcon.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "VIEW"})
                Case 1
                    'ビューデータセット
                    'Data Set of View
                    Dim ds As New DataSet()
                    'SQL文
                    'SQL statement
                    strSQL = "select VIEW_NAME from USER_VIEWS"
                    'SQL文を設定する
                    'Set SQL statement
                    gadp.SelectCommand.CommandText = strSQL
                    'データセットを設定する
                    'Set DataSet
                    gadp.Fill(ds, "USER_TABLES")
                    'ビューデータテーブルにデータセット内のビューを登録する
                    'Register View to DataSet
                    dtView = ds.Tables("USER_TABLES")
                ' Mode 3 reads PostgreSQL's pg_views catalogue.
                Case 3
                    'テーブルデータセット
                    'Data Set of View
                    Dim ds As New DataSet()
                    'SQL文
                    'SQL statement
                    strSQL = "select "
                    strSQL = strSQL & "'' as TABLEOWNER,"
                    strSQL = strSQL & "SCHEMANAME, "
                    ' VIEWNAME is aliased to VIEW_NAME so the matching loop reads the same column
                    ' name as in mode 1.
                    strSQL = strSQL & "VIEWNAME as VIEW_NAME"
                    strSQL = strSQL & " from PG_VIEWS"
                    ' The BRAVITRO user is matched against the public schema; every other user is
                    ' matched against a schema named after that user.
                    If GSTR_DBUSER = "BRAVITRO" Then
                        strSQL = strSQL & " where schemaname='public'"
                    Else
                        ' The user name is tried in upper and lower case, with quotes doubled:
                        ' user "Abc" gives schemaname='ABC' or schemaname='abc'.
                        strSQL = strSQL & " where (schemaname='" & GSTR_DBUSER.ToUpper.Replace("'", "''") & "'"
                        strSQL = strSQL & " or schemaname='" & GSTR_DBUSER.ToLower.Replace("'", "''") & "')"
                    End If
                    ' The ordering does not affect the result, because the loop scans every row.
                    strSQL = strSQL & " order by SCHEMANAME,VIEWNAME"
                    'SQL文を設定する
                    'Set SQL statement
                    gadp.SelectCommand.CommandText = strSQL
                    'データセットを設定する
                    'Set DataSet
                    gadp.Fill(ds, "pg_tables")
                    'テーブルデータテーブルにデータセット内のテーブルを登録する
                    'Register Table to DataSet
                    dtView = ds.Tables(0)
            End Select

            '各ビューをチェックする
            'Check Each View
            For intCNT = 0 To dtView.Rows.Count - 1
                'ビュー情報行
                'Row of View Information
                drView = dtView.Rows(intCNT)
                '引数のビュー名とビュー名が同じならtrueをリターン値に設定する
                'If argument view name matches VIEW_NAME then return TRUE
                If CStr(drView("VIEW_NAME")).ToUpper = strViewName Then blView = True
            Next

            '処理開始時にDBを開いていなかったら閉じる
            'Close DB if process started while DB Closed
            If intDBOpen = 0 Then closeDB()
            ' blView becomes true when any row's VIEW_NAME, in upper case, equals strViewName
            ' exactly. The argument is not converted, so callers must pass it in upper case: a
            ' view trn_sogeibus2 matches "TRN_SOGEIBUS2" but not "trn_sogeibus2".
            Return blView

        Catch ex As Exception
            '処理開始時にDBを開いていなかったら閉じる
            'Close DB if process started while DB Closed
            If intDBOpen = 0 Then closeDB()
            '例外が発生した時の処理
            'When an exception occured
            ERMS(ex, "", True)
            ' Any failure is reported through ERMS and comes back as False, so callers cannot tell
            ' an error from a view that does not exist.
            Return False
        End Try
    End Function

    '===========================================================================
    'SQLの型を返す関数
    'Function to Return SQL Table Column Type
    '===========================================================================
    Public Function checkSQL_Type(ByVal strType As String) As String
        ' strRet is assigned only for modes 0 to 3, so any other GINT_DBMODE with a known type
        ' name returns Nothing.
        Dim strRet As String
        '2008.07.04　パラメーター文字列を大文字に変換
        '入力パラメーターをチェックし、戻り値を判定する
        'Check parameter and return corresponding data type
        'convert the parameter to upper char.
        Try
            ' Matching ignores case: "double" in mode 3 gives "NUMERIC", and the same input in
            ' mode 1 gives "NUMBER".
            Select Case strType.ToUpper
                Case "INT"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "Int"
                        Case 1
                            strRet = "NUMBER"
                        Case 2
                            strRet = "Int"
                        Case 3
                            strRet = "NUMERIC"
                    End Select
                Case "STRING"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "String"
                        Case 1
                            strRet = "VARCHAR2(255)"
                        Case 2
                            strRet = "String"
                        Case 3
                            strRet = "VARCHAR(255)"
                    End Select
                Case "STRING4000"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "String"
                        Case 1
                            strRet = "VARCHAR2(4000)"
                        Case 2
                            strRet = "String"
                        Case 3
                            strRet = "VARCHAR(4000)"
                    End Select
                Case "DOUBLE"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "Double"
                        Case 1
                            strRet = "NUMBER"
                        Case 2
                            strRet = "Double"
                        Case 3
                            strRet = "NUMERIC"
                    End Select
                Case "DATETIME"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "DateTime"
                        Case 1
                            strRet = "TIMESTAMP(6)"
                        Case 2
                            strRet = "DateTime"
                        Case 3
                            strRet = "TIMESTAMP"
                    End Select
                Case "DATE"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "DateTime"
                        Case 1
                            strRet = "DATE"
                        Case 2
                            strRet = "DateTime"
                        Case 3
                            strRet = "DATE"
                    End Select
                ' BLOB is the only type for which modes 0 and 2 differ: mode 0 gives OLEOBJECT and
                ' mode 2 gives BLOB.
                Case "BLOB"
                    Select Case GINT_DBMODE
                        Case 0
                            strRet = "OLEOBJECT"
                        Case 1
                            strRet = "BLOB"
                        Case 2
                            strRet = "BLOB"
                        Case 3
                            strRet = "BYTEA"
                    End Select
                Case Else
                    ' An unknown type name is returned unchanged, in its original case, so callers
                    ' can pass a dialect-specific type directly.
                    strRet = strType
            End Select
            checkSQL_Type = strRet

        Catch ex As Exception
            ' After an exception, such as a Nothing strType, the function returns Nothing because
            ' no value has been assigned.
            ERMS(ex, "", True)
        End Try
    End Function

    '====================================================================
    '名称    ： IsSynonym
    '機能    ： シノニムの利用処理を行う(IsViewTo関数が併用)
    '引数    ： strTable  TEXT
    '　　　　　strEXEC_SQL  TEXT
    '戻り値  ： True, False
    '備考    ：
    '====================================================================
    Public Function IsSynonym(ByVal strTable As String, Optional ByVal strEXEC_SQL As String = "") As Boolean

        Dim ret As Boolean              ' 操作戻り値

        'SQL実行
        Try
            ' Every other user ID returns False at once, without running strEXEC_SQL.
            If gintUserID <> 15 Then
                Return False
            End If

            ' The DB user is compared without regard to case; strTable is compared
            ' case-sensitively against the upper-case names below.
            If GSTR_DBUSER.ToUpper = "DORNEVIA" Then
                If strTable = "MST_ANNAI" Or _
                    strTable = "MST_BUMON" Or _
                    strTable = "MST_CARD" Or _
                    strTable = "MST_COURSE" Or _
                    strTable = "MST_DRIVER" Or _
                    strTable = "MST_EIGYO" Or _
                    strTable = "MST_EVENT" Or _
                    strTable = "MST_GYOSYA" Or _
                    strTable = "MST_HOLIDAY" Or _
                    strTable = "MST_KAKUNIN_NISSU" Or _
                    strTable = "MST_KOKYAKU" Or _
                    strTable = "MST_KOKYAKU_ERR" Or _
                    strTable = "MST_KOMI" Or _
                    strTable = "MST_MACTH_GYOSYA" Or _
                    strTable = "MST_MACTH_HEYARANK" Or _
                    strTable = "MST_MACTH_SYOHIN_CODE" Or _
                    strTable = "MST_MOKUTEKI" Or _
                    strTable = "MST_RYOKINHYO" Or _
                    strTable = "MST_RYOKIN_HEYATYPE" Or _
                    strTable = "MST_RYOKIN_RYORI" Or _
                    strTable = "MST_RYORI_RANK" Or _
                    strTable = "MST_RYORI_RANK2" Or _
                    strTable = "MST_SIHARAI_BUMON" Or _
                    strTable = "MST_SOGEI_BUS" Or _
                    strTable = "MST_SOGEI_KBN" Or _
                    strTable = "MST_SYAIN" Or _
                    strTable = "MST_SYOHIN" Or _
                    strTable = "MST_SYOHIN_BUNRUI" Or _
                    strTable = "MST_TEIKYO_HEYA" Or _
                    strTable = "MST_TIKU" Or _
                    strTable = "MST_TIKU_BUNRUI" Or _
                    strTable = "MST_YOYAKU_HASSEI" Or _
                    strTable = "MST_YOYAKU_TANTO" Or _
                    strTable = "MST_YUBIN" Or _
                    strTable = "MT_TELEPHONE" Or _
                    strTable = "TRN_BUS_JIKAN" Or _
                    strTable = "TRN_BUS_OVER" Or _
                    strTable = "TRN_SOGEIBUS2" Or _
                    strTable = "TRN_YOYAKU_KIHON2" Or _
                    strTable = "LOCK_YOYAKU_NO2" Then
                    ' For listed names, True is returned before strEXEC_SQL is considered, so the
                    ' statement is never run here for those tables.
                    Return True
                End If
            Else
                ' Users other than DORNEVIA get special handling only for these three names.
                If strTable = "TRN_SOGEIBUS2" Or _
                    strTable = "TRN_YOYAKU_KIHON2" Or _
                    strTable = "LOCK_YOYAKU_NO2" Then
                    Return True
                End If
            End If
            If strEXEC_SQL <> "" Then
                ' IsViewTo runs strEXEC_SQL only when some view depends on strTable, and returns
                ' True only in that case.
                ret = IsViewTo(strTable, strEXEC_SQL)
                If ret = True Then
                    Return True
                End If
            End If
            ' False is returned when the table is not listed and either no statement was given or
            ' no dependent view was found; in both cases nothing has been executed.
            Return False

        Catch ex As Exception
            ERMS(ex, "", True)
            Return False
        End Try

    End Function

    '======================================================================================================
    '名称    ： viewUpdatable
    '機能    ： ビューに対してinsert update deleteルールを自動セットする。
    '引数    ： strView   View name  TEXT
    '戻り値  ：
    '備考    ：
    '======================================================================================================
    Private Sub viewUpdatable(ByVal strView As String)
        Dim IntCnt As Integer
        Dim intDBOpen As Integer = GINT_STATE
        Dim strTblname As String
        Dim strSQL As String
        Dim dt As New DataTable
        Dim strKEY As String
        Dim strSets As String

        Try
            'view存在チェック
            If ViewExist(strView) = False Then
                ' Returns before the connection is opened when the view is missing. ViewExist
                ' compares upper case, so strView must be passed in upper case.
                Exit Sub
            End If

            If intDBOpen = 0 Then openDB()
            ' Rules are created only for user ID 15; for every other user the Sub does nothing
            ' beyond opening and closing the connection.
            If gintUserID = 15 Then
                If GSTR_DBUSER.ToUpper = "DORNEVIA" Then
                    If strView = "TRN_SOGEIBUS2" Then
                        ' The three ...2 views map to the same-named table without the 2, in a
                        ' schema chosen by the DB user. Any other view name is used as its own
                        ' base table.
                        strTblname = "rennorio.TRN_SOGEIBUS"
                    ElseIf strView = "TRN_YOYAKU_KIHON2" Then
                        strTblname = "rennorio.TRN_YOYAKU_KIHON"
                    ElseIf strView = "LOCK_YOYAKU_NO2" Then
                        strTblname = "rennorio.LOCK_YOYAKU_NO"
                    Else
                        strTblname = strView
                    End If
                Else
                    If strView = "TRN_SOGEIBUS2" Then
                        strTblname = "dornevia.TRN_SOGEIBUS"
                    ElseIf strView = "TRN_YOYAKU_KIHON2" Then
                        strTblname = "dornevia.TRN_YOYAKU_KIHON"
                    ElseIf strView = "LOCK_YOYAKU_NO2" Then
                        strTblname = "dornevia.LOCK_YOYAKU_NO"
                    Else
                        strTblname = strView
                    End If
                End If
                'テーブル構造
                strSQL = "select * from " & strTblname
                ' The always-false condition returns no rows, so Fill only loads the column list
                ' of the base table.
                strSQL = strSQL & " where 1 = 0"
                gadp.SelectCommand.CommandText = strSQL
                gadp.Fill(dt)

                'insert
                strSQL = "CREATE OR REPLACE RULE ""_INSERT"" AS"
                ' Builds a PostgreSQL rule that turns an insert on the view into an insert on the
                ' base table. With columns A,B,C the statement is INSERT INTO t (A,B,C) VALUES
                ' (new.A,new.B,new.C).
                strSQL = strSQL & "    ON INSERT TO " & strView & " DO INSTEAD "
                strSQL = strSQL & "        INSERT INTO " & strTblname & " ("
                For IntCnt = 0 To dt.Columns.Count - 1
                    If (IntCnt > 0) Then
                        strSQL = strSQL & ","
                    End If
                    strSQL = strSQL & dt.Columns(IntCnt).ColumnName
                Next
                strSQL = strSQL & ") VALUES ("
                For IntCnt = 0 To dt.Columns.Count - 1
                    If (IntCnt > 0) Then
                        strSQL = strSQL & ","
                    End If
                    strSQL = strSQL & "new." & dt.Columns(IntCnt).ColumnName
                Next
                strSQL = strSQL & ");"
                Debug.WriteLine(strSQL)
                gcmd.CommandText = strSQL
                ' CREATE OR REPLACE RULE lets this Sub be rerun on the same view; a rerun
                ' overwrites the rule instead of failing.
                gcmd.ExecuteNonQuery()

                'primary key
                If dt.PrimaryKey.Length = 0 Then
                    ' With no primary key on the loaded table, the first column alone becomes the
                    ' match key, without a table prefix: column A gives "A = old.A".
                    strKEY = dt.Columns(0).ColumnName
                    strKEY = strKEY & " = old." & dt.Columns(0).ColumnName
                Else
                    strKEY = ""
                    For IntCnt = 0 To dt.PrimaryKey.Length - 1
                        If (IntCnt > 0) Then
                            strKEY = strKEY & " and "
                        End If
                        ' A composite key is joined with "and" and prefixed with the table name:
                        ' keys K1,K2 on t give "t.K1 = old.K1 and t.K2 = old.K2".
                        strKEY = strKEY & strTblname & "." & dt.PrimaryKey(IntCnt).ColumnName
                        strKEY = strKEY & " = old." & dt.PrimaryKey(IntCnt).ColumnName
                    Next
                End If
                'update
                strSQL = "CREATE OR REPLACE RULE ""_UPDATE"" AS"
                strSQL = strSQL & "    ON UPDATE TO " & strView & " DO INSTEAD "
                strSQL = strSQL & "        UPDATE " & strTblname & " SET "

                strSets = ""
                For IntCnt = 0 To dt.Columns.Count - 1
                    ' A column is left out of SET when its name occurs anywhere in the key text as
                    ' a case-sensitive substring, not only when it is a key column itself.
                    If InStr(strKEY, dt.Columns(IntCnt).ColumnName) = 0 Then
                        If strSets <> "" Then
                            strSets = strSets & ","
                        End If
                        strSets = strSets & dt.Columns(IntCnt).ColumnName & " = new." & dt.Columns(IntCnt).ColumnName
                    End If
                Next
                ' If every column is excluded, strSets is empty and the UPDATE has nothing after
                ' SET.
                strSQL = strSQL & strSets

                ' The update rule and the delete rule both locate the target row with the same key
                ' condition, strKEY.
                strSQL = strSQL & "        WHERE " & strKEY & ";"
                Debug.WriteLine(strSQL)
                gcmd.CommandText = strSQL
                gcmd.ExecuteNonQuery()

                'delete
                strSQL = "CREATE OR REPLACE RULE ""_DELETE"" AS "
                strSQL = strSQL & "    ON DELETE TO " & strView & " DO INSTEAD "
                ' The delete rule removes from the base table the rows that match the deleted view
                ' row's old key values.
                strSQL = strSQL & "        DELETE FROM " & strTblname
                strSQL = strSQL & "        WHERE " & strKEY & ";"
                Debug.WriteLine(strSQL)
                gcmd.CommandText = strSQL
                gcmd.ExecuteNonQuery()
            End If
            ' Closes the connection only when this Sub opened it, so a caller's open session stays
            ' open.
            If intDBOpen = 0 Then closeDB()
        Catch ex As Exception
            ' Partly created rules stay in place after a failure: the insert rule may exist while
            ' the update or delete rule does not.
            If intDBOpen = 0 Then closeDB()
            ERMS(ex, "", True)
        End Try
    End Sub

    '======================================================================================================
    '名称    ： IsViewTo
    '機能    ： ビューに対して処理を行う
    '引数    ： strTblName   TEXT
    '　　　　　strEXEC_SQL   TEXT
    '戻り値  ： True, False
    '備考    ：
    '======================================================================================================
    Private Function IsViewTo(ByVal strTblName As String, ByVal strEXEC_SQL As String) As Boolean
        Dim intDBOpen As Integer = GINT_STATE
        Dim ret As Boolean
        Dim strSQL As String
        Dim strSchema As String = Nothing
        Dim strView As String = Nothing
        Dim strDef As String

        Try
            ' Opens the connection here only if the caller had not already opened it.
            If intDBOpen = 0 Then openDB()

            ' Finds a view that uses the table, looking up both the schema and the table name in
            ' lower case. Only the first row is read, so at most one dependent view is handled per
            ' call.
            strSQL = "SELECT * FROM information_schema.view_table_usage"
            strSQL = strSQL & " where table_schema = '" & GSTR_DBUSER.ToLower.Replace("'", "''") & "'"
            strSQL = strSQL & " and table_name = '" & strTblName.ToLower.Replace("'", "''") & "'"
            gcmd.CommandText = strSQL
            grdr = gcmd.ExecuteReader
            If grdr.Read Then
                ret = True
                strSchema = checkNull(grdr("view_schema"), "")
                strView = checkNull(grdr("view_name"), "")
            Else
                ret = False
            End If
            If IsNothing(grdr) = False Then
                ' The reader is closed before the connection runs any further command.
                grdr.Close()
            End If
            If ret Then
                ' The view's definition is kept, so that it is made again as it was.
                Dim cmdDef As New Npgsql.NpgsqlCommand("select pg_get_viewdef(cast(@view as regclass))", gcon)
                ' The schema-qualified name is passed as a parameter and cast to regclass, so
                ' pg_get_viewdef returns the SELECT text of that exact view.
                cmdDef.Parameters.AddWithValue("view", strSchema & "." & strView)
                strDef = cmdDef.ExecuteScalar()
                ' The view must be dropped before strEXEC_SQL runs, because it depends on the
                ' table the statement changes.
                strSQL = "drop view " & strSchema & "." & strView
                gcmd.CommandText = strSQL
                gcmd.ExecuteNonQuery()
                Try
                    ' If this statement fails, the Finally block recreates the view first, and the
                    ' exception then reaches the outer Catch, which returns False.
                    gcmd.CommandText = strEXEC_SQL
                    gcmd.ExecuteNonQuery()
                Finally
                    ' The view is made again also when the statement fails.
                    strSQL = "create view " & strSchema & "." & strView & " as "
                    ' The saved definition is appended after "as", so the view is rebuilt under
                    ' its original schema and name.
                    strSQL = strSQL & strDef
                    gcmd.CommandText = strSQL
                    gcmd.ExecuteNonQuery()
                End Try
            End If
            If intDBOpen = 0 Then closeDB()
            ' True means a dependent view was found and strEXEC_SQL was executed while that view
            ' was dropped. False means no view was found and the statement was not run.
            Return ret
        Catch ex As Exception
            If intDBOpen = 0 Then closeDB()
            ERMS(ex, "", True)
            ' Any failure, including a failed strEXEC_SQL, returns False after ERMS, which matches
            ' the value for no dependent view.
            Return False
        End Try
    End Function

    '====================================================================
    '名称    ： LikeDelSpace
    '機能    ： スペースを除いたLIKE検索条件を作成する
    '引数    ：
    '戻り値  ：
    '備考    ：
    '====================================================================
    Public Function LikeDelSpace(ByVal strSerchTelName As String, ByVal strFields As String) As String
        Dim i As Integer
        Dim str As String
        Dim strKugire As String
        Dim strAsteriskPattern As String
        Dim strPercentPattern As String

        Try
            'スペースを取る
            'Delete Blank
            str = Trim(strSerchTelName.Replace(" ", ""))
            str = Trim(str.Replace("　", ""))

            ' In integrated mode the field is not stripped of spaces. Instead, a wildcard is
            ' placed between every character of the search term.
            If GINT_DBMODE = eyDBMode.INTEGRATED_MODE Then
                'OLEDBの場合はマッチングの場合はLIKE演算子を利用
                strPercentPattern = ""
                strAsteriskPattern = ""
                ' Mid is 1-based. The last character gets no trailing wildcard, so "abc" gives
                ' "a%b%c" and "a*b*c".
                For i = 1 To Len(str)
                    If (i = Len(str)) Then
                        strPercentPattern = strPercentPattern & Mid(str, i, 1)
                        strAsteriskPattern = strAsteriskPattern & Mid(str, i, 1)
                    Else
                        strPercentPattern = strPercentPattern & Mid(str, i, 1) & "%"
                        strAsteriskPattern = strAsteriskPattern & Mid(str, i, 1) & "*"
                    End If
                Next
                strKugire = "("
                ' The condition is written with both % and * as wildcards, so it matches under
                ' either wildcard convention the provider honours. "abc" gives (F like '%a%b%c%'
                ' or F like '*a*b*c*'), which matches "a b c".
                strKugire = strKugire & strFields & " like '%" & strPercentPattern.Replace("'", "''") & "%'"
                strKugire = strKugire & " or " & strFields & " like '*" & strAsteriskPattern.Replace("'", "''") & "*'"
                strKugire = strKugire & ")"
            Else

                'ワイルドカード追加
                strKugire = "("
                strKugire = strKugire & "replace(" & strFields & ",' ','') like '%" & str.Replace("'", "''") & "%'"
                ' strFields is inserted as raw SQL; only the search term has its quotes doubled.
                strKugire = strKugire & " or replace(" & strFields & ",'　','') like '%" & str.Replace("'", "''") & "%'"
                strKugire = strKugire & ")"
            End If

            ' An empty or all-space term produces '%%' patterns, which match any non-null value.
            Return strKugire

        Catch ex As Exception
            ' After an exception the function returns Nothing, so callers get no condition string.
            ERMS(ex, "", True)
        End Try

    End Function

End Module
