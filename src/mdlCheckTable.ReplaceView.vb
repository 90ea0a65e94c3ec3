' Rebuilds one named database view per call: replaceView picks a branch by the view name, builds
' that view's CREATE statement as text, and runs it through a DBAC connection that it opens and
' closes itself. Some branches first try a DROP VIEW. Several branches choose their SQL from the
' globals gintUserID, gblBUSINESS or gTukiMode, so the same name can produce different
' definitions. VIW_TL_RANK reads VIW_RANK_PLANGROUP, so that view must be created first. Failures
' inside the main Try go to ERMS instead of the caller, while failed drops are ignored.
Partial Module mdlCheckTable

    ''' <summary>
    ''' Rebuilds the view named by siName. The name must match one of the Case labels as written.
    ''' Any other name falls through the Select without running SQL, but the connection is still
    ''' opened and closed. Nothing is returned, and exceptions raised inside the Try go to ERMS
    ''' rather than to the caller, so a caller cannot tell from the call alone whether the view now
    ''' exists.
    ''' </summary>
    Public Sub replaceView(ByVal siName As String)

        ' Collects the statement text piece by piece. The fragments rely on their own leading or
        ' trailing spaces so that adjacent SQL keywords and identifiers do not run together when
        ' joined.
        Dim strSQL_prime As String = ""
        ' Used only by the NRBETU_RYOSYU_MEISAI branch. There it holds a boolean SQL condition
        ' that is spliced into the statement in two places, so the CASE and the WHERE test the
        ' same predicate.
        Dim strSQL As String = ""
        ' The database helper is created once per call and opened inside the Try. It is closed in
        ' the Finally, so every way out of the method calls CloseDB, including the Exit Sub in the
        ' TRN_HEYA_RIYO branch and any exception.
        Dim dbDEF As New DBAC(Nothing, False)

        Try

            ' Opening happens inside the Try, so a connection failure is reported through the same
            ' Catch as a failing CREATE statement. The Finally still calls CloseDB afterwards.
            dbDEF.OpenDB(False)

            ' Dispatches on the view name. Each branch builds one statement and runs it once. The
            ' jugyoin-based master views and VIW_TL_RANK first try a DROP VIEW. The MST_KOKYAKU
            ' branch runs nothing unless the user number matches.
            Select Case siName
                ' Combines two plan-group tables into one view and tags each row with kbn 1 or 2
                ' according to the table it came from. VIW_TL_RANK reads this view and its kbn
                ' column, so this branch must have run before that one.
                Case "VIW_RANK_PLANGROUP"
                    '**ランクテーブルの結合VIEW
                    strSQL_prime = " create or replace view VIW_RANK_PLANGROUP "
                    ' SELECT * on both sides of UNION ALL means the two tables must have the same
                    ' number of columns, with compatible types, in the same order. A column added
                    ' to only one of them makes this statement fail. The kbn tag sits in front of
                    ' the tables' own columns.
                    strSQL_prime += " as select 1 as kbn, * from mst_tl_net_plangroup "
                    strSQL_prime += " union all "
                    strSQL_prime += "    select 2 as kbn, * from mst_rank_plangroup "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Builds a per-room, per-day view from receipt header and detail rows, with adult
                ' and child counts for each management number, use date and room.
                Case "TRN_HEYA_RIYO"
                    '**在籍計データの部屋利用＆人数を取得

                    If gblBUSINESS = False Then
                        ' When gblBUSINESS is False, the method leaves without creating or
                        ' replacing trn_heya_riyo. Because the exit is inside the Try, the Finally
                        ' still closes the connection.
                        Exit Sub
                    End If

                    ' The view's column order is fixed. yoyaku_kbn, kakin_flg, nizu_baby,
                    ' kondate_code and ryori_rank are always the constant 0. Only the id, keys,
                    ' two derived flags and two counts come from data.
                    strSQL_prime = " create or replace view trn_heya_riyo "
                    strSQL_prime += " as select "
                    ' row_number() over() has no ORDER BY or PARTITION, so heyariyo_id is a
                    ' running number in whatever order the database produces the grouped rows. The
                    ' same room and date can receive a different id on another query, so this id
                    ' is not a stable key.
                    strSQL_prime += "   row_number() over() as heyariyo_id "
                    strSQL_prime += "  ,kih.kanri_no "
                    strSQL_prime += "  ,mei.riyo_dt "
                    strSQL_prime += "  ,mei.heya_no "
                    strSQL_prime += "  ,0 as yoyaku_kbn "
                    ' riyo_kbn is 2 when the header's totyaku_dt equals its syuppatu_dt, and 1
                    ' otherwise. It comes from the header, so every row of one kanri_no gets the
                    ' same value. If either date is null, the comparison is unknown and the ELSE
                    ' gives 1.
                    strSQL_prime += "  ,case when kih.totyaku_dt = kih.syuppatu_dt then 2 else 1 end as riyo_kbn "
                    ' mst_sub_kbn marks the lowest room number used by the stay on that day.
                    ' Example: one kanri_no uses rooms 201 and 305 on the same riyo_dt, so
                    ' ms.heya_no is 201. Rows for 201 get 1 and rows for 305 get 2. When no ms row
                    ' matches, ms.heya_no is null and the result is 2.
                    strSQL_prime += "  ,case when mei.heya_no = ms.heya_no then 1 else 2 end as mst_sub_kbn "
                    strSQL_prime += "  ,0 as kakin_flg "
                    ' Adults are the summed suryo of detail rows whose product has syohin_kbn 1
                    ' and a seijin_kbn other than 2. Other product classes add 0. A class 1
                    ' product with a null seijin_kbn fails the <> test and is counted in neither
                    ' column.
                    strSQL_prime += "  ,sum(case when syo.syohin_kbn = 1 and syo.seijin_kbn <> 2 then mei.suryo else 0 end) as ninzu_adult "
                    ' Children use the same product class with seijin_kbn exactly 2. Example: on
                    ' one room and day, a detail row of 2 with seijin_kbn 1 and a row of 1 with
                    ' seijin_kbn 2 give ninzu_adult 2 and ninzu_child 1.
                    strSQL_prime += "  ,sum(case when syo.syohin_kbn = 1 and syo.seijin_kbn = 2 then mei.suryo else 0 end) as ninzu_child "
                    strSQL_prime += "  ,0 as nizu_baby "
                    strSQL_prime += "  ,0 as kondate_code "
                    strSQL_prime += "  ,0 as ryori_rank "
                    ' The inner join keeps only detail rows whose kanri_no has a header row. A
                    ' header without detail rows produces no row in the view.
                    strSQL_prime += " from trn_ryosyu_kihon kih "
                    strSQL_prime += " inner join trn_ryosyu_meisai mei "
                    strSQL_prime += "   on kih.kanri_no = mei.kanri_no "
                    ' The product join is written as an outer join, but the WHERE clause below
                    ' compares syo.syohin_kbn. A detail row whose syohin_code has no product row
                    ' therefore has a null class and is removed, as an inner join would remove it.
                    strSQL_prime += " left outer join mst_syohin syo "
                    strSQL_prime += "   on mei.syohin_code = syo.syohin_code "
                    strSQL_prime += " left outer join  "
                    ' The ms subquery finds the smallest room number per management number and use
                    ' date. It supplies the reference room that mst_sub_kbn compares against.
                    strSQL_prime += "   (select "
                    strSQL_prime += "      riyo_dt "
                    strSQL_prime += "     ,kanri_no "
                    strSQL_prime += "     ,min(heya_no) as heya_no "
                    strSQL_prime += "    from trn_ryosyu_meisai "
                    ' Rows with riyo_kbn 3 are left out of the minimum, so a room that appears
                    ' only on such rows never becomes the reference room. Its rows still appear in
                    ' the view, with mst_sub_kbn 2.
                    strSQL_prime += "     where riyo_kbn <> 3 "
                    strSQL_prime += "    group by "
                    strSQL_prime += "      riyo_dt "
                    strSQL_prime += "     ,kanri_no) ms "
                    strSQL_prime += "    on (ms.riyo_dt = mei.riyo_dt and ms.kanri_no = mei.kanri_no) "
                    ' Excludes products of class 7 from both the counts and the grouping. A room
                    ' and date whose only detail rows are class 7 does not appear at all.
                    strSQL_prime += " where syo.syohin_kbn <> 7 "
                    ' Grouping is by management number, date and room, plus the same two CASE
                    ' expressions written out again. A change to either CASE above needs the same
                    ' change here so that the select list and the grouping stay matched.
                    strSQL_prime += " group by  "
                    strSQL_prime += "   kih.kanri_no "
                    strSQL_prime += "  ,mei.riyo_dt "
                    strSQL_prime += "  ,mei.heya_no "
                    strSQL_prime += "  ,case when kih.totyaku_dt = kih.syuppatu_dt then 2 else 1 end "
                    strSQL_prime += "  ,case when mei.heya_no = ms.heya_no then 1 else 2 end "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Creates a fixed lookup list of party-size codes 1 to 25 with their display
                ' labels. It reads no table.
                Case "VIW_KOSE"
                    '***構成一覧を作成
                    strSQL_prime = " create view viw_kose as  "
                    ' The statement starts with plain CREATE VIEW rather than CREATE OR REPLACE.
                    ' It succeeds only while viw_kose does not exist yet; otherwise the database
                    ' error is handled by the outer Catch.
                    strSQL_prime += " select 1 as kose_code,'1名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 2 as kose_code,'2名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 3 as kose_code,'3名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 4 as kose_code,'4名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 5 as kose_code,'5名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 6 as kose_code,'6名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 7 as kose_code,'7名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 8 as kose_code,'8名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 9 as kose_code,'9名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 10 as kose_code,'10名利用' as kose_name "
                    strSQL_prime += " union all "
                    ' From code 11 on, a label covers a range of people rather than a single
                    ' count. Codes 11 to 18 are five-person bands, codes 19 to 23 are ten-person
                    ' bands, and codes 24 and 25 are fifty-person bands. Example: a group of 17
                    ' falls in the band of code 12.
                    strSQL_prime += " select 11 as kose_code,'11名～15名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 12 as kose_code,'16名～20名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 13 as kose_code,'21名～25名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 14 as kose_code,'26名～30名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 15 as kose_code,'31名～35名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 16 as kose_code,'36名～40名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 17 as kose_code,'41名～45名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 18 as kose_code,'46名～50名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 19 as kose_code,'51名～60名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 20 as kose_code,'61名～70名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 21 as kose_code,'71名～80名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 22 as kose_code,'81名～90名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 23 as kose_code,'91名～100名利用' as kose_name "
                    strSQL_prime += " union all "
                    strSQL_prime += " select 24 as kose_code,'101名～150名利用' as kose_name "
                    strSQL_prime += " union all "
                    ' The last band ends at 200 people, so a lookup for a larger group finds no
                    ' row in this view.
                    strSQL_prime += " select 25 as kose_code,'151名～200名利用' as kose_name "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' The Case label is computed when the Select runs. Format with "00" pads the user
                ' number to at least two digits, so for gintUserID 7 the branch matches
                ' VIW_NINZU07, and for 123 it matches VIW_NINZU123. A caller must build the name
                ' the same way for the current user.
                Case "VIW_NINZU" & Format(gintUserID, "00")
                    strSQL_prime = ""
                    ' Each user number gets its own view name. Views for different users can exist
                    ' side by side, and replacing one leaves the others untouched.
                    strSQL_prime += " CREATE OR REPLACE VIEW VIW_NINZU" & Format(gintUserID, "00") & " AS "
                    strSQL_prime += "   SELECT "
                    strSQL_prime += "     a.yoyaku_no, "
                    strSQL_prime += "     a.riyo_dt, "
                    strSQL_prime += "     a.syohin_kbn, "
                    strSQL_prime += "     a.ryori_rank, "
                    ' The outer query sums each of the nine count columns over the rows of the
                    ' inner union. Each inner branch fills exactly one count column with its
                    ' quantity and zero elsewhere. The outer sum therefore folds them into one row
                    ' per reservation, date, product class and meal rank.
                    strSQL_prime += "     sum(a.ninzu_hm) AS ninzu_hm, "
                    strSQL_prime += "     sum(a.ninzu_am) AS ninzu_am, "
                    strSQL_prime += "     sum(a.ninzu_aw) AS ninzu_aw, "
                    strSQL_prime += "     sum(a.ninzu_ca) AS ninzu_ca, "
                    strSQL_prime += "     sum(a.ninzu_cb) AS ninzu_cb, "
                    strSQL_prime += "     sum(a.ninzu_cc) AS ninzu_cc, "
                    strSQL_prime += "     sum(a.ninzu_cd) AS ninzu_cd, "
                    strSQL_prime += "     sum(a.ninzu_ce) AS ninzu_ce, "
                    strSQL_prime += "     sum(a.ninzu_cf) AS ninzu_cf "
                    ' The inner union has nine branches. They differ only in the sex_ad_ch_kbn
                    ' value tested, 0 to 8, and in which column receives sum(mei.suryo). UNION ALL
                    ' matches columns by position, so the column order must be identical in every
                    ' branch.
                    strSQL_prime += "   FROM ( SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    ' Only detail rows whose syohin_kbn is 1 or 2 are counted. The same filter is
                    ' repeated in every branch.
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    ' sex_ad_ch_kbn 0 feeds ninzu_hm, 1 feeds ninzu_am, 2 feeds ninzu_aw, 3 feeds
                    ' ninzu_ca, and so on up to 8 for ninzu_cf. A row whose value is null or
                    ' outside 0 to 8 matches no branch and is not counted anywhere.
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 0 "
                    ' Example: a reservation has two rows on one date with the same class and
                    ' rank, suryo 2 with code 0 and suryo 3 with code 1. They produce inner rows
                    ' carrying ninzu_hm 2 and ninzu_am 3. The outer grouping merges these into one
                    ' row with ninzu_hm 2, ninzu_am 3 and zeros elsewhere.
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 1 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 2 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 3 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 4 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 5 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 6 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_ce, "
                    strSQL_prime += "            0 AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 7 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "          UNION ALL "
                    strSQL_prime += "          SELECT "
                    strSQL_prime += "            mei.yoyaku_no, "
                    strSQL_prime += "            mei.riyo_dt, "
                    strSQL_prime += "            mei.syohin_kbn, "
                    strSQL_prime += "            mei.ryori_rank, "
                    strSQL_prime += "            0 AS ninzu_hm, "
                    strSQL_prime += "            0 AS ninzu_am, "
                    strSQL_prime += "            0 AS ninzu_aw, "
                    strSQL_prime += "            0 AS ninzu_ca, "
                    strSQL_prime += "            0 AS ninzu_cb, "
                    strSQL_prime += "            0 AS ninzu_cc, "
                    strSQL_prime += "            0 AS ninzu_cd, "
                    strSQL_prime += "            0 AS ninzu_ce, "
                    strSQL_prime += "            sum(mei.suryo) AS ninzu_cf "
                    strSQL_prime += "          FROM trn_yoyaku_meisai mei "
                    strSQL_prime += "          WHERE mei.syohin_kbn in (1, 2) "
                    ' Code 8 is the last one mapped. Another code would need a new branch, a new
                    ' zero column in all nine existing branches, and a new sum in the outer
                    ' select, since every branch must return the same column list.
                    strSQL_prime += "            AND mei.sex_ad_ch_kbn = 8 "
                    strSQL_prime += "          GROUP BY mei.yoyaku_no, mei.riyo_dt, mei.syohin_kbn, mei.ryori_rank "
                    strSQL_prime += "        ) a "
                    ' A combination of reservation, date, class and rank with no counted row in
                    ' any branch produces no output row, rather than a row of zeros.
                    strSQL_prime += "   GROUP BY a.yoyaku_no, a.riyo_dt, a.syohin_kbn, a.ryori_rank "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Builds a receipt detail view in which, for the product rows picked by a
                ' condition, 50 per unit is moved out of rakingaku into a separate added row. The
                ' two parts together still equal the stored amount.
                Case "NRBETU_RYOSYU_MEISAI"
                    '*** 入湯税なし用の明細
                    If gintUserID = 34 Then
                        '特定ユーザーのみは特殊
                        strSQL = " 1 = 0 "
                    Else
                        ' For every user other than 34, the condition selects two product cases:
                        ' class 1 with nyutozei_kbn 1, or class 2 with nyutozei_kbn 3. For user 34
                        ' the condition set just above is 1 = 0, which is never true. That user's
                        ' view therefore keeps every rakingaku unchanged, and the second half of
                        ' the union returns no rows.
                        strSQL = " (syo.syohin_kbn = 1 AND syo.nyutozei_kbn = 1) or (syo.syohin_kbn = 2 AND syo.nyutozei_kbn = 3) "
                    End If
                    ' The view is every receipt detail row, with rakingaku adjusted where the
                    ' condition holds, plus one added row for each detail row that meets the
                    ' condition.
                    strSQL_prime = "CREATE OR REPLACE VIEW nrbetu_ryosyu_meisai AS  "
                    strSQL_prime += " SELECT mei.meisai_id, "
                    strSQL_prime += "    mei.kanri_no, "
                    strSQL_prime += "    mei.riyo_kbn, "
                    strSQL_prime += "    mei.syohin_kbn, "
                    strSQL_prime += "    mei.riyo_dt, "
                    strSQL_prime += "    mei.bunkatu_no, "
                    strSQL_prime += "    mei.syohin_code, "
                    strSQL_prime += "    mei.syohin_name, "
                    strSQL_prime += "    mei.coupon_no, "
                    strSQL_prime += "    mei.set_kbn, "
                    strSQL_prime += "    mei.kazei_kbn, "
                    strSQL_prime += "    mei.adult_kbn, "
                    strSQL_prime += "    mei.serviceryo_kbn, "
                    strSQL_prime += "    mei.nyutozei_kbn, "
                    strSQL_prime += "    mei.syohizei_kbn, "
                    strSQL_prime += "    mei.komi_code, "
                    strSQL_prime += "    mei.serviceryo_komi_kbn, "
                    strSQL_prime += "    mei.nyutozei_komi_kbn, "
                    strSQL_prime += "    mei.syohizei_komi_kbn, "
                    strSQL_prime += "    mei.tokusyozei_komi_kbn, "
                    strSQL_prime += "    mei.suryo, "
                    strSQL_prime += "    mei.tanka, "
                    strSQL_prime += "    mei.kingaku, "
                    strSQL_prime += "        CASE "
                    ' For a matching row, rakingaku is reduced by 50 times suryo. Example: suryo 3
                    ' and rakingaku 30000 give 29850 here, and the added row below carries 150, so
                    ' the sum over the view is still 30000. Only rakingaku changes in this half;
                    ' kingaku and the other money columns keep their stored values.
                    strSQL_prime += "            WHEN " & strSQL & " THEN mei.rakingaku - 50 * mei.suryo "
                    strSQL_prime += "            ELSE mei.rakingaku "
                    strSQL_prime += "        END AS rakingaku, "
                    strSQL_prime += "    mei.serviceryo, "
                    strSQL_prime += "    mei.nyutoryo, "
                    strSQL_prime += "    mei.nyutozei, "
                    strSQL_prime += "    mei.syohizei, "
                    strSQL_prime += "    mei.tokusyozei, "
                    strSQL_prime += "    mei.tokusyozei_hyojun, "
                    strSQL_prime += "    mei.kingaku_sykuhaku, "
                    strSQL_prime += "    mei.serviceryo_syuku, "
                    strSQL_prime += "    mei.nyutoryo_syuku, "
                    strSQL_prime += "    mei.nyutozei_syuku, "
                    strSQL_prime += "    mei.syohizei_syuku, "
                    strSQL_prime += "    mei.tokusyozei_syuku, "
                    strSQL_prime += "    mei.tokusyozei_hyojun_syuku, "
                    strSQL_prime += "    mei.nitiji_flg, "
                    strSQL_prime += "    mei.siire_tanka, "
                    strSQL_prime += "    mei.heya_no, "
                    strSQL_prime += "    mei.konrei_percentage1, "
                    strSQL_prime += "    mei.konrei_ninzu1, "
                    strSQL_prime += "    mei.konrei_suryo1, "
                    strSQL_prime += "    mei.konrei_kingaku1, "
                    strSQL_prime += "    mei.konrei_biko1, "
                    strSQL_prime += "    mei.konrei_percentage2, "
                    strSQL_prime += "    mei.konrei_ninzu2, "
                    strSQL_prime += "    mei.konrei_suryo2, "
                    strSQL_prime += "    mei.konrei_kingaku2, "
                    strSQL_prime += "    mei.konrei_biko2, "
                    strSQL_prime += "    mei.tesuryo_percent, "
                    strSQL_prime += "    mei.syohizei_ritu, "
                    strSQL_prime += "    mei.uketuke_dt, "
                    strSQL_prime += "    mei.keijo_dt, "
                    strSQL_prime += "    mei.akakuro_flg, "
                    strSQL_prime += "    mei.sex_ad_ch_kbn, "
                    strSQL_prime += "    mei.ryori_rank, "
                    strSQL_prime += "    mei.waribiki_ritu, "
                    strSQL_prime += "    mei.waribiki_tanka, "
                    strSQL_prime += "    mei.waribiki_kingaku, "
                    strSQL_prime += "    mei.ryosyu_index "
                    ' The product join is an outer join, so detail rows without a product still
                    ' appear in this half. For them the syo tests are null, the condition is not
                    ' true, and the ELSE keeps rakingaku.
                    strSQL_prime += "   FROM trn_ryosyu_meisai mei "
                    strSQL_prime += "     LEFT JOIN mst_syohin syo ON mei.syohin_code = syo.syohin_code "
                    ' UNION ALL pairs columns by position. The added rows therefore list the same
                    ' columns in the same order as the first half, and a column added there must
                    ' be added here at the same place.
                    strSQL_prime += "UNION ALL "
                    strSQL_prime += " SELECT mei.meisai_id, "
                    strSQL_prime += "    mei.kanri_no, "
                    ' The added row reuses the source row's meisai_id, so meisai_id is not unique
                    ' in this view: a matching detail row appears twice with one id. The added row
                    ' always has riyo_kbn 2 and syohin_kbn 3, whatever the source row had.
                    strSQL_prime += "    2 AS riyo_kbn, "
                    strSQL_prime += "    3 AS syohin_kbn, "
                    strSQL_prime += "    mei.riyo_dt, "
                    strSQL_prime += "    0 AS bunkatu_no, "
                    ' The product code comes from a scalar subquery on mst_system. PostgreSQL
                    ' raises an error when such a subquery returns more than one row, and yields
                    ' null when it returns none, so this view relies on that table holding a
                    ' single row.
                    strSQL_prime += "    ( SELECT mst_system.nyuto_ryo_s_adult "
                    strSQL_prime += "           FROM mst_system) AS syohin_code, "
                    strSQL_prime += "    '入湯料' AS syohin_name, "
                    strSQL_prime += "    '' AS coupon_no, "
                    strSQL_prime += "    0 AS set_kbn, "
                    strSQL_prime += "    mei.kazei_kbn, "
                    strSQL_prime += "    mei.adult_kbn, "
                    strSQL_prime += "    mei.serviceryo_kbn, "
                    strSQL_prime += "    mei.nyutozei_kbn, "
                    strSQL_prime += "    mei.syohizei_kbn, "
                    strSQL_prime += "    mei.komi_code, "
                    strSQL_prime += "    mei.serviceryo_komi_kbn, "
                    strSQL_prime += "    mei.nyutozei_komi_kbn, "
                    strSQL_prime += "    mei.syohizei_komi_kbn, "
                    strSQL_prime += "    mei.tokusyozei_komi_kbn, "
                    strSQL_prime += "    mei.suryo, "
                    ' Unit price 50 and amount 50 times suryo. This amount equals what the CASE in
                    ' the first half removed from rakingaku, which keeps the totals unchanged.
                    strSQL_prime += "    50 AS tanka, "
                    strSQL_prime += "    50 * mei.suryo AS kingaku, "
                    strSQL_prime += "    50 * mei.suryo AS rakingaku, "
                    ' The service, tax and *_syuku money columns are all zero in the added row. It
                    ' contributes only to tanka, kingaku, rakingaku and the waribiki amounts.
                    strSQL_prime += "    0 AS serviceryo, "
                    strSQL_prime += "    0 AS nyutoryo, "
                    strSQL_prime += "    0 AS nyutozei, "
                    strSQL_prime += "    0 AS syohizei, "
                    strSQL_prime += "    0 AS tokusyozei, "
                    strSQL_prime += "    0 AS tokusyozei_hyojun, "
                    strSQL_prime += "    0 AS kingaku_sykuhaku, "
                    strSQL_prime += "    0 AS serviceryo_syuku, "
                    strSQL_prime += "    0 AS nyutoryo_syuku, "
                    strSQL_prime += "    0 AS nyutozei_syuku, "
                    strSQL_prime += "    0 AS syohizei_syuku, "
                    strSQL_prime += "    0 AS tokusyozei_syuku, "
                    strSQL_prime += "    0 AS tokusyozei_hyojun_syuku, "
                    strSQL_prime += "    0 AS nitiji_flg, "
                    strSQL_prime += "    0 AS siire_tanka, "
                    strSQL_prime += "    mei.heya_no, "
                    strSQL_prime += "    0 AS konrei_percentage1, "
                    strSQL_prime += "    0 AS konrei_ninzu1, "
                    strSQL_prime += "    0 AS konrei_suryo1, "
                    strSQL_prime += "    0 AS konrei_kingaku1, "
                    strSQL_prime += "    '' AS konrei_biko1, "
                    strSQL_prime += "    0 AS konrei_percentage2, "
                    strSQL_prime += "    0 AS konrei_ninzu2, "
                    strSQL_prime += "    0 AS konrei_suryo2, "
                    strSQL_prime += "    0 AS konrei_kingaku2, "
                    strSQL_prime += "    '' AS konrei_biko2, "
                    strSQL_prime += "    0 AS tesuryo_percent, "
                    strSQL_prime += "    mei.syohizei_ritu, "
                    strSQL_prime += "    mei.uketuke_dt, "
                    strSQL_prime += "    mei.keijo_dt, "
                    strSQL_prime += "    mei.akakuro_flg, "
                    strSQL_prime += "    mei.sex_ad_ch_kbn, "
                    strSQL_prime += "    mei.ryori_rank, "
                    strSQL_prime += "    0 AS waribiki_ritu, "
                    ' waribiki_tanka and waribiki_kingaku repeat 50 and 50 times suryo. A report
                    ' reading the discounted columns therefore sees the same amount as one reading
                    ' kingaku.
                    strSQL_prime += "    50 AS waribiki_tanka, "
                    strSQL_prime += "    50 * mei.suryo AS waribiki_kingaku, "
                    strSQL_prime += "    mei.ryosyu_index "
                    strSQL_prime += "   FROM trn_ryosyu_meisai mei "
                    strSQL_prime += "     LEFT JOIN mst_syohin syo ON mei.syohin_code = syo.syohin_code "
                    ' The same condition text used in the CASE filters the added rows. The rows
                    ' that lost 50 per unit in the first half are the rows that produce an added
                    ' row here.
                    strSQL_prime += "  WHERE  " & strSQL
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Builds the combined view over trn_ryosyu_meisai and TRN_RYOSYU_TAIZAI. Which
                ' detail rows are kept, and whether a taizai_kbn column is added, depends on the
                ' user number and on gTukiMode.
                Case "VIW_RYOSYU_MEISAI"
                    ' User 48 is checked before gTukiMode, so that user always gets this
                    ' definition whatever the mode.
                    If gintUserID = 48 Then
                        '特定ユーザーのみは別途設定
                        strSQL_prime = "CREATE OR REPLACE VIEW VIW_RYOSYU_MEISAI AS  "
                        strSQL_prime += "(select *,0 as taizai_kbn from trn_ryosyu_meisai mei  "
                        strSQL_prime += "   WHERE "
                        ' From the cutoff date on, a detail row is kept when riyo_kbn is not 2, or
                        ' when it is 2 and seikyu_kbn is 0 or null. AND binds tighter than OR, so
                        ' this reads as riyo_kbn <> 2 OR (riyo_kbn = 2 AND seikyu_kbn = 0).
                        ' Example: a riyo_kbn 2 row with seikyu_kbn 1 is dropped, while a riyo_kbn
                        ' 1 row with seikyu_kbn 1 is kept.
                        strSQL_prime += "    (mei.riyo_dt >= '2017-12-01' and (mei.riyo_kbn <> 2::numeric OR mei.riyo_kbn = 2::numeric AND COALESCE(mei.seikyu_kbn, 0::numeric) = 0::numeric)) "
                        strSQL_prime += "    or "
                        ' Before the cutoff the rule is stricter: any row with a seikyu_kbn other
                        ' than 0 or null is dropped, whatever its riyo_kbn. The riyo_kbn 1 row
                        ' from the example above would be dropped if its date were earlier. A row
                        ' with a null riyo_dt fails both date tests and is dropped.
                        strSQL_prime += "    (mei.riyo_dt < '2017-12-01' and COALESCE(mei.seikyu_kbn, 0::numeric) = 0) "
                        ' Rows from TRN_RYOSYU_TAIZAI are added unfiltered with taizai_kbn 1,
                        ' while detail rows carry 0. Both sides use SELECT * plus one column, so
                        ' the two tables must have matching column counts and compatible types in
                        ' the same order.
                        strSQL_prime += " union all select *,1 as taizai_kbn from TRN_RYOSYU_TAIZAI)"
                    ElseIf gTukiMode <> 0 Then
                        ' With a nonzero gTukiMode, the riyo_kbn and seikyu_kbn rule used above
                        ' for later dates applies to every date, with no cutoff.
                        strSQL_prime = "CREATE OR REPLACE VIEW VIW_RYOSYU_MEISAI AS  "
                        strSQL_prime += "(select *,0 as taizai_kbn from trn_ryosyu_meisai mei  "
                        ' A row with a null riyo_kbn fails both sides of the OR and is dropped. A
                        ' null seikyu_kbn counts as 0 and keeps the row.
                        strSQL_prime += " 	where (riyo_kbn <> 2 or (riyo_kbn = 2 and coalesce(seikyu_kbn,0) = 0)) "
                        strSQL_prime += " union all select *,1 as taizai_kbn from TRN_RYOSYU_TAIZAI)"
                    Else
                        ' Default definition: every row of both tables, with no filter and no
                        ' taizai_kbn column. Code reading taizai_kbn works only when one of the
                        ' two branches above produced the view.
                        strSQL_prime = "CREATE OR REPLACE VIEW VIW_RYOSYU_MEISAI AS  "
                        ' CREATE OR REPLACE VIEW in PostgreSQL cannot remove an existing column.
                        ' Replacing a definition that has taizai_kbn with this one fails, the
                        ' error goes to ERMS, and the view keeps its previous definition.
                        strSQL_prime += "(select * from TRN_RYOSYU_MEISAI union all select * from TRN_RYOSYU_TAIZAI)"
                    End If

                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Both names share one branch. The name passed in is reused inside the SQL, so the
                ' created view has the same name as the table it reads.
                Case "MST_KOKYAKU", "MST_KOKYAKU_TEKIYO"

                    ' Only user number 38 has a case. For any other user this branch runs nothing,
                    ' and the call returns after closing the connection.
                    Select Case gintUserID
                        Case 38
                            ' Creates the view in one schema as SELECT * over the same-named table
                            ' in another schema. PostgreSQL expands the * when the view is
                            ' created, so columns added to the table later appear only after this
                            ' branch runs again.
                            strSQL_prime = "CREATE OR REPLACE VIEW obvelin." & siName & " AS  "
                            strSQL_prime += "select * from tortemex." & siName
                            dbDEF.ExecuteNonQuery(strSQL_prime)

                    End Select

                ' Builds the package reservation detail view. A pack_code below 100 marks a parent
                ' row, and a code above 100 other than 999 marks a child whose code is the
                ' parent's code plus 100. A null code counts as 999. Parents show their amounts
                ' minus their children's totals, while children and all other rows pass through
                ' unchanged.
                Case "PACK_YOYAKU_MEISAI"
                    '**パック予約明細Viewを作成（通常をパック明細ごとに商品・部屋数を按分する）
                    strSQL_prime = ""
                    ' The view has three UNION ALL parts that must return the same columns in the
                    ' same order: adjusted parent rows, every row with pack_code above 100, and
                    ' rows built from trn_tehai_49.
                    strSQL_prime += " create or replace view pack_yoyaku_meisai as "
                    strSQL_prime += "   select "
                    strSQL_prime += "     oya.meisai_id "
                    strSQL_prime += "    ,oya.yoyaku_no "
                    strSQL_prime += "    ,oya.riyo_kbn "
                    strSQL_prime += "    ,oya.syohin_kbn "
                    strSQL_prime += "    ,oya.riyo_dt "
                    strSQL_prime += "    ,oya.bunkatu_no "
                    strSQL_prime += "    ,oya.syohin_code "
                    strSQL_prime += "    ,oya.syohin_name "
                    strSQL_prime += "    ,oya.coupon_no "
                    strSQL_prime += "    ,oya.set_kbn "
                    strSQL_prime += "    ,oya.kazei_kbn "
                    strSQL_prime += "    ,oya.adult_kbn "
                    strSQL_prime += "    ,oya.serviceryo_kbn "
                    strSQL_prime += "    ,oya.nyutozei_kbn "
                    strSQL_prime += "    ,oya.syohizei_kbn "
                    strSQL_prime += "    ,oya.komi_code "
                    strSQL_prime += "    ,oya.serviceryo_komi_kbn "
                    strSQL_prime += "    ,oya.nyutozei_komi_kbn "
                    strSQL_prime += "    ,oya.syohizei_komi_kbn "
                    strSQL_prime += "    ,oya.tokusyozei_komi_kbn "
                    strSQL_prime += "    ,oya.suryo "
                    ' Only the parent row numbered 1 within its reservation and package takes the
                    ' subtraction; other parents sharing the pack_code keep their stored values.
                    ' coalesce turns a missing total or null value into 0. Example: a parent with
                    ' kingaku 20000 and children totalling 8000 and 4000 shows 8000 here. The
                    ' children's rows still show 8000 and 4000, so the total stays 20000.
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.tanka,0) - coalesce(ko.tanka,0) else oya.tanka end as tanka "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.kingaku,0) - coalesce(ko.kingaku,0) else oya.kingaku end as kingaku "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.rakingaku,0) - coalesce(ko.rakingaku,0) else oya.rakingaku end as rakingaku "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.serviceryo,0) - coalesce(ko.serviceryo,0) else oya.serviceryo end as serviceryo "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.nyutoryo,0) - coalesce(ko.nyutoryo,0) else oya.nyutoryo end as nyutoryo "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.nyutozei,0) - coalesce(ko.nyutozei,0) else oya.nyutozei end as nyutozei "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.syohizei,0) - coalesce(ko.syohizei,0) else oya.syohizei end as syohizei "
                    ' tokusyozei, the hyojun column and the *_syuku columns are copied from the
                    ' parent without subtraction. Only tanka, kingaku, rakingaku, serviceryo,
                    ' nyutoryo, nyutozei, syohizei and the two waribiki amounts are reduced.
                    strSQL_prime += "    ,oya.tokusyozei "
                    strSQL_prime += "    ,oya.tokusyozei_hyojun "
                    strSQL_prime += "    ,oya.kingaku_sykuhaku "
                    strSQL_prime += "    ,oya.serviceryo_syuku "
                    strSQL_prime += "    ,oya.nyutoryo_syuku "
                    strSQL_prime += "    ,oya.nyutozei_syuku "
                    strSQL_prime += "    ,oya.syohizei_syuku "
                    strSQL_prime += "    ,oya.tokusyozei_syuku "
                    strSQL_prime += "    ,oya.tokusyozei_hyojun_syuku "
                    strSQL_prime += "    ,oya.nitiji_flg "
                    strSQL_prime += "    ,oya.siire_tanka "
                    strSQL_prime += "    ,oya.heya_no "
                    strSQL_prime += "    ,oya.sex_ad_ch_kbn "
                    strSQL_prime += "    ,oya.ninzu_hm "
                    strSQL_prime += "    ,oya.ninzu_m "
                    strSQL_prime += "    ,oya.ninzu_w "
                    strSQL_prime += "    ,oya.ryori_rank "
                    strSQL_prime += "    ,oya.gu_code "
                    strSQL_prime += "    ,oya.gu_kingaku "
                    strSQL_prime += "    ,oya.syohizei_ritu "
                    strSQL_prime += "    ,oya.uketuke_dt "
                    strSQL_prime += "    ,oya.tesuryo_percent "
                    strSQL_prime += "    ,oya.waribiki_ritu "
                    ' The discounted unit price and amount follow the same rule as the other
                    ' adjusted columns, using the children's summed waribiki values.
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.waribiki_tanka,0) - coalesce(ko.waribiki_tanka,0) else oya.waribiki_tanka end as waribiki_tanka "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.waribiki_kingaku,0) - coalesce(ko.waribiki_kingaku,0) else oya.waribiki_kingaku end as waribiki_kingaku "
                    'パック追加項目
                    strSQL_prime += "    ,oya.pack_code "
                    strSQL_prime += "    ,oya.set_code "
                    strSQL_prime += "    ,oya.riyo_kbn_meisai "
                    strSQL_prime += "    ,oya.seikyu_kbn "
                    strSQL_prime += "    ,oya.seikyu_code "
                    'パック追加項目　END
                    strSQL_prime += "   from "

                    'パックの親のみ
                    strSQL_prime += "     (select tym.*, "
                    ' rnum numbers the parent rows within each reservation and pack_code. There is
                    ' no ORDER BY inside over(), so which parent row gets rnum 1, and therefore
                    ' carries the subtraction, depends on the order the database reads them.
                    strSQL_prime += "        row_number() over(partition by yoyaku_no, pack_code) as rnum "
                    strSQL_prime += "      from trn_yoyaku_meisai tym "
                    ' coalesce maps a null pack_code to 999, which is not below 100, so rows
                    ' without a package code never count as parents.
                    strSQL_prime += "      where coalesce(tym.pack_code,999) < 100 "
                    strSQL_prime += "     ) oya "
                    ''パックの子供で集計
                    strSQL_prime += "     left outer join "
                    ' The ko subquery totals the money columns of child rows per reservation and
                    ' child pack_code. The left outer join keeps parents without children; their
                    ' totals are null, and the coalesce calls above treat them as 0.
                    strSQL_prime += "       (select "
                    strSQL_prime += "          tym.yoyaku_no "
                    strSQL_prime += "         ,tym.pack_code "
                    strSQL_prime += "         ,sum(tym.tanka) as tanka "
                    strSQL_prime += "         ,sum(tym.kingaku) as kingaku "
                    strSQL_prime += "         ,sum(tym.rakingaku) as rakingaku "
                    strSQL_prime += "         ,sum(tym.serviceryo) as serviceryo "
                    strSQL_prime += "         ,sum(tym.nyutoryo) as nyutoryo "
                    strSQL_prime += "         ,sum(tym.nyutozei) as nyutozei "
                    strSQL_prime += "         ,sum(tym.syohizei) as syohizei "
                    strSQL_prime += "         ,sum(tym.waribiki_tanka) as waribiki_tanka "
                    strSQL_prime += "         ,sum(tym.waribiki_kingaku) as waribiki_kingaku "
                    strSQL_prime += "        from trn_yoyaku_meisai tym "
                    ' Together with the next condition, this admits pack codes above 100 except
                    ' 999, and the null-to-999 mapping keeps rows without a code out. A row with
                    ' pack_code exactly 100 is neither a parent nor part of the pass-through part
                    ' below, so it does not appear in the view.
                    strSQL_prime += "        where coalesce(tym.pack_code,999) > 100 "
                    strSQL_prime += "        and coalesce(tym.pack_code,999) <> 999 "
                    strSQL_prime += "        group by tym.yoyaku_no, tym.pack_code "
                    strSQL_prime += "     ) ko "
                    ' Children are matched to a parent by reservation number and by a pack_code
                    ' equal to the parent's code plus 100. Example: the parent coded 5 takes the
                    ' children coded 105 in the same reservation, and a child coded 150 can only
                    ' reduce a parent coded 50.
                    strSQL_prime += "     on (oya.yoyaku_no = ko.yoyaku_no and oya.pack_code + 100 = ko.pack_code) "
                    ''==========
                    strSQL_prime += "   union all "
                    ''パック以外のデータ全て
                    strSQL_prime += "   select "
                    ' Second part: every row whose pack_code is above 100, with null counted as
                    ' 999, is copied unchanged. This includes the child rows subtracted from their
                    ' parents above, so each child amount is shown once here and removed once from
                    ' its parent.
                    strSQL_prime += "     tym.meisai_id "
                    strSQL_prime += "    ,tym.yoyaku_no "
                    strSQL_prime += "    ,tym.riyo_kbn "
                    strSQL_prime += "    ,tym.syohin_kbn "
                    strSQL_prime += "    ,tym.riyo_dt "
                    strSQL_prime += "    ,tym.bunkatu_no "
                    strSQL_prime += "    ,tym.syohin_code "
                    strSQL_prime += "    ,tym.syohin_name "
                    strSQL_prime += "    ,tym.coupon_no "
                    strSQL_prime += "    ,tym.set_kbn "
                    strSQL_prime += "    ,tym.kazei_kbn "
                    strSQL_prime += "    ,tym.adult_kbn "
                    strSQL_prime += "    ,tym.serviceryo_kbn "
                    strSQL_prime += "    ,tym.nyutozei_kbn "
                    strSQL_prime += "    ,tym.syohizei_kbn "
                    strSQL_prime += "    ,tym.komi_code "
                    strSQL_prime += "    ,tym.serviceryo_komi_kbn "
                    strSQL_prime += "    ,tym.nyutozei_komi_kbn "
                    strSQL_prime += "    ,tym.syohizei_komi_kbn "
                    strSQL_prime += "    ,tym.tokusyozei_komi_kbn "
                    strSQL_prime += "    ,tym.suryo "
                    strSQL_prime += "    ,tym.tanka "
                    strSQL_prime += "    ,tym.kingaku "
                    strSQL_prime += "    ,tym.rakingaku "
                    strSQL_prime += "    ,tym.serviceryo "
                    strSQL_prime += "    ,tym.nyutoryo "
                    strSQL_prime += "    ,tym.nyutozei "
                    strSQL_prime += "    ,tym.syohizei "
                    strSQL_prime += "    ,tym.tokusyozei "
                    strSQL_prime += "    ,tym.tokusyozei_hyojun "
                    strSQL_prime += "    ,tym.kingaku_sykuhaku "
                    strSQL_prime += "    ,tym.serviceryo_syuku "
                    strSQL_prime += "    ,tym.nyutoryo_syuku "
                    strSQL_prime += "    ,tym.nyutozei_syuku "
                    strSQL_prime += "    ,tym.syohizei_syuku "
                    strSQL_prime += "    ,tym.tokusyozei_syuku "
                    strSQL_prime += "    ,tym.tokusyozei_hyojun_syuku "
                    strSQL_prime += "    ,tym.nitiji_flg "
                    strSQL_prime += "    ,tym.siire_tanka "
                    strSQL_prime += "    ,tym.heya_no "
                    strSQL_prime += "    ,tym.sex_ad_ch_kbn "
                    strSQL_prime += "    ,tym.ninzu_hm "
                    strSQL_prime += "    ,tym.ninzu_m "
                    strSQL_prime += "    ,tym.ninzu_w "
                    strSQL_prime += "    ,tym.ryori_rank "
                    strSQL_prime += "    ,tym.gu_code "
                    strSQL_prime += "    ,tym.gu_kingaku "
                    strSQL_prime += "    ,tym.syohizei_ritu "
                    strSQL_prime += "    ,tym.uketuke_dt "
                    strSQL_prime += "    ,tym.tesuryo_percent "
                    strSQL_prime += "    ,tym.waribiki_ritu "
                    strSQL_prime += "    ,tym.waribiki_tanka "
                    strSQL_prime += "    ,tym.waribiki_kingaku "
                    'パック追加項目
                    strSQL_prime += "    ,tym.pack_code "
                    strSQL_prime += "    ,tym.set_code "
                    strSQL_prime += "    ,tym.riyo_kbn_meisai "
                    strSQL_prime += "    ,tym.seikyu_kbn "
                    strSQL_prime += "    ,tym.seikyu_code "
                    'パック追加項目　END
                    strSQL_prime += "   from trn_yoyaku_meisai tym "
                    ' The column list mirrors the first part one for one. A column inserted in one
                    ' part must be inserted at the same position in every part, or the union fails
                    ' or pairs values under the wrong names.
                    strSQL_prime += "   where coalesce(tym.pack_code,999) > 100 "
                    '休憩追加
                    strSQL_prime += "   union all "
                    ' Third part: turns each trn_tehai_49 row with a positive product code into a
                    ' detail-shaped row for its reservation. Product attributes come from
                    ' mst_syohin, and the komi flags come from mst_komi.
                    strSQL_prime += "   select "
                    ' The source id is negated so that these rows stay apart from positive detail
                    ' ids. Example: tehai_49_id 12 appears as meisai_id -12.
                    strSQL_prime += "     te.tehai_49_id * -1 as meisai_id "
                    strSQL_prime += "    ,te.yoyaku_no "
                    ' riyo_kbn is derived from the product class. Classes 1 and 2 map to 1, and
                    ' class 7 maps to 3. Any other class, including a null class when the product
                    ' is missing, maps to 2.
                    strSQL_prime += "    ,case when syo.syohin_kbn = 1 then 1 "
                    strSQL_prime += "          when syo.syohin_kbn = 2 then 1 "
                    strSQL_prime += "          when syo.syohin_kbn = 7 then 3 "
                    strSQL_prime += "          else 2 end as riyo_kbn " '# 利用区分=2はサービス料等の掛け率変更フラグに利用
                    strSQL_prime += "    ,syo.syohin_kbn "
                    strSQL_prime += "    ,te.riyo_dt "
                    strSQL_prime += "    ,1 as bunkatu_no "
                    strSQL_prime += "    ,te.syohin_code "
                    strSQL_prime += "    ,syo.syohin_name "
                    ' The empty text is cast to varchar(255) so the coupon column has a definite
                    ' type to line up with the other parts of the union.
                    strSQL_prime += "    ,cast('' as varchar(255)) as coupon_no "  ' クーポン番号
                    strSQL_prime += "    ,0 as set_kbn "
                    strSQL_prime += "    ,syo.kazei_kbn "
                    ' Product columns are renamed to the detail column names: seijin_kbn becomes
                    ' adult_kbn and hosiryo_kbn becomes serviceryo_kbn.
                    strSQL_prime += "    ,syo.seijin_kbn as adult_kbn "
                    strSQL_prime += "    ,syo.hosiryo_kbn as serviceryo_kbn "
                    strSQL_prime += "    ,0 as nyutozei_kbn "
                    strSQL_prime += "    ,syo.syohizei_kbn as syohizei_kbn "
                    strSQL_prime += "    ,syo.komi_code as komi_code "
                    ' These three flags come from mst_komi through the product's komi_code. When
                    ' the product or its komi row is missing, they are null.
                    strSQL_prime += "    ,komi.service_komi_kbn as serviceryo_komi_kbn "
                    strSQL_prime += "    ,komi.nyutozei_komi_kbn as nyutozei_komi_kbn "
                    strSQL_prime += "    ,komi.syohizei_komi_kbn as syohizei_komi_kbn "
                    strSQL_prime += "    ,0 as tokusyozei_komi_kbn "
                    strSQL_prime += "    ,te.suryo "
                    strSQL_prime += "    ,te.tanka "
                    strSQL_prime += "    ,te.kingaku "
                    strSQL_prime += "    ,te.rakingaku "
                    strSQL_prime += "    ,te.serviceryo "
                    strSQL_prime += "    ,te.nyutoryo "
                    strSQL_prime += "    ,te.nyutozei "
                    strSQL_prime += "    ,te.syohizei "
                    strSQL_prime += "    ,te.tokusyozei "
                    strSQL_prime += "    ,0 as tokusyozei_hyojun "
                    strSQL_prime += "    ,0 as kingaku_sykuhaku "
                    strSQL_prime += "    ,0 as serviceryo_syuku "
                    strSQL_prime += "    ,0 as nyutoryo_syuku "
                    strSQL_prime += "    ,0 as nyutozei_syuku "
                    strSQL_prime += "    ,0 as syohizei_syuku "
                    strSQL_prime += "    ,0 as tokusyozei_syuku "
                    strSQL_prime += "    ,0 as tokusyozei_hyojun_syuku "
                    strSQL_prime += "    ,0 as nitiji_flg "
                    strSQL_prime += "    ,0 as siire_tanka "
                    strSQL_prime += "    ,kih.heya_no "
                    strSQL_prime += "    ,0 as sex_ad_ch_kbn " ' 利用コース男女大小区分
                    strSQL_prime += "    ,0 as ninzu_hm "
                    strSQL_prime += "    ,0 as ninzu_m "
                    strSQL_prime += "    ,0 as ninzu_w "
                    strSQL_prime += "    ,0 as ryori_rank "
                    strSQL_prime += "    ,0 as gu_code "
                    strSQL_prime += "    ,0 as gu_kingaku "
                    ' The header's syohizei_ritu is multiplied by 100 before it joins the other
                    ' parts. Example: a header value of 0.08 appears as 8.
                    strSQL_prime += "    ,kih.syohizei_ritu * 100 as syohizei_ritu "
                    ' The untyped nulls for uketuke_dt and tesuryo_percent take their types from
                    ' the matching columns of the earlier union parts.
                    strSQL_prime += "    ,null as uketuke_dt" ' 受付時間
                    strSQL_prime += "    ,null as tesuryo_percent "
                    strSQL_prime += "    ,0 as waribiki_ritu "
                    ' waribiki_tanka and waribiki_kingaku repeat tanka and kingaku, and
                    ' waribiki_ritu is 0 for these rows.
                    strSQL_prime += "    ,te.tanka as waribiki_tanka "
                    strSQL_prime += "    ,te.kingaku as waribiki_kingaku "
                    'パック追加項目
                    strSQL_prime += "    ,0 as pack_code "
                    strSQL_prime += "    ,0 as set_code "
                    ' riyo_kbn_meisai comes from the reservation header, while riyo_kbn above is
                    ' derived from the product class.
                    strSQL_prime += "    ,kih.riyo_kbn as riyo_kbn_meisai "
                    strSQL_prime += "    ,0 as seikyu_kbn "
                    strSQL_prime += "    ,0 as seikyu_code "
                    'パック追加項目　END
                    strSQL_prime += "   from trn_tehai_49 te "
                    ' The inner join drops trn_tehai_49 rows whose reservation has no header row.
                    ' The product and komi joins are outer joins, so a missing product keeps the
                    ' row with null product fields.
                    strSQL_prime += "     inner join trn_yoyaku_kihon kih "
                    strSQL_prime += "     on kih.yoyaku_no = te.yoyaku_no "
                    strSQL_prime += "     left outer join mst_syohin syo "
                    strSQL_prime += "     on syo.syohin_code = te.syohin_code "
                    strSQL_prime += "     left outer join mst_komi komi "
                    strSQL_prime += "     on komi.komi_code = syo.komi_code "
                    ' Rows with a zero, negative or null product code are excluded.
                    strSQL_prime += "   where te.syohin_code > 0 "


                    ' The three parts run as one CREATE OR REPLACE. If a column's type differs
                    ' from the existing view's, PostgreSQL refuses the replacement and the error
                    ' reaches ERMS.
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Receipt-side counterpart of PACK_YOYAKU_MEISAI. It applies the same parent and
                ' child subtraction keyed by kanri_no instead of yoyaku_no and carries the
                ' receipt-only columns such as konrei_*, keijo_dt, akakuro_flg and ryosyu_index.
                ' It has no trn_tehai_49 part.
                Case "PACK_RYOSYU_MEISAI"
                    '**パック領収明細Viewを作成（通常をパック明細ごとに商品・部屋数を按分する）
                    strSQL_prime = ""
                    ' Two UNION ALL parts only: adjusted parent rows, and pass-through rows with
                    ' pack_code above 100 (null counted as 999). Their column lists must stay
                    ' aligned position by position.
                    strSQL_prime += " create or replace view pack_ryosyu_meisai as "
                    strSQL_prime += "   select "
                    strSQL_prime += "     oya.meisai_id "
                    strSQL_prime += "    ,oya.kanri_no "
                    strSQL_prime += "    ,oya.riyo_kbn "
                    strSQL_prime += "    ,oya.syohin_kbn "
                    strSQL_prime += "    ,oya.riyo_dt "
                    strSQL_prime += "    ,oya.bunkatu_no "
                    strSQL_prime += "    ,oya.syohin_code "
                    strSQL_prime += "    ,oya.syohin_name "
                    strSQL_prime += "    ,oya.coupon_no "
                    strSQL_prime += "    ,oya.set_kbn "
                    strSQL_prime += "    ,oya.kazei_kbn "
                    strSQL_prime += "    ,oya.adult_kbn "
                    strSQL_prime += "    ,oya.serviceryo_kbn "
                    strSQL_prime += "    ,oya.nyutozei_kbn "
                    strSQL_prime += "    ,oya.syohizei_kbn "
                    strSQL_prime += "    ,oya.komi_code "
                    strSQL_prime += "    ,oya.serviceryo_komi_kbn "
                    strSQL_prime += "    ,oya.nyutozei_komi_kbn "
                    strSQL_prime += "    ,oya.syohizei_komi_kbn "
                    strSQL_prime += "    ,oya.tokusyozei_komi_kbn "
                    strSQL_prime += "    ,oya.suryo "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.tanka,0) - coalesce(ko.tanka,0) else oya.tanka end as tanka "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.kingaku,0) - coalesce(ko.kingaku,0) else oya.kingaku end as kingaku "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.rakingaku,0) - coalesce(ko.rakingaku,0) else oya.rakingaku end as rakingaku "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.serviceryo,0) - coalesce(ko.serviceryo,0) else oya.serviceryo end as serviceryo "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.nyutoryo,0) - coalesce(ko.nyutoryo,0) else oya.nyutoryo end as nyutoryo "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.nyutozei,0) - coalesce(ko.nyutozei,0) else oya.nyutozei end as nyutozei "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.syohizei,0) - coalesce(ko.syohizei,0) else oya.syohizei end as syohizei "
                    strSQL_prime += "    ,oya.tokusyozei "
                    strSQL_prime += "    ,oya.tokusyozei_hyojun "
                    strSQL_prime += "    ,oya.kingaku_sykuhaku "
                    strSQL_prime += "    ,oya.serviceryo_syuku "
                    strSQL_prime += "    ,oya.nyutoryo_syuku "
                    strSQL_prime += "    ,oya.nyutozei_syuku "
                    strSQL_prime += "    ,oya.syohizei_syuku "
                    strSQL_prime += "    ,oya.tokusyozei_syuku "
                    strSQL_prime += "    ,oya.tokusyozei_hyojun_syuku "
                    strSQL_prime += "    ,oya.nitiji_flg "
                    strSQL_prime += "    ,oya.siire_tanka "
                    strSQL_prime += "    ,oya.heya_no "
                    strSQL_prime += "    ,oya.konrei_percentage1 "
                    strSQL_prime += "    ,oya.konrei_ninzu1 "
                    strSQL_prime += "    ,oya.konrei_suryo1 "
                    strSQL_prime += "    ,oya.konrei_kingaku1 "
                    strSQL_prime += "    ,oya.konrei_biko1 "
                    strSQL_prime += "    ,oya.konrei_percentage2 "
                    strSQL_prime += "    ,oya.konrei_ninzu2 "
                    strSQL_prime += "    ,oya.konrei_suryo2 "
                    strSQL_prime += "    ,oya.konrei_kingaku2 "
                    strSQL_prime += "    ,oya.konrei_biko2 "
                    strSQL_prime += "    ,oya.tesuryo_percent "
                    strSQL_prime += "    ,oya.syohizei_ritu "
                    strSQL_prime += "    ,oya.uketuke_dt "
                    strSQL_prime += "    ,oya.keijo_dt "
                    strSQL_prime += "    ,oya.akakuro_flg "
                    strSQL_prime += "    ,oya.sex_ad_ch_kbn "
                    strSQL_prime += "    ,oya.ryori_rank "
                    strSQL_prime += "    ,oya.waribiki_ritu "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.waribiki_tanka,0) - coalesce(ko.waribiki_tanka,0) else oya.waribiki_tanka end as waribiki_tanka "
                    strSQL_prime += "    ,case when oya.rnum = 1 then coalesce(oya.waribiki_kingaku,0) - coalesce(ko.waribiki_kingaku,0) else oya.waribiki_kingaku end as waribiki_kingaku "
                    strSQL_prime += "    ,oya.ryosyu_index "
                    'パック追加項目
                    strSQL_prime += "    ,oya.pack_code "
                    strSQL_prime += "    ,oya.set_code "
                    strSQL_prime += "    ,oya.riyo_kbn_meisai "
                    strSQL_prime += "    ,oya.seikyu_kbn "
                    strSQL_prime += "    ,oya.seikyu_code "
                    'パック追加項目　END
                    strSQL_prime += "   from "

                    'パックの親のみ
                    strSQL_prime += "     (select tym.*, "
                    ' rnum restarts for each management number and pack code. As in the
                    ' reservation view there is no ORDER BY, so when several parents share one
                    ' code, which one takes the subtraction depends on read order.
                    strSQL_prime += "        row_number() over(partition by kanri_no, pack_code) as rnum "
                    strSQL_prime += "      from trn_ryosyu_meisai tym "
                    strSQL_prime += "      where coalesce(tym.pack_code,999) < 100 "
                    strSQL_prime += "     ) oya "
                    ''パックの子供で集計
                    strSQL_prime += "     left outer join "
                    strSQL_prime += "       (select "
                    strSQL_prime += "          tym.kanri_no "
                    strSQL_prime += "         ,tym.pack_code "
                    strSQL_prime += "         ,sum(tym.tanka) as tanka "
                    strSQL_prime += "         ,sum(tym.kingaku) as kingaku "
                    strSQL_prime += "         ,sum(tym.rakingaku) as rakingaku "
                    strSQL_prime += "         ,sum(tym.serviceryo) as serviceryo "
                    strSQL_prime += "         ,sum(tym.nyutoryo) as nyutoryo "
                    strSQL_prime += "         ,sum(tym.nyutozei) as nyutozei "
                    strSQL_prime += "         ,sum(tym.syohizei) as syohizei "
                    strSQL_prime += "         ,sum(tym.waribiki_tanka) as waribiki_tanka "
                    strSQL_prime += "         ,sum(tym.waribiki_kingaku) as waribiki_kingaku "
                    strSQL_prime += "        from trn_ryosyu_meisai tym "
                    ' Child rows are those coded above 100 other than 999. A row coded exactly 100
                    ' matches neither part and is left out, as in the reservation view.
                    strSQL_prime += "        where coalesce(tym.pack_code,999) > 100 "
                    strSQL_prime += "        and coalesce(tym.pack_code,999) <> 999 "
                    strSQL_prime += "        group by tym.kanri_no, tym.pack_code "
                    strSQL_prime += "       ) ko "
                    ' Example: a management number has a parent coded 3 with kingaku 12000 and one
                    ' child coded 103 with kingaku 2000. The parent shows 10000 and the child row
                    ' below shows 2000, so the total stays 12000.
                    strSQL_prime += "       on (oya.kanri_no = ko.kanri_no and oya.pack_code + 100 = ko.pack_code) "
                    ''==========
                    strSQL_prime += "   union all "
                    ''パック以外のデータ全て
                    strSQL_prime += "   select "
                    strSQL_prime += "     tym.meisai_id "
                    strSQL_prime += "    ,tym.kanri_no "
                    strSQL_prime += "    ,tym.riyo_kbn "
                    strSQL_prime += "    ,tym.syohin_kbn "
                    strSQL_prime += "    ,tym.riyo_dt "
                    strSQL_prime += "    ,tym.bunkatu_no "
                    strSQL_prime += "    ,tym.syohin_code "
                    strSQL_prime += "    ,tym.syohin_name "
                    strSQL_prime += "    ,tym.coupon_no "
                    strSQL_prime += "    ,tym.set_kbn "
                    strSQL_prime += "    ,tym.kazei_kbn "
                    strSQL_prime += "    ,tym.adult_kbn "
                    strSQL_prime += "    ,tym.serviceryo_kbn "
                    strSQL_prime += "    ,tym.nyutozei_kbn "
                    strSQL_prime += "    ,tym.syohizei_kbn "
                    strSQL_prime += "    ,tym.komi_code "
                    strSQL_prime += "    ,tym.serviceryo_komi_kbn "
                    strSQL_prime += "    ,tym.nyutozei_komi_kbn "
                    strSQL_prime += "    ,tym.syohizei_komi_kbn "
                    strSQL_prime += "    ,tym.tokusyozei_komi_kbn "
                    strSQL_prime += "    ,tym.suryo "
                    strSQL_prime += "    ,tym.tanka "
                    strSQL_prime += "    ,tym.kingaku "
                    strSQL_prime += "    ,tym.rakingaku "
                    strSQL_prime += "    ,tym.serviceryo "
                    strSQL_prime += "    ,tym.nyutoryo "
                    strSQL_prime += "    ,tym.nyutozei "
                    strSQL_prime += "    ,tym.syohizei "
                    strSQL_prime += "    ,tym.tokusyozei "
                    strSQL_prime += "    ,tym.tokusyozei_hyojun "
                    strSQL_prime += "    ,tym.kingaku_sykuhaku "
                    strSQL_prime += "    ,tym.serviceryo_syuku "
                    strSQL_prime += "    ,tym.nyutoryo_syuku "
                    strSQL_prime += "    ,tym.nyutozei_syuku "
                    strSQL_prime += "    ,tym.syohizei_syuku "
                    strSQL_prime += "    ,tym.tokusyozei_syuku "
                    strSQL_prime += "    ,tym.tokusyozei_hyojun_syuku "
                    strSQL_prime += "    ,tym.nitiji_flg "
                    strSQL_prime += "    ,tym.siire_tanka "
                    strSQL_prime += "    ,tym.heya_no "
                    strSQL_prime += "    ,tym.konrei_percentage1 "
                    strSQL_prime += "    ,tym.konrei_ninzu1 "
                    strSQL_prime += "    ,tym.konrei_suryo1 "
                    strSQL_prime += "    ,tym.konrei_kingaku1 "
                    strSQL_prime += "    ,tym.konrei_biko1 "
                    strSQL_prime += "    ,tym.konrei_percentage2 "
                    strSQL_prime += "    ,tym.konrei_ninzu2 "
                    strSQL_prime += "    ,tym.konrei_suryo2 "
                    strSQL_prime += "    ,tym.konrei_kingaku2 "
                    strSQL_prime += "    ,tym.konrei_biko2 "
                    strSQL_prime += "    ,tym.tesuryo_percent "
                    strSQL_prime += "    ,tym.syohizei_ritu "
                    strSQL_prime += "    ,tym.uketuke_dt "
                    strSQL_prime += "    ,tym.keijo_dt "
                    strSQL_prime += "    ,tym.akakuro_flg "
                    strSQL_prime += "    ,tym.sex_ad_ch_kbn "
                    strSQL_prime += "    ,tym.ryori_rank "
                    strSQL_prime += "    ,tym.waribiki_ritu "
                    strSQL_prime += "    ,tym.waribiki_tanka "
                    strSQL_prime += "    ,tym.waribiki_kingaku "
                    strSQL_prime += "    ,tym.ryosyu_index "
                    'パック追加項目
                    strSQL_prime += "    ,tym.pack_code "
                    strSQL_prime += "    ,tym.set_code "
                    strSQL_prime += "    ,tym.riyo_kbn_meisai "
                    strSQL_prime += "    ,tym.seikyu_kbn "
                    strSQL_prime += "    ,tym.seikyu_code "
                    'パック追加項目　END
                    strSQL_prime += "   from trn_ryosyu_meisai tym "
                    ' Pass-through part, including the children that were subtracted from their
                    ' parents above.
                    strSQL_prime += "   where coalesce(tym.pack_code,999) > 100 "

                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Builds a receipt detail view in two periods. On and after the cutoff date, each
                ' day's riyo_kbn 2, seikyu_kbn 1 totals are subtracted from one base row of that
                ' day. Before the cutoff, seikyu_kbn 1 rows appear once as stored and once
                ' negated.
                Case "TUKI_RYOSYU_MEISAI"
                    '**再仮受ありの領収明細VIEWの作成
                    strSQL_prime = "  CREATE OR REPLACE VIEW tuki_ryosyu_meisai AS    "
                    ' The first part returns every detail row on or after the cutoff. The money
                    ' columns of one base row per management number and date are reduced by that
                    ' day's qualifying totals.
                    strSQL_prime += "    SELECT mei.meisai_id,   "
                    strSQL_prime += "       mei.kanri_no,   "
                    strSQL_prime += "       mei.riyo_kbn,   "
                    strSQL_prime += "       mei.syohin_kbn,   "
                    strSQL_prime += "       mei.riyo_dt,   "
                    strSQL_prime += "       mei.bunkatu_no,   "
                    strSQL_prime += "       mei.syohin_code,   "
                    strSQL_prime += "       mei.syohin_name,   "
                    strSQL_prime += "       mei.coupon_no,   "
                    strSQL_prime += "       mei.set_kbn,   "
                    strSQL_prime += "       mei.kazei_kbn,   "
                    strSQL_prime += "       mei.adult_kbn,   "
                    strSQL_prime += "       mei.serviceryo_kbn,   "
                    strSQL_prime += "       mei.nyutozei_kbn,   "
                    strSQL_prime += "       mei.syohizei_kbn,   "
                    strSQL_prime += "       mei.komi_code,   "
                    strSQL_prime += "       mei.serviceryo_komi_kbn,   "
                    strSQL_prime += "       mei.nyutozei_komi_kbn,   "
                    strSQL_prime += "       mei.syohizei_komi_kbn,   "
                    strSQL_prime += "       mei.tokusyozei_komi_kbn,   "
                    strSQL_prime += "       mei.suryo,   "
                    ' Only the row whose meisai_id equals tuki.meisai_id, the smallest riyo_kbn 1
                    ' id for that management number and date, is reduced. Every other row keeps
                    ' its stored values, including the qualifying rows whose amounts were
                    ' totalled. Example: a base kingaku of 15000 with qualifying rows of 2000 and
                    ' 1000 gives 12000 here. The two rows still show 2000 and 1000, so the day
                    ' still totals 15000.
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.tanka - coalesce(tuki.tanka,0) else mei.tanka end as tanka ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.kingaku - coalesce(tuki.kingaku,0) else mei.kingaku end as kingaku ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.rakingaku - coalesce(tuki.rakingaku,0) else mei.rakingaku end as rakingaku ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.serviceryo - coalesce(tuki.serviceryo,0) else mei.serviceryo end as serviceryo ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.nyutoryo - coalesce(tuki.nyutoryo,0) else mei.nyutoryo end as nyutoryo ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.nyutozei - coalesce(tuki.nyutozei,0) else mei.nyutozei end as nyutozei ,   "
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.syohizei - coalesce(tuki.syohizei,0) else mei.syohizei end as syohizei ,   "
                    ' Unlike the package views, tokusyozei is adjusted here too; the hyojun and
                    ' *_syuku columns that follow are not. The stored mei value is not wrapped in
                    ' coalesce, so a null stored amount stays null after the subtraction.
                    strSQL_prime += "       case when mei.meisai_id = tuki.meisai_id then mei.tokusyozei - coalesce(tuki.tokusyozei,0) else mei.tokusyozei end as tokusyozei ,   "
                    strSQL_prime += "       mei.tokusyozei_hyojun ,   "
                    strSQL_prime += "       mei.kingaku_sykuhaku ,   "
                    strSQL_prime += "       mei.serviceryo_syuku ,   "
                    strSQL_prime += "       mei.nyutoryo_syuku ,   "
                    strSQL_prime += "       mei.nyutozei_syuku ,   "
                    strSQL_prime += "       mei.syohizei_syuku ,   "
                    strSQL_prime += "       mei.tokusyozei_syuku ,   "
                    strSQL_prime += "       mei.tokusyozei_hyojun_syuku ,   "
                    strSQL_prime += "       mei.nitiji_flg,   "
                    strSQL_prime += "       mei.siire_tanka,   "
                    strSQL_prime += "       mei.heya_no,   "
                    strSQL_prime += "       mei.konrei_percentage1,   "
                    strSQL_prime += "       mei.konrei_ninzu1,   "
                    strSQL_prime += "       mei.konrei_suryo1,   "
                    strSQL_prime += "       mei.konrei_kingaku1,   "
                    strSQL_prime += "       mei.konrei_biko1,   "
                    strSQL_prime += "       mei.konrei_percentage2,   "
                    strSQL_prime += "       mei.konrei_ninzu2,   "
                    strSQL_prime += "       mei.konrei_suryo2,   "
                    strSQL_prime += "       mei.konrei_kingaku2,   "
                    strSQL_prime += "       mei.konrei_biko2,   "
                    strSQL_prime += "       mei.tesuryo_percent,   "
                    strSQL_prime += "       mei.syohizei_ritu,   "
                    strSQL_prime += "       mei.uketuke_dt,   "
                    strSQL_prime += "       mei.keijo_dt,   "
                    strSQL_prime += "       mei.akakuro_flg,   "
                    strSQL_prime += "       mei.sex_ad_ch_kbn,   "
                    strSQL_prime += "       mei.ryori_rank,   "
                    strSQL_prime += "       mei.waribiki_ritu,   "
                    strSQL_prime += "       mei.waribiki_tanka,   "
                    strSQL_prime += "       mei.waribiki_kingaku,   "
                    strSQL_prime += "       mei.ryosyu_index,   "
                    'パック追加項目
                    strSQL_prime += "       mei.pack_code,   "
                    strSQL_prime += "       mei.set_code,   "
                    strSQL_prime += "       mei.riyo_kbn_meisai,   "
                    strSQL_prime += "       mei.seikyu_kbn,   "
                    strSQL_prime += "       mei.seikyu_code   "
                    'パック追加項目　END
                    strSQL_prime += "      FROM trn_ryosyu_meisai mei   "
                    strSQL_prime += "  left outer join  "
                    ' The tuki subquery has one row per management number and date. tuk sums the
                    ' qualifying rows and bas supplies the base id. The outer grouping sees one
                    ' tuk row and at most one bas row per key, so it passes the sums through
                    ' unchanged.
                    strSQL_prime += "  (select  "
                    strSQL_prime += "    tuk.kanri_no  "
                    strSQL_prime += "   ,tuk.riyo_dt  "
                    strSQL_prime += "   ,bas.meisai_id  "
                    strSQL_prime += "   ,sum(tanka)  as tanka  "
                    strSQL_prime += "   ,sum(kingaku)  as kingaku  "
                    strSQL_prime += "   ,sum(rakingaku)  as rakingaku  "
                    strSQL_prime += "   ,sum(serviceryo)  as serviceryo  "
                    strSQL_prime += "   ,sum(nyutoryo)  as nyutoryo  "
                    strSQL_prime += "   ,sum(nyutozei)  as nyutozei  "
                    strSQL_prime += "   ,sum(syohizei)  as syohizei  "
                    strSQL_prime += "   ,sum(tokusyozei)  as tokusyozei  "
                    strSQL_prime += "  from (  "
                    strSQL_prime += "     select  "
                    strSQL_prime += "       kanri_no  "
                    strSQL_prime += "      ,riyo_dt  "
                    strSQL_prime += "      ,sum(tanka)  as tanka  "
                    strSQL_prime += "      ,sum(kingaku)  as kingaku  "
                    strSQL_prime += "      ,sum(rakingaku)  as rakingaku  "
                    strSQL_prime += "      ,sum(serviceryo)  as serviceryo  "
                    strSQL_prime += "      ,sum(nyutoryo)  as nyutoryo  "
                    strSQL_prime += "      ,sum(nyutozei)  as nyutozei  "
                    strSQL_prime += "      ,sum(syohizei)  as syohizei  "
                    strSQL_prime += "      ,sum(tokusyozei)  as tokusyozei  "
                    strSQL_prime += "     FROM trn_ryosyu_meisai  "
                    ' Qualifying rows for the subtraction have seikyu_kbn 1 (null counted as 0)
                    ' and riyo_kbn 2.
                    strSQL_prime += "     where coalesce(seikyu_kbn,0) = 1 and riyo_kbn = 2  "
                    strSQL_prime += "      group by  "
                    strSQL_prime += "        kanri_no  "
                    strSQL_prime += "       ,riyo_dt) tuk  "
                    strSQL_prime += "  left outer join  "
                    ' bas picks the smallest meisai_id among riyo_kbn 1 rows per management number
                    ' and date; that row carries the subtraction. When a day has qualifying rows
                    ' but no riyo_kbn 1 row, bas gives null.
                    strSQL_prime += "   (select kanri_no,riyo_dt,min(meisai_id) as meisai_id from trn_ryosyu_meisai where riyo_kbn = 1 group by kanri_no,riyo_dt) bas  "
                    strSQL_prime += "    on (bas.kanri_no = tuk.kanri_no and bas.riyo_dt = tuk.riyo_dt)  "
                    strSQL_prime += "  group by   "
                    strSQL_prime += "    tuk.kanri_no  "
                    strSQL_prime += "   ,tuk.riyo_dt  "
                    strSQL_prime += "   ,bas.meisai_id  "
                    strSQL_prime += "  ) tuki  "
                    strSQL_prime += "  	  on (mei.kanri_no = tuki.kanri_no and mei.riyo_dt = tuki.riyo_dt)  "
                    ' A day with qualifying rows but no base row is excluded entirely, because
                    ' tuki exists while tuki.meisai_id is null, so none of that day's detail rows
                    ' appear. Days without qualifying rows pass the first test. The date test
                    ' confines this part to the cutoff and later.
                    strSQL_prime += "  where mei.riyo_dt >= cast('2017/12/01' as date) and  (tuki.kanri_no is Null or (tuki.kanri_no is not Null and tuki.meisai_id is not Null)) "

                    '２０１７年１２月から再仮受を行わなくした
                    strSQL_prime += " UNION ALL "
                    ' Second part: rows dated before the cutoff are copied unchanged, including
                    ' rows with seikyu_kbn 1, which the third part then offsets.
                    strSQL_prime += "  SELECT mei.meisai_id, "
                    strSQL_prime += "     mei.kanri_no, "
                    strSQL_prime += "     mei.riyo_kbn, "
                    strSQL_prime += "     mei.syohin_kbn, "
                    strSQL_prime += "     mei.riyo_dt, "
                    strSQL_prime += "     mei.bunkatu_no, "
                    strSQL_prime += "     mei.syohin_code, "
                    strSQL_prime += "     mei.syohin_name, "
                    strSQL_prime += "     mei.coupon_no, "
                    strSQL_prime += "     mei.set_kbn, "
                    strSQL_prime += "     mei.kazei_kbn, "
                    strSQL_prime += "     mei.adult_kbn, "
                    strSQL_prime += "     mei.serviceryo_kbn, "
                    strSQL_prime += "     mei.nyutozei_kbn, "
                    strSQL_prime += "     mei.syohizei_kbn, "
                    strSQL_prime += "     mei.komi_code, "
                    strSQL_prime += "     mei.serviceryo_komi_kbn, "
                    strSQL_prime += "     mei.nyutozei_komi_kbn, "
                    strSQL_prime += "     mei.syohizei_komi_kbn, "
                    strSQL_prime += "     mei.tokusyozei_komi_kbn, "
                    strSQL_prime += "     mei.suryo, "
                    strSQL_prime += "     mei.tanka, "
                    strSQL_prime += "     mei.kingaku, "
                    strSQL_prime += "     mei.rakingaku, "
                    strSQL_prime += "     mei.serviceryo, "
                    strSQL_prime += "     mei.nyutoryo, "
                    strSQL_prime += "     mei.nyutozei, "
                    strSQL_prime += "     mei.syohizei, "
                    strSQL_prime += "     mei.tokusyozei, "
                    strSQL_prime += "     mei.tokusyozei_hyojun, "
                    strSQL_prime += "     mei.kingaku_sykuhaku, "
                    strSQL_prime += "     mei.serviceryo_syuku, "
                    strSQL_prime += "     mei.nyutoryo_syuku, "
                    strSQL_prime += "     mei.nyutozei_syuku, "
                    strSQL_prime += "     mei.syohizei_syuku, "
                    strSQL_prime += "     mei.tokusyozei_syuku, "
                    strSQL_prime += "     mei.tokusyozei_hyojun_syuku, "
                    strSQL_prime += "     mei.nitiji_flg, "
                    strSQL_prime += "     mei.siire_tanka, "
                    strSQL_prime += "     mei.heya_no, "
                    strSQL_prime += "     mei.konrei_percentage1, "
                    strSQL_prime += "     mei.konrei_ninzu1, "
                    strSQL_prime += "     mei.konrei_suryo1, "
                    strSQL_prime += "     mei.konrei_kingaku1, "
                    strSQL_prime += "     mei.konrei_biko1, "
                    strSQL_prime += "     mei.konrei_percentage2, "
                    strSQL_prime += "     mei.konrei_ninzu2, "
                    strSQL_prime += "     mei.konrei_suryo2, "
                    strSQL_prime += "     mei.konrei_kingaku2, "
                    strSQL_prime += "     mei.konrei_biko2, "
                    strSQL_prime += "     mei.tesuryo_percent, "
                    strSQL_prime += "     mei.syohizei_ritu, "
                    strSQL_prime += "     mei.uketuke_dt, "
                    strSQL_prime += "     mei.keijo_dt, "
                    strSQL_prime += "     mei.akakuro_flg, "
                    strSQL_prime += "     mei.sex_ad_ch_kbn, "
                    strSQL_prime += "     mei.ryori_rank, "
                    strSQL_prime += "     mei.waribiki_ritu, "
                    strSQL_prime += "     mei.waribiki_tanka, "
                    strSQL_prime += "     mei.waribiki_kingaku, "
                    strSQL_prime += "     mei.ryosyu_index, "
                    strSQL_prime += "     mei.pack_code, "
                    strSQL_prime += "     mei.set_code, "
                    strSQL_prime += "     mei.riyo_kbn_meisai, "
                    strSQL_prime += "     mei.seikyu_kbn, "
                    strSQL_prime += "     mei.seikyu_code "
                    strSQL_prime += "    FROM trn_ryosyu_meisai mei "
                    strSQL_prime += "   WHERE mei.riyo_dt < cast('2017/12/01' as date) "
                    strSQL_prime += " UNION ALL "
                    strSQL_prime += "  SELECT mei.meisai_id, "
                    strSQL_prime += "     mei.kanri_no, "
                    ' Third part: each earlier row with seikyu_kbn 1 (null counted as 0) is
                    ' repeated with riyo_kbn 1, syohin_kbn 1 and product code 11. It keeps its
                    ' original meisai_id, so meisai_id is not unique in this view.
                    strSQL_prime += "     1 AS riyo_kbn, "
                    strSQL_prime += "     1 AS syohin_kbn, "
                    strSQL_prime += "     mei.riyo_dt, "
                    strSQL_prime += "     mei.bunkatu_no, "
                    strSQL_prime += "     11 AS syohin_code, "
                    strSQL_prime += "     mei.syohin_name, "
                    strSQL_prime += "     mei.coupon_no, "
                    strSQL_prime += "     mei.set_kbn, "
                    strSQL_prime += "     mei.kazei_kbn, "
                    strSQL_prime += "     mei.adult_kbn, "
                    strSQL_prime += "     mei.serviceryo_kbn, "
                    strSQL_prime += "     mei.nyutozei_kbn, "
                    strSQL_prime += "     mei.syohizei_kbn, "
                    strSQL_prime += "     mei.komi_code, "
                    strSQL_prime += "     mei.serviceryo_komi_kbn, "
                    strSQL_prime += "     mei.nyutozei_komi_kbn, "
                    strSQL_prime += "     mei.syohizei_komi_kbn, "
                    strSQL_prime += "     mei.tokusyozei_komi_kbn, "
                    ' suryo is 0 on the offset row, so quantity totals are not changed by it.
                    strSQL_prime += "     0 AS suryo, "
                    ' '-1'::integer::numeric is the numeric value -1, and multiplying by it
                    ' negates each money column. Example: a stored kingaku of 3000 appears as 3000
                    ' in the second part and as -3000 here. The pair nets to 0, with the negative
                    ' half reported under the other riyo_kbn, syohin_kbn and product code.
                    strSQL_prime += "     mei.tanka * '-1'::integer::numeric AS tanka, "
                    strSQL_prime += "     mei.kingaku * '-1'::integer::numeric AS kingaku, "
                    strSQL_prime += "     mei.rakingaku * '-1'::integer::numeric AS rakingaku, "
                    strSQL_prime += "     mei.serviceryo * '-1'::integer::numeric AS serviceryo, "
                    strSQL_prime += "     mei.nyutoryo * '-1'::integer::numeric AS nyutoryo, "
                    strSQL_prime += "     mei.nyutozei * '-1'::integer::numeric AS nyutozei, "
                    strSQL_prime += "     mei.syohizei * '-1'::integer::numeric AS syohizei, "
                    strSQL_prime += "     mei.tokusyozei * '-1'::integer::numeric AS tokusyozei, "
                    strSQL_prime += "     mei.tokusyozei_hyojun, "
                    strSQL_prime += "     mei.kingaku_sykuhaku, "
                    strSQL_prime += "     mei.serviceryo_syuku, "
                    strSQL_prime += "     mei.nyutoryo_syuku, "
                    strSQL_prime += "     mei.nyutozei_syuku, "
                    strSQL_prime += "     mei.syohizei_syuku, "
                    strSQL_prime += "     mei.tokusyozei_syuku, "
                    strSQL_prime += "     mei.tokusyozei_hyojun_syuku, "
                    strSQL_prime += "     mei.nitiji_flg, "
                    strSQL_prime += "     mei.siire_tanka, "
                    strSQL_prime += "     mei.heya_no, "
                    strSQL_prime += "     mei.konrei_percentage1, "
                    strSQL_prime += "     mei.konrei_ninzu1, "
                    strSQL_prime += "     mei.konrei_suryo1, "
                    strSQL_prime += "     mei.konrei_kingaku1, "
                    strSQL_prime += "     mei.konrei_biko1, "
                    strSQL_prime += "     mei.konrei_percentage2, "
                    strSQL_prime += "     mei.konrei_ninzu2, "
                    strSQL_prime += "     mei.konrei_suryo2, "
                    strSQL_prime += "     mei.konrei_kingaku2, "
                    strSQL_prime += "     mei.konrei_biko2, "
                    strSQL_prime += "     mei.tesuryo_percent, "
                    strSQL_prime += "     mei.syohizei_ritu, "
                    strSQL_prime += "     mei.uketuke_dt, "
                    strSQL_prime += "     mei.keijo_dt, "
                    strSQL_prime += "     mei.akakuro_flg, "
                    strSQL_prime += "     mei.sex_ad_ch_kbn, "
                    strSQL_prime += "     mei.ryori_rank, "
                    strSQL_prime += "     mei.waribiki_ritu, "
                    strSQL_prime += "     mei.waribiki_tanka, "
                    strSQL_prime += "     mei.waribiki_kingaku, "
                    strSQL_prime += "     mei.ryosyu_index, "
                    strSQL_prime += "     mei.pack_code, "
                    strSQL_prime += "     mei.set_code, "
                    strSQL_prime += "     mei.riyo_kbn_meisai, "
                    strSQL_prime += "     mei.seikyu_kbn, "
                    strSQL_prime += "     mei.seikyu_code "
                    strSQL_prime += "    FROM trn_ryosyu_meisai mei "
                    ' Unlike the first part, this filter does not test riyo_kbn, so any earlier
                    ' row with seikyu_kbn 1 is offset whatever its riyo_kbn.
                    strSQL_prime += "   WHERE mei.riyo_dt < cast('2017/12/01' as date) and COALESCE(mei.seikyu_kbn, 0::numeric) = 1 "

                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Reservation-side counterpart of the first part of TUKI_RYOSYU_MEISAI. It applies
                ' the same subtraction keyed by yoyaku_no and riyo_dt to every date, with no
                ' cutoff test and no offset parts.
                Case "TUKI_YOYAKU_MEISAI"
                    '**再仮受ありの予約明細VIEWの作成
                    strSQL_prime = " CREATE OR REPLACE VIEW tuki_yoyaku_meisai AS   "
                    strSQL_prime += "   SELECT mei.meisai_id,  "
                    strSQL_prime += "      mei.yoyaku_no,  "
                    strSQL_prime += "      mei.riyo_kbn,  "
                    strSQL_prime += "      mei.syohin_kbn,  "
                    strSQL_prime += "      mei.riyo_dt,  "
                    strSQL_prime += "      mei.bunkatu_no,  "
                    strSQL_prime += "      mei.syohin_code,  "
                    strSQL_prime += "      mei.syohin_name,  "
                    strSQL_prime += "      mei.coupon_no,  "
                    strSQL_prime += "      mei.set_kbn,  "
                    strSQL_prime += "      mei.kazei_kbn,  "
                    strSQL_prime += "      mei.adult_kbn,  "
                    strSQL_prime += "      mei.serviceryo_kbn,  "
                    strSQL_prime += "      mei.nyutozei_kbn,  "
                    strSQL_prime += "      mei.syohizei_kbn,  "
                    strSQL_prime += "      mei.komi_code,  "
                    strSQL_prime += "      mei.serviceryo_komi_kbn,  "
                    strSQL_prime += "      mei.nyutozei_komi_kbn,  "
                    strSQL_prime += "      mei.syohizei_komi_kbn,  "
                    strSQL_prime += "      mei.tokusyozei_komi_kbn,  "
                    strSQL_prime += "      mei.suryo,  "
                    ' As on the receipt side, only the smallest riyo_kbn 1 detail of the
                    ' reservation and date takes the reduction. The riyo_kbn 2, seikyu_kbn 1 rows
                    ' themselves keep their stored amounts.
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.tanka - coalesce(tuki.tanka,0) else mei.tanka end as tanka ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.kingaku - coalesce(tuki.kingaku,0) else mei.kingaku end as kingaku ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.rakingaku - coalesce(tuki.rakingaku,0) else mei.rakingaku end as rakingaku ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.serviceryo - coalesce(tuki.serviceryo,0) else mei.serviceryo end as serviceryo ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.nyutoryo - coalesce(tuki.nyutoryo,0) else mei.nyutoryo end as nyutoryo ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.nyutozei - coalesce(tuki.nyutozei,0) else mei.nyutozei end as nyutozei ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.syohizei - coalesce(tuki.syohizei,0) else mei.syohizei end as syohizei ,  "
                    strSQL_prime += "      case when mei.meisai_id = tuki.meisai_id then mei.tokusyozei - coalesce(tuki.tokusyozei,0) else mei.tokusyozei end as tokusyozei ,  "
                    strSQL_prime += "      mei.tokusyozei_hyojun,  "
                    strSQL_prime += "      mei.kingaku_sykuhaku,  "
                    strSQL_prime += "      mei.serviceryo_syuku,  "
                    strSQL_prime += "      mei.nyutoryo_syuku,  "
                    strSQL_prime += "      mei.nyutozei_syuku,  "
                    strSQL_prime += "      mei.syohizei_syuku,  "
                    strSQL_prime += "      mei.tokusyozei_syuku,  "
                    strSQL_prime += "      mei.tokusyozei_hyojun_syuku,  "
                    strSQL_prime += "      mei.nitiji_flg,  "
                    strSQL_prime += "      mei.siire_tanka,  "
                    strSQL_prime += "      mei.heya_no,  "
                    strSQL_prime += "      mei.sex_ad_ch_kbn,  "
                    strSQL_prime += "      mei.ninzu_hm,  "
                    strSQL_prime += "      mei.ninzu_m,  "
                    strSQL_prime += "      mei.ninzu_w,  "
                    strSQL_prime += "      mei.ryori_rank,  "
                    strSQL_prime += "      mei.gu_code,  "
                    strSQL_prime += "      mei.gu_kingaku,  "
                    strSQL_prime += "      mei.syohizei_ritu,  "
                    strSQL_prime += "      mei.uketuke_dt,  "
                    strSQL_prime += "      mei.tesuryo_percent,  "
                    strSQL_prime += "      mei.waribiki_ritu,  "
                    strSQL_prime += "      mei.waribiki_tanka,  "
                    strSQL_prime += "      mei.waribiki_kingaku,  "
                    'パック追加項目
                    strSQL_prime += "      mei.pack_code,  "
                    strSQL_prime += "      mei.set_code,  "
                    strSQL_prime += "      mei.riyo_kbn_meisai,  "
                    strSQL_prime += "      mei.seikyu_kbn,  "
                    strSQL_prime += "      mei.seikyu_code  "
                    'パック追加項目　END
                    strSQL_prime += "     FROM trn_yoyaku_meisai mei  "
                    strSQL_prime += " left outer join "
                    strSQL_prime += " (select "
                    strSQL_prime += "   tuk.yoyaku_no "
                    strSQL_prime += "  ,tuk.riyo_dt "
                    strSQL_prime += "  ,bas.meisai_id "
                    strSQL_prime += "  ,sum(tanka)  as tanka "
                    strSQL_prime += "  ,sum(kingaku)  as kingaku "
                    strSQL_prime += "  ,sum(rakingaku)  as rakingaku "
                    strSQL_prime += "  ,sum(serviceryo)  as serviceryo "
                    strSQL_prime += "  ,sum(nyutoryo)  as nyutoryo "
                    strSQL_prime += "  ,sum(nyutozei)  as nyutozei "
                    strSQL_prime += "  ,sum(syohizei)  as syohizei "
                    strSQL_prime += "  ,sum(tokusyozei)  as tokusyozei "
                    strSQL_prime += " from ( "
                    strSQL_prime += "    select "
                    strSQL_prime += "      yoyaku_no "
                    strSQL_prime += "     ,riyo_dt "
                    strSQL_prime += "     ,sum(tanka)  as tanka "
                    strSQL_prime += "     ,sum(kingaku)  as kingaku "
                    strSQL_prime += "     ,sum(rakingaku)  as rakingaku "
                    strSQL_prime += "     ,sum(serviceryo)  as serviceryo "
                    strSQL_prime += "     ,sum(nyutoryo)  as nyutoryo "
                    strSQL_prime += "     ,sum(nyutozei)  as nyutozei "
                    strSQL_prime += "     ,sum(syohizei)  as syohizei "
                    strSQL_prime += "     ,sum(tokusyozei)  as tokusyozei "
                    strSQL_prime += "    FROM trn_yoyaku_meisai "
                    ' Qualifying rows have seikyu_kbn 1 (null counted as 0) and riyo_kbn 2, and
                    ' are totalled per reservation and date.
                    strSQL_prime += "    where coalesce(seikyu_kbn,0) = 1 and riyo_kbn = 2 "
                    strSQL_prime += "     group by "
                    strSQL_prime += "       yoyaku_no "
                    strSQL_prime += "      ,riyo_dt) tuk "
                    strSQL_prime += " left outer join "
                    ' bas gives the base row id per reservation and date. It is null when that
                    ' date has no riyo_kbn 1 row.
                    strSQL_prime += "  (select yoyaku_no,riyo_dt,min(meisai_id) as meisai_id from trn_yoyaku_meisai where riyo_kbn = 1 group by yoyaku_no,riyo_dt) bas "
                    strSQL_prime += "   on (bas.yoyaku_no = tuk.yoyaku_no and bas.riyo_dt = tuk.riyo_dt) "
                    strSQL_prime += " group by  "
                    strSQL_prime += "   tuk.yoyaku_no "
                    strSQL_prime += "  ,tuk.riyo_dt "
                    strSQL_prime += "  ,bas.meisai_id "
                    strSQL_prime += " ) tuki "
                    strSQL_prime += " 	  on (mei.yoyaku_no = tuki.yoyaku_no and mei.riyo_dt = tuki.riyo_dt) "
                    ' A reservation date with qualifying rows but no riyo_kbn 1 row drops out of
                    ' the view entirely, because tuki is present while its meisai_id is null.
                    strSQL_prime += " where (tuki.yoyaku_no is Null or (tuki.yoyaku_no is not Null and tuki.meisai_id is not Null))"


                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' This and the next four branches rebuild views over mst_jugyoin under other
                ' master names. Each renames the code and name columns with the prefix of that
                ' view.
                Case "MST_EIGYO"

                    ' CREATE OR REPLACE VIEW cannot rename or remove an existing view's columns,
                    ' so the view is dropped first to let the column list differ from an older
                    ' definition. If the drop fails, for example because no such view exists, the
                    ' exception is swallowed and the CREATE still runs. If a table of that name
                    ' exists, the CREATE fails and the error reaches ERMS.
                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view " & siName)
                    Catch ex As Exception

                    End Try

                    strSQL_prime = ""
                    ' The view name is written here in lower case while the DROP uses siName. This
                    ' branch is reached only when siName is MST_EIGYO, and PostgreSQL folds
                    ' unquoted identifiers to lower case, so both statements name the same object.
                    strSQL_prime += " CREATE OR REPLACE VIEW mst_eigyo AS  "
                    ' jugyoin_code and jugyoin_name are exposed as eigyo_code and eigyo_name. The
                    ' other columns keep their names.
                    strSQL_prime += "  SELECT mst_jugyoin.jugyoin_code AS eigyo_code, "
                    strSQL_prime += "     mst_jugyoin.jugyoin_name AS eigyo_name, "
                    strSQL_prime += "     mst_jugyoin.ryakusyo, "
                    strSQL_prime += "     mst_jugyoin.busyo_code, "
                    strSQL_prime += "     mst_jugyoin.nodisp_flg, "
                    strSQL_prime += "     mst_jugyoin.sort_index "
                    strSQL_prime += "    FROM mst_jugyoin "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Same drop-then-create pattern as MST_EIGYO, with the columns exposed as
                ' kakari_code and kakari_name.
                Case "MST_KAKARI"

                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view " & siName)
                    Catch ex As Exception

                    End Try

                    strSQL_prime = ""
                    strSQL_prime += " CREATE OR REPLACE VIEW mst_kakari AS  "
                    strSQL_prime += "  SELECT mst_jugyoin.jugyoin_code AS kakari_code, "
                    strSQL_prime += "     mst_jugyoin.jugyoin_name AS kakari_name, "
                    strSQL_prime += "     mst_jugyoin.ryakusyo, "
                    strSQL_prime += "     mst_jugyoin.busyo_code, "
                    ' kakari_service_percent is the constant 0 for every row, so any calculation
                    ' that reads it through this view gets 0.
                    strSQL_prime += "     0 AS kakari_service_percent, "
                    strSQL_prime += "     mst_jugyoin.nodisp_flg, "
                    strSQL_prime += "     mst_jugyoin.sort_index "
                    strSQL_prime += "    FROM mst_jugyoin "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Same pattern, with the jugyoin code and name exposed as en_kakari_code and
                ' en_kakari_name.
                Case "MST_KAKARI_ENKAI"

                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view " & siName)
                    Catch ex As Exception

                    End Try

                    strSQL_prime = ""
                    strSQL_prime += " CREATE OR REPLACE VIEW mst_kakari_enkai AS  "
                    strSQL_prime += "  SELECT mst_jugyoin.jugyoin_code AS en_kakari_code, "
                    strSQL_prime += "     mst_jugyoin.jugyoin_name AS en_kakari_name, "
                    strSQL_prime += "     mst_jugyoin.ryakusyo, "
                    strSQL_prime += "     mst_jugyoin.busyo_code, "
                    strSQL_prime += "     mst_jugyoin.nodisp_flg, "
                    strSQL_prime += "     mst_jugyoin.sort_index "
                    strSQL_prime += "    FROM mst_jugyoin "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Same pattern, with the columns exposed as syain_code and syain_name.
                Case "MST_SYAIN"

                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view " & siName)
                    Catch ex As Exception

                    End Try

                    strSQL_prime = ""
                    strSQL_prime += " CREATE OR REPLACE VIEW mst_syain AS  "
                    strSQL_prime += "  SELECT mst_jugyoin.jugyoin_code AS syain_code, "
                    strSQL_prime += "     mst_jugyoin.jugyoin_name AS syain_name, "
                    strSQL_prime += "     mst_jugyoin.ryakusyo, "
                    strSQL_prime += "     mst_jugyoin.busyo_code, "
                    strSQL_prime += "     mst_jugyoin.nodisp_flg, "
                    strSQL_prime += "     mst_jugyoin.sort_index "
                    strSQL_prime += "    FROM mst_jugyoin "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Same pattern for mst_yoyaku_tanto, which adds two columns not present in the
                ' other jugyoin views.
                Case "MST_YOYAKU_TANTO"

                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view " & siName)
                    Catch ex As Exception

                    End Try

                    strSQL_prime = ""
                    strSQL_prime += " CREATE OR REPLACE VIEW mst_yoyaku_tanto AS  "
                    strSQL_prime += "  SELECT mst_jugyoin.jugyoin_code AS yo_tanto_code, "
                    strSQL_prime += "     mst_jugyoin.jugyoin_name AS yo_tanto_name, "
                    ' yo_tanto_pass is taken from mst_jugyoin.password, so the view returns
                    ' whatever that column holds.
                    strSQL_prime += "     mst_jugyoin.password AS yo_tanto_pass, "
                    ' kengen_flg is the constant 1 for every row.
                    strSQL_prime += "     1 AS kengen_flg, "
                    strSQL_prime += "     mst_jugyoin.ryakusyo, "
                    strSQL_prime += "     mst_jugyoin.busyo_code, "
                    strSQL_prime += "     mst_jugyoin.nodisp_flg, "
                    strSQL_prime += "     mst_jugyoin.sort_index "
                    strSQL_prime += "    FROM mst_jugyoin "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

                ' Unpivots the ten price-range counts of each plan group in VIW_RANK_PLANGROUP
                ' into one row per range. Each row gets that range's amount columns from
                ' mst_tl_rank.
                Case "VIW_TL_RANK"
                    'プランとのランク取得
                    Try
                        'Viewがある場合戻す
                        dbDEF.ExecuteNonQuery("drop view viw_tl_rank")
                    Catch ex As Exception

                    End Try
                    ' Depends on VIW_RANK_PLANGROUP. If that view does not exist, this statement
                    ' fails and the error goes to ERMS. Because the drop above already ran, no
                    ' viw_tl_rank remains after such a failure.
                    strSQL_prime = "create or replace view viw_tl_rank as "
                    strSQL_prime += " select  "
                    strSQL_prime += "   grp.plangroupcode  "
                    ' pricerangecount is compared with an empty string below, so it is text-like,
                    ' and here it is cast to integer as ninzu. A nonblank value that is not a
                    ' whole number makes queries on this view fail when the cast runs.
                    strSQL_prime += "  ,cast(grp.pricerangecount as integer) as ninzu  "
                    ' range is the position, 1 to 10, of the count the row came from. It is the
                    ' key used to find the matching mst_tl_rank row.
                    strSQL_prime += "  ,grp.range  "
                    ' grp.kbn is the source flag from VIW_RANK_PLANGROUP, 1 or 2 by source table.
                    ' It is not the mst_tl_rank kbn that the join compares with range.
                    strSQL_prime += "  ,grp.kbn  "

                    ' The 52 amount columns kingakua through kingakuaz are copied as they are.
                    ' When no mst_tl_rank row matches, all of them are null.
                    strSQL_prime += "  ,mtr.kingakua "
                    strSQL_prime += "  ,mtr.kingakub "
                    strSQL_prime += "  ,mtr.kingakuc "
                    strSQL_prime += "  ,mtr.kingakud "
                    strSQL_prime += "  ,mtr.kingakue "
                    strSQL_prime += "  ,mtr.kingakuf "
                    strSQL_prime += "  ,mtr.kingakug "
                    strSQL_prime += "  ,mtr.kingakuh "
                    strSQL_prime += "  ,mtr.kingakui "
                    strSQL_prime += "  ,mtr.kingakuj "
                    strSQL_prime += "  ,mtr.kingakuk "
                    strSQL_prime += "  ,mtr.kingakul "
                    strSQL_prime += "  ,mtr.kingakum "
                    strSQL_prime += "  ,mtr.kingakun "
                    strSQL_prime += "  ,mtr.kingakuo "
                    strSQL_prime += "  ,mtr.kingakup "
                    strSQL_prime += "  ,mtr.kingakuq "
                    strSQL_prime += "  ,mtr.kingakur "
                    strSQL_prime += "  ,mtr.kingakus "
                    strSQL_prime += "  ,mtr.kingakut "
                    strSQL_prime += "  ,mtr.kingakuu "
                    strSQL_prime += "  ,mtr.kingakuv "
                    strSQL_prime += "  ,mtr.kingakuw "
                    strSQL_prime += "  ,mtr.kingakux "
                    strSQL_prime += "  ,mtr.kingakuy "
                    strSQL_prime += "  ,mtr.kingakuz "
                    strSQL_prime += "  ,mtr.kingakuaa "
                    strSQL_prime += "  ,mtr.kingakuab "
                    strSQL_prime += "  ,mtr.kingakuac "
                    strSQL_prime += "  ,mtr.kingakuad "
                    strSQL_prime += "  ,mtr.kingakuae "
                    strSQL_prime += "  ,mtr.kingakuaf "
                    strSQL_prime += "  ,mtr.kingakuag "
                    strSQL_prime += "  ,mtr.kingakuah "
                    strSQL_prime += "  ,mtr.kingakuai "
                    strSQL_prime += "  ,mtr.kingakuaj "
                    strSQL_prime += "  ,mtr.kingakuak "
                    strSQL_prime += "  ,mtr.kingakual "
                    strSQL_prime += "  ,mtr.kingakuam "
                    strSQL_prime += "  ,mtr.kingakuan "
                    strSQL_prime += "  ,mtr.kingakuao "
                    strSQL_prime += "  ,mtr.kingakuap "
                    strSQL_prime += "  ,mtr.kingakuaq "
                    strSQL_prime += "  ,mtr.kingakuar "
                    strSQL_prime += "  ,mtr.kingakuas "
                    strSQL_prime += "  ,mtr.kingakuat "
                    strSQL_prime += "  ,mtr.kingakuau "
                    strSQL_prime += "  ,mtr.kingakuav "
                    strSQL_prime += "  ,mtr.kingakuaw "
                    strSQL_prime += "  ,mtr.kingakuax "
                    strSQL_prime += "  ,mtr.kingakuay "
                    strSQL_prime += "  ,mtr.kingakuaz "

                    strSQL_prime += "  from  "
                    ' Each of the ten selects reads the same view, takes one pricerangecount
                    ' column and tags it with its range number. Example: a plan group whose counts
                    ' 1 and 2 are 2 and 4, with the other eight blank, yields the rows (range 1,
                    ' ninzu 2) and (range 2, ninzu 4) after the filter below.
                    strSQL_prime += " (select plangroupcode ,pricerangecount1 as pricerangecount ,1 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount2 as pricerangecount ,2 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount3 as pricerangecount ,3 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount4 as pricerangecount ,4 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount5 as pricerangecount ,5 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount6 as pricerangecount ,6 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount7 as pricerangecount ,7 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount8 as pricerangecount ,8 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount9 as pricerangecount ,9 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " union all  "
                    strSQL_prime += " select plangroupcode ,pricerangecount10 as pricerangecount ,10 as range ,kbn from VIW_RANK_PLANGROUP  "
                    strSQL_prime += " ) grp  "
                    strSQL_prime += " left outer join mst_tl_rank mtr  "
                    ' The join uses plan group code and range only, not the source flag. A plan
                    ' group code present in both source tables therefore joins the same
                    ' mst_tl_rank rows for both.
                    strSQL_prime += "    on grp.plangroupcode = mtr.plangroupcode and grp.range = mtr.kbn  "
                    ' Rows whose count is an empty string are removed. A null count also fails the
                    ' <> test and is removed.
                    strSQL_prime += " where grp.pricerangecount <> ''  "
                    dbDEF.ExecuteNonQuery(strSQL_prime)

            End Select


        Catch ex As Exception

            ' Any exception from the selected branch, including a failed OpenDB or CREATE, is
            ' passed to ERMS with an empty second argument and True. Only the DROP VIEW attempts
            ' have their own Catch. The Finally then closes the connection.
            Call ERMS(ex, "", True)

        Finally

            '**DBクローズ
            dbDEF.CloseDB()

        End Try

    End Sub

End Module
