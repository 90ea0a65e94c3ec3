' Makes sure a fixed list of table, column and index-name triples has an index in the connected
' database, creating any that are missing. checkIndex reads the database's index catalog once into
' a DataTable with index_name, table_name and column_name columns, whichever of the OLE DB, Oracle
' or PostgreSQL modes is active. It then calls checkIndexSub once per triple. checkIndexSub first
' asks TableExist whether the table is present, which queries the table list on each call, then
' issues DDL through gcmd. All three routines share gcon, gadp, gcmd, GINT_DBMODE, GINT_STATE,
' gintUserID and GSTR_DBUSER, and report failures through ERMS.
Option Strict Off
Option Explicit On

Partial Public Module mdlDBUtil

    '=== 20050222 ADD START =====================================================================
    '|
    '|   データベース接続オブジェクト
    '|
    '|   データベースアクセスオブジェクト
    '|
    '|
    '|   データベース コマンドオブジェクト
    '|
    '|
    '=== 20050222 ADD E N D =====================================================================

    '-------------------------------------------------------------------------------
    '   インデックスの存在確認と作成
    '
    '   機能：インデックスの存在を確認し、なければ作成する
    ' 
    '   戻値：なし
    '
    '   備考：
    '-------------------------------------------------------------------------------
    Private Sub checkIndex()

        Dim ds As New DataSet
        Dim dt As New DataTable

        Dim strSQL As String
        Dim intTemp As Integer
        ' The connection state is captured once at entry, so that the close at the end happens
        ' only when this call was the one that opened the connection.
        Dim intState As Integer = GINT_STATE
        Dim intStart As Integer

        '-------------------------------------
        '  例外処理 開始
        '-------------------------------------

        Try

            ' A caller that already holds an open connection keeps it, along with any transaction
            ' on it.
            If intState = 0 Then
                Call openDB()
            End If

            ' Each branch must leave dt with rows that the filters in checkIndexSub can match on
            ' index_name, table_name and column_name.
            Select Case GINT_DBMODE
                Case 0   'OLEDB

                    ' The OLE DB Indexes schema rowset already has TABLE_NAME, COLUMN_NAME and
                    ' INDEX_NAME columns, with one row per indexed column. The three Nothing
                    ' restrictions ask for every index.
                    dt = gcon.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Indexes, New Object() {Nothing, Nothing, Nothing})

                ' user_ind_columns lists the indexes owned by the connecting user, one row per
                ' indexed column. A two-column index therefore appears as two rows that share an
                ' index_name, ordered by column_position.
                Case 1     'Oracle

                    '-------------------------------------
                    '   SQL文の設定
                    '-------------------------------------
                    strSQL = "select index_name, column_position, table_name, column_name"
                    strSQL = strSQL & " from(user_ind_columns)"
                    strSQL = strSQL & " order by index_name, column_position"

                    gadp.SelectCommand.CommandText = strSQL
                    gadp.Fill(ds, "INDEX_LIST")
                    dt = ds.Tables("INDEX_LIST")

                ' pg_indexes has no per-column rows, so indexdef is returned under the name
                ' column_name and trimmed in the loop below. The empty column_position only keeps
                ' the shape of the Oracle query.
                Case 3  'PostgreSQL

                    '-------------------------------------
                    '   SQL文の設定
                    '-------------------------------------
                    strSQL = "select indexname as index_name, '' as column_position, tablename as table_name, indexdef as column_name"
                    strSQL = strSQL & " from pg_indexes"
                    ' For the one special user name, only schema public is read. Otherwise the
                    ' user's own schema is read, lower-cased and with any quote doubled, together
                    ' with dict, ctilog and public.
                    If GSTR_DBUSER = "BRAVITRO" Then
                        strSQL = strSQL & " where schemaname='public'"
                    Else
                        strSQL = strSQL & " where schemaname='" + GSTR_DBUSER.ToLower.Replace("'", "''") + "'"
                        strSQL = strSQL & " or schemaname='dict' or schemaname='ctilog' or schemaname='public'"
                    End If

                    gadp.SelectCommand.CommandText = strSQL
                    gadp.Fill(ds, "INDEX_LIST")

                    For intTemp = 0 To ds.Tables("INDEX_LIST").Rows.Count - 1
                        ' intStart is the position just after the first "(" in the definition. For
                        ' "CREATE INDEX x ON public.t USING btree (tel_num, branch_num)", the "("
                        ' is the 40th character, so intStart is 41.
                        intStart = InStr(CStr(ds.Tables("INDEX_LIST").Rows(intTemp).Item("column_name")), "(") + 1
                        ' The length Len - intStart stops one character short of the end, which
                        ' drops the closing ")". Spaces are then removed, so the example becomes
                        ' "tel_num,branch_num", the form that checkIndexSub compares against.
                        ds.Tables("INDEX_LIST").Rows(intTemp).Item("column_name") = Mid(CStr(ds.Tables("INDEX_LIST").Rows(intTemp).Item("column_name")), intStart, Len(ds.Tables("INDEX_LIST").Rows(intTemp).Item("column_name")) - intStart).Replace(" ", "")
                    Next intTemp
                    dt = ds.Tables("INDEX_LIST")

            End Select

            '-------------------------------------
            '   インデックスの確認
            '-------------------------------------
            Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "YOYAKU_NO", "IDX_YOYAKU_NO_HEY")
            ' Every call filters the same dt loaded above, and dt is not reloaded. An index
            ' created by one call is therefore not visible to later calls. A table that is absent
            ' is skipped inside checkIndexSub, so the list may name tables that do not exist in
            ' every database.
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "YOYAKU_NO", "IDX_YOYAKU_NO_MEI")
            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "KANRI_NO", "SYS_C0014413")
            Call checkIndexSub(dt, "LOCK_KANRI_NO", "KANRI_NO", "SYS_C0021870")
            Call checkIndexSub(dt, "LOCK_YOYAKU_NO", "YOYAKU_NO", "SYS_C0021872")
            Call checkIndexSub(dt, "MST_HEYA", "HEYA_NO", "SYS_C0022008")
            Call checkIndexSub(dt, "MST_KOKYAKU", "KOKYAKU_CODE", "SYS_C0022010")
            Call checkIndexSub(dt, "MST_TIKU", "TIKU_CODE", "SYS_C0022012")
            Call checkIndexSub(dt, "MST_MOKUTEKI", "MOKUTEKI_CODE", "SYS_C0022016")
            Call checkIndexSub(dt, "MST_ANNAI", "ANNAI_CODE", "SYS_C0022018")
            Call checkIndexSub(dt, "MST_COURSE", "COURSE_CODE", "SYS_C0022020")
            Call checkIndexSub(dt, "MST_GYOSYA", "GYOSYA_CODE", "SYS_C0022022")
            Call checkIndexSub(dt, "MST_SYOHIN", "SYOHIN_CODE", "SYS_C0022024")
            Call checkIndexSub(dt, "MST_SYOHIN_BUNRUI", "BUNRUI_CODE", "SYS_C0022026")
            Call checkIndexSub(dt, "MST_KAIJO", "KAIJO_CODE", "SYS_C0022028")
            Call checkIndexSub(dt, "MST_KONDATE_RYORI", "RYORI_CODE", "SYS_C0022030")
            Call checkIndexSub(dt, "MST_KONDATE_SYUBETU", "SYUBETU_CODE", "SYS_C0022032")
            Call checkIndexSub(dt, "MST_SYSTEM_KON", "SYSTEM_ID", "SYS_C0022034")
            Call checkIndexSub(dt, "MST_RYORI_RANK", "RYORIRANK_CODE", "SYS_C0022038")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "MEISAI_ID", "SYS_C0022044")
            Call checkIndexSub(dt, "TRN_RYOSYU_ATESAKI", "ATESAKI_ID", "SYS_C0022046")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO", "HEYARIYO_ID", "SYS_C0022048")
            Call checkIndexSub(dt, "TRN_BUMON_URIAGE", "BUMON_URIAGE_ID", "SYS_C0022050")
            Call checkIndexSub(dt, "TRN_KAKARI", "TRN_KAKARI_ID", "SYS_C0022052")
            Call checkIndexSub(dt, "TRN_KONDATE", "KONDATE_CODE", "SYS_C0022054")
            Call checkIndexSub(dt, "TRN_KONDATE_MEISAI", "KON_MESAI_ID", "SYS_C0022056")
            Call checkIndexSub(dt, "TRN_ENKAI", "ENKAI_ID", "SYS_C0022058")
            Call checkIndexSub(dt, "TRN_RYOSYU_NYUKIN", "NYUKIN_ID", "SYS_C0022060")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "CHAGE_HIST_ID", "SYS_C0022062")
            Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "HEYARIYO_ID", "SYS_C0022064")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "YOYAKU_NO", "SYS_C0022066")
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "MEISAI_ID", "SYS_C0022068")
            Call checkIndexSub(dt, "MST_KONDATE_BUNRUI", "BUNRUI_CODE", "SYS_C0022070")
            Call checkIndexSub(dt, "TRN_RYOSYU_ATESAKI", "KANRI_NO", "TRN_ATE_KANRI_NO")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO", "HEYA_NO", "TRN_HEYA_HEYA_NO")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO", "KANRI_NO", "TRN_HEYA_KANRI_NO")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO", "RIYO_DT", "TRN_HEYA_RIYO_DT")
            Call checkIndexSub(dt, "TRN_KAKARI", "KANRI_NO", "TRN_KAKARI_KANRI_NO")
            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "SYUPPATU_DT", "TRN_KIH_SYUPPATU_DT")
            Call checkIndexSub(dt, "TRN_KONDATE", "SAIYO_DT", "TRN_KONE_SAIYO_DT")
            Call checkIndexSub(dt, "TRN_KONDATE_MEISAI", "KONDATE_CODE", "TRN_KON_MEI_KONDATE_CODE")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "KANRI_NO", "TRN_MEI_KANRI_NO")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "RIYO_DT", "TRN_MEI_RIYO_DT")
            Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "HEYA_NO", "TRN_YOYAKU_HEYA_RIYO0")

            ' The index set on TRN_YOYAKU_HEYA_RIYO depends on gintUserID. For 2, YOYAKU_NO is
            ' indexed as ...RIYO1 and RIYO_DT as ...RIYO4. For every other value, RIYO_DT is
            ' indexed as ...RIYO1.
            Select Case gintUserID
                Case 2
                    Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "YOYAKU_NO", "TRN_YOYAKU_HEYA_RIYO1")
                    Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "RIYO_DT", "TRN_YOYAKU_HEYA_RIYO4")
                Case 15
                    Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "RIYO_DT", "TRN_YOYAKU_HEYA_RIYO1")
                Case Else
                    Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO", "RIYO_DT", "TRN_YOYAKU_HEYA_RIYO1")
            End Select

            Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO_KARI", "HEYA_NO", "TRN_YOYAKU_HEYA_RIYO2")
            Call checkIndexSub(dt, "TRN_YOYAKU_HEYA_RIYO_KARI", "RIYO_DT", "TRN_YOYAKU_HEYA_RIYO3")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "KANJI_CODE", "IDX_KANJI_CODE")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "KANRI_NO", "TRN_CHNGE_HISTORY02")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "YOYAKU_NO", "TRN_CHNGE_HISTORY03")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "UPDATE_DT", "TRN_CHNGE_HISTORY04")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "HENKO_NAIYO", "TRN_CHNGE_HISTORY05")
            Call checkIndexSub(dt, "TRN_CHNGE_HISTORY", "KOSIN_KBN", "TRN_CHNGE_HISTORY06")

            '電話番号関連の追加分
            If GINT_DBMODE = 1 And GSTR_DBUSER.ToUpper = "BRAVITRO" Then
                ' On Oracle each column of the composite key has its own catalog row, so each
                ' column is checked by a separate call under the same index name.
                Call checkIndexSub(dt, "MT_TELEPHONE", "TEL_NUM", "T_MT_TELEPHONE_PK")
                Call checkIndexSub(dt, "MT_TELEPHONE", "BRANCH_NUM", "T_MT_TELEPHONE_PK")
                Call checkIndexSub(dt, "MT_TELEPHONE", "SEARCH_TEL", "SEARCH_TEL_INDEX")
                Call checkIndexSub(dt, "MST_YUBIN", "PC", "IDX_MST_YUBIN")
            ElseIf GINT_DBMODE = eyDBMode.POSTGRESQL Then
                ' On PostgreSQL the trimmed indexdef holds the whole column list, so the composite
                ' key is passed as one comma-joined string with no spaces. It is later lower-cased
                ' to "tel_num,branch_num".
                Call checkIndexSub(dt, "MT_TELEPHONE", "TEL_NUM,BRANCH_NUM", "T_MT_TELEPHONE_PK")
                Call checkIndexSub(dt, "MT_TELEPHONE", "SEARCH_TEL", "SEARCH_TEL_INDEX")
                Call checkIndexSub(dt, "MST_YUBIN", "PC", "IDX_MST_YUBIN")
            End If

            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "TOTYAKU_DT", "TRN_RYOSYU_KIHON3")
            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "KEIJO_DT", "TRN_RYOSYU_KIHON4")
            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "AKADEN_FLG", "TRN_RYOSYU_KIHON5")
            Call checkIndexSub(dt, "TRN_RYOSYU_KIHON", "KOKYAKU_CODE", "TRN_RYOSYU_KIHON6")
            Call checkIndexSub(dt, "TRN_BUMON_URIAGE", "URIAGE_DT", "TRN_BUMON_URIAGE1")
            Call checkIndexSub(dt, "TRN_BUMON_SIHARAI", "SIHARAI_DT", "TRN_BUMON_SIHARAI1")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "RIYO_KBN", "TRN_RYOSYU_MEISAI1")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "SYOHIN_KBN", "TRN_RYOSYU_MEISAI2")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "BUNKATU_NO", "TRN_RYOSYU_MEISAI3")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "RIYO_DT", "TRN_RYOSYU_MEISAI7")
            Call checkIndexSub(dt, "TRN_RYOSYU_MEISAI", "KEIJO_DT", "TRN_RYOSYU_MEISAI8")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "TOTYAKU_DT", "IDX_TRN_YOYAKU_KIHON1")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "SYUPPATU_DT", "IDX_TRN_YOYAKU_KIHON2")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "AKADEN_FLG", "IDX_TRN_YOYAKU_KIHON3")
            Call checkIndexSub(dt, "TRN_YOYAKU_KIHON", "YOYAKU_KBN", "IDX_TRN_YOYAKU_KIHON4")
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "RIYO_DT", "IDX_TRN_YOYAKU_MEISAI1")
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "RIYO_KBN", "IDX_TRN_YOYAKU_MEISAI2")
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "SYOHIN_KBN", "IDX_TRN_YOYAKU_MEISAI3")
            Call checkIndexSub(dt, "TRN_YOYAKU_MEISAI", "SEX_AD_CH_KBN", "IDX_TRN_YOYAKU_MEISAI4")
            Call checkIndexSub(dt, "TRN_PET_DOHAN", "KANRI_NO", "IDX_TRN_PET_DOHAN1")
            Call checkIndexSub(dt, "MST_KOKYAKU", "TEL_NO", "IDX_MST_KOKYAKU1")
            Call checkIndexSub(dt, "MST_KOKYAKU", "TEL_NO_KEITAI", "IDX_MST_KOKYAKU2")

            ' This and the other gintUserID blocks below add indexes only for the one matching
            ' user value.
            If gintUserID = 19 Then
                Call checkIndexSub(dt, "MST_CTI_TEL_NUM", "KOKYAKU_CODE_CTI", "IDX_MST_CTI_TEL_NUM1")
                Call checkIndexSub(dt, "MST_CTI_TEL_NUM", "TEL_NUM", "IDX_MST_CTI_TEL_NUM2")
            End If

            Call checkIndexSub(dt, "TRN_TRAVEL_BASE", "TORIKOMI_DATE", "TRN_TRAVEL_BASE04")
            Call checkIndexSub(dt, "TRN_TL_RYOKIN", "RIYO_DT", "IDX_TRN_TL_RYOKIN01")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO_SUB14", "HEYARIYO_ID_YO", "IDX_TRN_HEYA_RIYO_SUB1401")
            Call checkIndexSub(dt, "TRN_HEYA_RIYO_SUB14", "HEYARIYO_ID", "IDX_TRN_HEYA_RIYO_SUB1402")
            Call checkIndexSub(dt, "TRN_KIHON_SUB32", "YOYAKU_NO", "IDX_TRN_KIHON_SUB321")
            Call checkIndexSub(dt, "TRN_KIHON_SUB32", "KANRI_NO", "IDX_TRN_KIHON_SUB322")


            '  Ver.5.2.2.1  高速化検討  2014.01.15  ----  START  ----------
            If gintUserID = 34 Then
                Call checkIndexSub(dt, "TRN_KIHON_SUB34", "YOYAKU_NO", "IDX_TRN_KIHON_SUB341")
                Call checkIndexSub(dt, "TRN_KIHON_SUB34", "KANRI_NO", "IDX_TRN_KIHON_SUB342")
            End If
            '  Ver.5.2.2.1  高速化検討  2014.01.15  ----  E N D  ----------


            If gintUserID = 8 Then
                Call checkIndexSub(dt, "MT_TELEPHONE", "NAME_NAME", "IDX_NAME_NAME")
                ' The lower-case names make no difference to TableExist, which compares names
                ' without regard to case. On PostgreSQL, checkIndexSub lower-cases them anyway.
                Call checkIndexSub(dt, "trn_ryosyu_nyukin", "kanri_no", "idx_trn_ryosyu_nyukin2")
                Call checkIndexSub(dt, "trn_ryosyu_nyukin", "bunkatu_no", "idx_trn_ryosyu_nyukin1")
            End If

            '--- 20160121 ChangeS -------------------------
            If gintUserID = 49 Then
                Call checkIndexSub(dt, "TRN_KIHON_SUB49", "YOYAKU_NO", "IDX_TRN_KIHON_SUB491")
                Call checkIndexSub(dt, "TRN_KIHON_SUB49", "KANRI_NO", "IDX_TRN_KIHON_SUB492")
            End If
            '--- 20160121 ChangeE -------------------------

            '--- 20160426 ChangeS -------------------------
            If gintUserID = 47 Then
                Call checkIndexSub(dt, "TRN_KIHON_SUB47", "YOYAKU_NO", "IDX_TRN_KIHON_SUB471")
                Call checkIndexSub(dt, "TRN_KIHON_SUB47", "KANRI_NO", "IDX_TRN_KIHON_SUB472")
            End If
            '--- 20160426 ChangeE -------------------------

            '--- 20160818 ChangeS -------------------------
            If gintUserID = 10 Then
                Call checkIndexSub(dt, "TRN_HEYA_JOTAI10", "YOYAKU_NO", "IDX_TRN_HEYA_JOTAI101")
                Call checkIndexSub(dt, "TRN_HEYA_JOTAI10", "KANRI_NO", "IDX_TRN_HEYA_JOTAI102")
            End If
            '--- 20160818 ChangeE -------------------------

            '-------------------------------------
            '   DataSet の破棄
            '-------------------------------------
            ds.Dispose()

            '-------------------------------------
            '   接続状態確認
            '-------------------------------------
            If intState = 0 Then
                ' The close runs only if this call opened the connection at entry.
                Call closeDB()
            End If

            '-------------------------------------
            '  例外処理 終了
            '-------------------------------------
        Catch ex As Exception
            ' On any failure, the connection this call opened is closed before the error is passed
            ' to ERMS, so the remaining checks are not run.
            If intState = 0 Then
                Call closeDB()
            End If
            Call ERMS(ex, "", True)
        End Try

    End Sub

    '-------------------------------------------------------------------------------
    '   個別テーブル indexの存在確認共通
    '
    '   機能：インデックスの存在を確認し、なければ作成する
    '
    '   戻値：なし
    '
    '---------------------------------------------------------------------------------
    Private Sub checkIndexSub(ByRef dtIndex As DataTable, ByVal strTableName As String, ByVal strFieldName As String, ByVal strIndexName As String)

        ' Decides for one triple whether to create an index, using only the catalog snapshot in
        ' dtIndex. A match requires a row with both the table name and the exact column string, so
        ' an index on the same column under any name counts as present.
        Dim strSQL As String
        Dim dv, dv2 As DataView

        '-------------------------------------
        '  例外処理 登録
        '-------------------------------------
        Try

            '-------------------------------------
            '  テーブルの存在確認
            '-------------------------------------
            If Not TableExist(strTableName) Then
                ' A table that does not exist is skipped without an error and without creating
                ' anything.
                Exit Sub
            End If

            ' When gintUserID is 15, a separate path runs. It never drops an index of the same
            ' name, and it creates the index only when IsSynonym returns False for the table and
            ' statement.
            If gintUserID = 15 Then
                If GINT_DBMODE = eyDBMode.POSTGRESQL Then


                    ' PostgreSQL folds unquoted identifiers to lower case, and its catalog returns
                    ' them that way, so the filter values must be lower-cased to match.
                    strTableName = strTableName.ToLower()
                    strFieldName = strFieldName.ToLower()
                    strIndexName = strIndexName.ToLower()
                End If

                'インデックス定義の存在確認
                dv = New DataView(dtIndex, "table_name='" & strTableName & "' and column_name='" & strFieldName & "'", "", DataViewRowState.CurrentRows)
                ' No row for this table and column means the index is missing, so the CREATE
                ' statement is built from the three arguments.
                If dv.Count = 0 Then
                    strSQL = "create index " & strIndexName & " on " & strTableName & "(" & strFieldName & ")"
                    If Not IsSynonym(strTableName, strSQL) Then
                        gcmd.CommandText = strSQL
                        gcmd.ExecuteNonQuery()
                    End If
                End If
                dv.Dispose()


                ' Returns here so that the general drop-and-create path below does not also run
                ' for this user.
                Exit Sub

            End If


            '-------------------------------------
            '   インデックス定義の存在確認
            '-------------------------------------
            If GINT_DBMODE = eyDBMode.POSTGRESQL Then

                ' Lower-casing here also makes the CREATE and DROP statements use the names that
                ' PostgreSQL stores.
                strTableName = strTableName.ToLower()
                strFieldName = strFieldName.ToLower()
                strIndexName = strIndexName.ToLower()
            End If

            ' Filters on both table and column. For example, for TRN_HEYA_RIYO with RIYO_DT, only
            ' a catalog row with exactly those two values makes the index count as present.
            dv = New DataView(dtIndex, "table_name='" & strTableName & "' and column_name='" & strFieldName & "'", "", DataViewRowState.CurrentRows)

            If dv.Count = 0 Then

                ' An index with the wanted name may already exist on another column. For example,
                ' IDX_YOYAKU_NO_HEY might sit on a different column. It is dropped first so that
                ' the CREATE below does not fail on the duplicate name.
                dv2 = New DataView(dtIndex, "index_name='" & strIndexName & "'", "", DataViewRowState.CurrentRows)
                If dv2.Count > 0 Then
                    strSQL = "drop index " & strIndexName
                    gcmd.CommandText = strSQL
                    gcmd.ExecuteNonQuery()
                End If

                ' Runs through gcmd, so it uses whatever connection and transaction gcmd is bound
                ' to.
                strSQL = "create index " & strIndexName & " on " & strTableName & "(" & strFieldName & ")"
                gcmd.CommandText = strSQL
                gcmd.ExecuteNonQuery()

            End If
            dv.Dispose()

            '-------------------------------------
            '  例外処理 終了
            '-------------------------------------
        Catch ex As Exception
            ' A failure on one triple is reported and the method returns, so the caller goes on to
            ' the next check.
            Call ERMS(ex, "", True)
        End Try

    End Sub

    '-------------------------------------------------------------------------------
    '   テーブルの存在確認
    '
    '   機能：指定されたテーブルがデータベースに存在するかを返す
    '
    '   引数：[i] (string) strTableName：テーブル名
    '
    '   戻値：テーブルが無い時：False
    '         テーブルが有る時：True
    '
    '   備考：
    '-------------------------------------------------------------------------------
    Public Function TableExist(ByVal strTableName As String) As Boolean

        ' Returns True when a table with the given name, compared without regard to case, appears
        ' in the active mode's table list, and False otherwise, including on error. It opens and
        ' closes the connection only when GINT_STATE was 0 at entry, as checkIndex does.
        Dim dt As DataTable = Nothing
        Dim strSQL As String
        Dim i As Integer
        Dim dr As DataRow
        Dim intState As Integer = GINT_STATE

        Dim ds, ds2 As DataSet
        ' Starts as False, so the result stays False when no row matches or the list is empty.
        TableExist = False

        '-------------------------------------
        '  例外処理
        '-------------------------------------
        Try

            If intState = 0 Then
                Call openDB()
            End If

            Select Case GINT_DBMODE
                Case 0   'OLEDB
                    ' The fourth restriction, TABLE_TYPE = "TABLE", limits the OLE DB rowset to
                    ' base tables, which leaves out views and system tables.
                    dt = gcon.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

                Case 1     'Oracle
                    ' USER_TABLES holds only the tables owned by the connecting Oracle user.
                    ds = New DataSet
                    '-------------------------------------
                    '   ユーザーテーブルの取得SQL文
                    '-------------------------------------
                    strSQL = "select TABLE_NAME from USER_TABLES"

                    gadp.SelectCommand.CommandText = strSQL
                    gadp.Fill(ds, "USER_TABLES")
                    dt = ds.Tables("USER_TABLES")

                Case 3
                    ' The empty TABLEOWNER column only fills the row shape. Only TABLE_NAME is
                    ' read by the loop below.
                    ds2 = New DataSet
                    '-------------------------------------
                    '   ユーザーテーブルの取得SQL文
                    '-------------------------------------
                    strSQL = "select "
                    strSQL = strSQL + "'' as TABLEOWNER,"
                    strSQL = strSQL + "SCHEMANAME, "
                    strSQL = strSQL + "TABLENAME as TABLE_NAME"
                    strSQL = strSQL + " from PG_TABLES"
                    ' For BRAVITRO, or when gintUserID is 54, only schema public is searched.
                    ' Otherwise the user's own schema plus dict and ctilog are searched, without
                    ' public, unlike the index query in checkIndex.
                    If GSTR_DBUSER = "BRAVITRO" Or gintUserID = 54 Then
                        strSQL = strSQL + " where schemaname='public'"
                    Else
                        strSQL = strSQL + " where schemaname='" + GSTR_DBUSER.ToLower.Replace("'", "''") + "'"
                        strSQL = strSQL + " or schemaname='dict' or schemaname='ctilog'"
                    End If
                    strSQL = strSQL + " order by SCHEMANAME,TABLENAME"

                    gadp.SelectCommand.CommandText = strSQL
                    gadp.Fill(ds2, "pg_tables")
                    dt = ds2.Tables(0)
            End Select

            '-------------------------------------
            '   テーブルの存在確認
            '-------------------------------------
            For i = 0 To dt.Rows.Count - 1
                ' Rows are scanned in order, and the first match ends the search.
                dr = dt.Rows(i)
                ' Both names are upper-cased, so the argument matches in any case.
                If CStr(dr("TABLE_NAME")).ToUpper = strTableName.ToUpper Then
                    TableExist = True
                    Exit For
                End If
            Next

            ' The close runs only when this call opened the connection.
            If intState = 0 Then
                Call closeDB()
            End If

            '-------------------------------------
            '  例外処理
            '-------------------------------------
        Catch ex As Exception
            '-------------------------------------
            '   呼出元でトランザクションがあると考えられるため、
            '   ここではトランザクションの後処理は行わない
            '   従ってこの処理を呼ぶ前にトランザクション中かのチェックを行うこと！！
            '-------------------------------------
            If intState = 0 Then
                Call closeDB()
            End If
            Call ERMS(ex, "", True)
            ' After logging through ERMS, any failure, including a failed query, is reported to
            ' the caller as "table not found". checkIndexSub then skips that table.
            Return False    'テーブルが存在しないものとみなす
        End Try

    End Function
End Module
