''' <summary>
''' Checks the schema upkeep and SQL-building routines against the test database. dbCheck rebuilds
''' sequences, columns, indexes and the contact view without duplicating them, and replaceView
''' creates each report view, which later dbCheck runs keep. Further tests cover the phone and
''' spaced-text where builders, type-name mapping by mode, and table, view and synonym lookups.
''' Several routines read the globals gintUserID, gblKOKYAKU_RENRAKU, GINT_DBMODE and GSTR_DBUSER,
''' so any test that changes one restores it in Finally.
''' </summary>
Public Class UpkeepTests

    Public Sub New()
        ' whereLikeTel and IsSynonym change their output with these globals, so each test starts
        ' as user 0 with the contact flag off.
        Start()
        gintUserID = 0
        gblKOKYAKU_RENRAKU = False
    End Sub

    Private Shared Function Indexes() As Long
        ' Counts the indexes in the bravitro schema, which shows that a second dbCheck adds none.
        Return CLng(Exec("select count(*) from pg_indexes where schemaname = 'bravitro'"))
    End Function

    <Fact>
    Public Sub DbCheckRebuildsSequencesAddsColumnsIndexesAndContactView()
        Exec("delete from trn_yoyaku_meisai")
        ' With 41 as the highest meisai_id, the rebuilt sequence continues at 42, and with no
        ' nyukin rows that sequence starts at 1.
        Exec("insert into trn_yoyaku_meisai (meisai_id) values (40),(41)")
        Exec("delete from trn_ryosyu_nyukin")
        Exec("drop view if exists mst_kkk_renraku")
        Exec("drop view if exists v_kihon")
        Exec("alter table trn_yoyaku_kihon drop column if exists kokyaku_name_kana")
        Exec("delete from trn_yoyaku_kihon")
        Exec("insert into trn_yoyaku_kihon (yoyaku_no) values (1)")
        ' A view on the table whose column was dropped, so dbCheck has to add the column without
        ' losing the view.
        Exec("create view v_kihon as select yoyaku_no from trn_yoyaku_kihon")
        Exec("drop index if exists idx_trn_yoyaku_kihon1")
        Exec("delete from mst_kokyaku")
        ' K1 has both numbers, written with hyphens and with spaces, K2 has only a mobile with a
        ' null landline, and K3 has empty strings.
        Exec("insert into mst_kokyaku (kokyaku_code, tel_no, tel_no_keitai) values ('K1','03-1234-5678','090 1111 2222'),('K2',null,'080-3333-4444'),('K3','','')")

        Using dialogs As New Dialogs()
            Assert.True(dbCheck(True, True, True))
            Assert.Empty(dialogs.Messages)
            Assert.Equal(0, GINT_STATE)

            Assert.Equal(42L, Exec("select nextval('seq_meisai_id_yo')"))
            Assert.Equal(1L, Exec("select nextval('seq_nyukin_id')"))
            Assert.Equal(1L, Exec("select count(*) from information_schema.columns where table_name = 'trn_yoyaku_kihon' and column_name = 'kokyaku_name_kana'"))
            Assert.Equal(1L, Exec("select count(*) from information_schema.columns where table_name = 'wrk_prt_ryosyu_meisai' and column_name = 'ryosyu_index'"))
            ' The view on trn_yoyaku_kihon survived the column being added.
            Assert.Equal(1L, Exec("select count(*) from v_kihon"))
            Assert.Equal(1L, Exec("select count(*) from pg_indexes where indexname = 'idx_trn_yoyaku_kihon1'"))
            ' Separators are stripped, each landline comes before its mobile marked TEL and MOB,
            ' and null or empty numbers give no row.
            Assert.Equal({"K1 0312345678 TEL", "K1 09011112222 MOB", "K2 08033334444 MOB"},
                         Rows("select kokyaku_code, renrakusaki, biko from mst_kkk_renraku order by kokyaku_code, sort_index"))

            ' A second run finds everything in place.
            Dim before As Long = Indexes()
            Assert.True(dbCheck(False, False, True))
            ' The index count is unchanged, so the second run found the index in place and added
            ' nothing.
            Assert.Equal(before, Indexes())

            ' A commission column added to the booking details leaves the receipt details alone.
            Exec("delete from trn_ryosyu_meisai")
            Exec("insert into trn_ryosyu_meisai (meisai_id, tesuryo_percent) values (1, 5)")
            Exec("alter table trn_yoyaku_meisai drop column tesuryo_percent")
            ColExistAdd("TRN_YOYAKU_MEISAI", "TESURYO_PERCENT", "Int")
            ' Only the named table gets the column, and the receipt details' own tesuryo_percent
            ' keeps its value of 5.
            Assert.Equal(5, Exec("select tesuryo_percent from trn_ryosyu_meisai"))
            Assert.Empty(dialogs.Messages)
        End Using
    End Sub

    Private Shared Function Rows(sql As String) As String()
        Dim dt As New DataTable
        Using adapter As New Npgsql.NpgsqlDataAdapter(sql, ConnectionString)
            adapter.Fill(dt)
        End Using
        ' DBNull joins as an empty string, so a null last column leaves a trailing space, as in
        ' 'P1 4 2 1 '.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub ReplaceViewBuildsEachReportViewAfterDbCheck()
        Dim names() As String = {"VIW_RANK_PLANGROUP", "VIW_KOSE", "VIW_NINZU00", "NRBETU_RYOSYU_MEISAI", "VIW_RYOSYU_MEISAI",
            "PACK_YOYAKU_MEISAI", "PACK_RYOSYU_MEISAI", "TUKI_RYOSYU_MEISAI", "TUKI_YOYAKU_MEISAI", "MST_EIGYO",
            "MST_KAKARI", "MST_KAKARI_ENKAI", "MST_SYAIN", "MST_YOYAKU_TANTO", "VIW_TL_RANK"}
        Using dialogs As New Dialogs()
            Try
                ' dbCheck runs first so the tables and columns the views read exist, and the
                ' tables are then refilled with a few rows.
                Assert.True(dbCheck(True, True, True))
                For Each table As String In {"trn_ryosyu_meisai", "mst_syohin", "mst_tl_net_plangroup", "mst_rank_plangroup", "mst_tl_rank", "mst_jugyoin"}
                    Exec("delete from " & table)
                Next
                Exec("update mst_system set nyuto_ryo_s_adult = 90")
                Exec("insert into mst_syohin (syohin_code, syohin_kbn, nyutozei_kbn) values (1,1,1),(2,2,1)")
                Exec("insert into trn_ryosyu_meisai (meisai_id, kanri_no, syohin_code, suryo, kingaku, rakingaku) values (1,1,1,2,30000,30000),(2,1,2,1,5000,5000)")
                Exec("insert into mst_tl_net_plangroup (plangroupcode, pricerangecount1, pricerangecount2, pricerangecount3) values ('P1','2','4','')")
                Exec("insert into mst_rank_plangroup (plangroupcode, pricerangecount1) values ('P2','3')")
                Exec("insert into mst_tl_rank (plangroupcode, kbn, kingakua) values ('P1',1,10000)")
                Exec("insert into mst_jugyoin (jugyoin_code, jugyoin_name) values (7,'山田')")

                For Each name As String In names
                    replaceView(name)
                    Assert.True(ViewExist(name), name)
                Next
                ' An unknown name creates no view and shows no message.
                replaceView("VIW_NONE")
                Assert.False(ViewExist("VIW_NONE"))
                Assert.Empty(dialogs.Messages)

                ' Groups from mst_tl_net_plangroup come out as kbn 1 and those from
                ' mst_rank_plangroup as kbn 2.
                Assert.Equal({"1 P1", "2 P2"}, Rows("select kbn, plangroupcode from viw_rank_plangroup order by kbn"))
                ' There is one row per non-empty price-range count. P1's '2' and '4' give ranges 1
                ' and 2, and its empty third is skipped. Only P1's first range picks up 10000 from
                ' mst_tl_rank.
                Assert.Equal({"P1 2 1 1 10000", "P1 4 2 1 ", "P2 3 1 2 "}, Rows("select plangroupcode, ninzu, range, kbn, kingakua from viw_tl_rank order by plangroupcode, range"))
                ' The kbn 1 line of 30000 is split into 29900 plus a second row of 100, while the
                ' kbn 2 line passes through unchanged.
                Assert.Equal({"1 1 30000 29900", "1 90 100 100", "2 2 5000 5000"}, Rows("select meisai_id, syohin_code, kingaku, rakingaku from nrbetu_ryosyu_meisai order by meisai_id, syohin_code"))
                ' The view takes its code and name from mst_jugyoin.
                Assert.Equal({"7 山田"}, Rows("select eigyo_code, eigyo_name from mst_eigyo"))

                ' dbCheck adds a column to a table that the views read, and keeps the views.
                Exec("alter table trn_yoyaku_kihon drop column kokyaku_name_kana")
                Assert.True(dbCheck(True, True, True))
                Assert.Empty(dialogs.Messages)
                ' All fifteen views still exist after dbCheck adds the column back.
                Assert.All(names, Sub(name) Assert.True(ViewExist(name), name))
                Assert.Equal(3, Rows("select * from nrbetu_ryosyu_meisai").Length)
            Finally
                ' Dropped so that later tests start without these views.
                Exec("drop view if exists viw_tl_rank, viw_rank_plangroup, viw_kose, viw_ninzu00, nrbetu_ryosyu_meisai, viw_ryosyu_meisai, pack_yoyaku_meisai, pack_ryosyu_meisai, tuki_ryosyu_meisai, tuki_yoyaku_meisai, mst_eigyo, mst_kakari, mst_kakari_enkai, mst_syain, mst_yoyaku_tanto")
            End Try
        End Using
    End Sub

    Private Shared Function Codes(where As String) As String()
        Return Rows("select kokyaku_code from mst_kokyaku KKK where " & where & " order by 1")
    End Function

    <Fact>
    Public Sub WhereLikeTelMatchesByUserRule()
        Exec("delete from mst_kokyaku")
        Exec("insert into mst_kokyaku (kokyaku_code, tel_no, tel_no_keitai) values ('K1','03-1234-5678','090-1111-2222'),('K2','0312345678',null),('K3','045-999-5678',null)")
        Try
            ' Stored numbers match with or without hyphens, so K1 and K2 both match.
            Assert.Equal({"K1", "K2"}, Codes(whereLikeTel("03-1234-5678", {"KKK.TEL_NO", "KKK.TEL_NO_KEITAI"})))
            ' The quote mark does not break the SQL, and the digits still match K1's mobile.
            Assert.Equal({"K1"}, Codes(whereLikeTel("0901111222'2", {"KKK.TEL_NO", "KKK.TEL_NO_KEITAI"})))
            Assert.Equal("(1 = 0 )", whereLikeTel("5678", {}))
            gintUserID = 32
            ' As user 32, the four digits match all three numbers, which share those last four,
            ' while a single digit matches none.
            Assert.Equal({"K1", "K2", "K3"}, Codes(whereLikeTel("5678", {"KKK.TEL_NO"})))
            Assert.Empty(Codes(whereLikeTel("5", {"KKK.TEL_NO"})))
            gintUserID = 19
            ' As user 19, the digits match inside the number, so K3, which lacks them, is left
            ' out.
            Assert.Equal({"K1", "K2"}, Codes(whereLikeTel("1234", {"KKK.TEL_NO"})))
            gintUserID = 0
            ' The extra True adds a pattern with a wildcard between the digit groups, in both the
            ' % and * forms.
            Assert.Equal("(1 = 0  or T like '1%2%3' or T like '1*2*3')", whereLikeTel("1-2-3", {"T"}, True))
            gblKOKYAKU_RENRAKU = True
            ' With the contact flag on, KKK columns also match through mst_kokyaku_syozoku, while
            ' other aliases such as TLK get no such clause.
            Assert.Contains("or exists (select 1 from mst_kokyaku_syozoku syo where KKK.KOKYAKU_CODE = syo.KOKYAKU_CODE1", whereLikeTel("03", {"KKK.TEL_NO"}))
            Assert.DoesNotContain("exists", whereLikeTel("03", {"TLK.TEL_NO"}))
            Using dialogs As New Dialogs()
                ' Even with no columns, the exists clause on KKK appears.
                Assert.Contains("where KKK.KOKYAKU_CODE = syo.KOKYAKU_CODE1", whereLikeTel("03", {}))
            End Using
        Finally
            gintUserID = 0
            gblKOKYAKU_RENRAKU = False
        End Try
    End Sub

    <Fact>
    Public Sub LikeDelSpaceIgnoresBothKindsOfSpace()
        Exec("delete from mst_kokyaku")
        Exec("insert into mst_kokyaku (kokyaku_code, address1) values ('K1','東京都 千代田区'),('K2','東京都　千代田区'),('K3','東京都港区')")
        ' Half-width and full-width spaces are ignored on both sides, so differently spaced input
        ' still matches K1 and K2 but not K3.
        Assert.Equal({"K1", "K2"}, Codes(LikeDelSpace(" 東京都千代田　区", "KKK.ADDRESS1")))
        Assert.Equal({"K1", "K2", "K3"}, Codes(LikeDelSpace("", "KKK.ADDRESS1")))
        GINT_DBMODE = eyDBMode.INTEGRATED_MODE
        Try
            ' In INTEGRATED_MODE a wildcard goes between characters, in both the % and * forms.
            Assert.Equal("(A like '%山%田%' or A like '*山*田*')", LikeDelSpace("山 田", "A"))
        Finally
            GINT_DBMODE = eyDBMode.POSTGRESQL
        End Try
    End Sub

    <Fact>
    Public Sub CheckSqlTypeMapsTypeNamesByMode()
        ' Type names match whatever their case. String defaults to length 255, STRING4000 gives
        ' 4000, and Blob maps to BYTEA.
        Assert.Equal({"NUMERIC", "VARCHAR(255)", "VARCHAR(4000)", "NUMERIC", "TIMESTAMP", "DATE", "BYTEA", "BOOLEAN"},
                     {"int", "String", "STRING4000", "Double", "DateTime", "Date", "Blob", "BOOLEAN"}.Select(Function(t) checkSQL_Type(t)))
        GINT_DBMODE = 1
        Try
            ' Mode 1 gives VARCHAR2 instead of VARCHAR.
            Assert.Equal("VARCHAR2(255)", checkSQL_Type("String"))
        Finally
            GINT_DBMODE = eyDBMode.POSTGRESQL
        End Try
    End Sub

    <Fact>
    Public Sub TableViewAndSynonymLookups()
        Exec("drop view if exists v_taizai")
        Exec("create view v_taizai as select kanri_no from trn_ryosyu_taizai where kanri_no > 1")
        Assert.True(TableExist("TRN_YOYAKU_KIHON"))
        Assert.True(TableExist("trn_yoyaku_kihon"))
        ' TableExist reports only tables and ViewExist only views, whatever the case of the name.
        Assert.False(TableExist("V_TAIZAI"))
        Assert.True(ViewExist("V_TAIZAI"))
        Assert.False(ViewExist("TRN_YOYAKU_KIHON"))
        Assert.Equal(0, GINT_STATE)

        Assert.False(IsSynonym("MST_KOKYAKU", "select 1"))
        gintUserID = 15
        Dim user As String = GSTR_DBUSER
        Try
            ' User 15 treats TRN_YOYAKU_KIHON2 as a synonym but not MST_KOKYAKU.
            Assert.True(IsSynonym("TRN_YOYAKU_KIHON2"))
            Assert.False(IsSynonym("MST_KOKYAKU"))
            ' With a view on it, the statement runs while the view is dropped, then the view is
            ' made again from the table.
            Assert.True(IsSynonym("TRN_RYOSYU_TAIZAI", "alter table trn_ryosyu_taizai alter kanri_no type numeric"))
            ' The view was remade from the altered table, so its column now has the new type.
            Assert.Equal("numeric", Exec("select data_type from information_schema.columns where table_name = 'v_taizai' and column_name = 'kanri_no'"))
            ' A failed statement leaves the view as it was and the caller's connection open.
            openDB()
            Using dialogs As New Dialogs()
                Assert.False(IsSynonym("TRN_RYOSYU_TAIZAI", "alter table trn_ryosyu_taizai alter kanri_no type no_such_type"))
                Assert.Single(dialogs.Messages)
            End Using
            Assert.Equal(1, GINT_STATE)
            closeDB()
            Assert.Contains("kanri_no > ", CStr(Exec("select pg_get_viewdef('v_taizai')")))
            GSTR_DBUSER = "DORNEVIA"
            ' Changing only the database user makes MST_KOKYAKU a synonym.
            Assert.True(IsSynonym("MST_KOKYAKU"))
        Finally
            gintUserID = 0
            GSTR_DBUSER = user
            Exec("drop view v_taizai")
            ' Restores the column type the table had before the test.
            Exec("alter table trn_ryosyu_taizai alter kanri_no type integer")
        End Try
    End Sub
End Class
