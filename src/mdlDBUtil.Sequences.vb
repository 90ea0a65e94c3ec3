' Rebuilds the database sequences that supply ID values so that each one resumes just past the
' data already stored in its table. updateSequence walks a fixed list of sequence, table and
' column triples, calling DropSeq and then CreateSeq for each. Some entries run only for certain
' gintUserID values, for certain gintKOKYAKU_SEQ settings, when gORDER is not -1 or when
' gblBUSINESS is set. CreateSeq reads the current maximum of the ID column (or the minimum, for a
' descending sequence) and issues a create sequence statement that starts one step beyond it. All
' three routines send their SQL through the shared module-level command gcmd. updateSequence calls
' openDB and closeDB itself only when GINT_STATE is 0; for any other value it uses the connection
' state already in place.
Imports Npgsql
Imports System.Data.SqlClient

Partial Module mdlDBUtil
#Region "宣言"

#End Region

#Region "シーケンス更新"
    '****************************************************************
    '　機能：
    '　備考：
    '　引数：
    '　戻値：
    '****************************************************************
    Public Sub updateSequence()
        ' Copied once at the start so that the same decision controls the open here and the close
        ' on both the normal path and the error path.
        Dim intOpenMode As Integer = GINT_STATE

        Try
            ' Only when the state is 0 does this routine open the connection, and only then does
            ' it close it again below.
            If intOpenMode = 0 Then Call openDB()
            '  予約明細ＩＤ
            Call DropSeq("SEQ_MEISAI_ID")
            ' Each pair drops before it creates, because the create would fail on a name that
            ' already exists. DropSeq turns a missing sequence into a False return instead of an
            ' error, so a first run on a database without these sequences still proceeds.
            Call CreateSeq("SEQ_MEISAI_ID", "TRN_RYOSYU_MEISAI", "MEISAI_ID")
            ' 明細ＩＤ
            Call DropSeq("SEQ_ATESAKI_ID")
            Call CreateSeq("SEQ_ATESAKI_ID", "TRN_RYOSYU_ATESAKI", "ATESAKI_ID")
            '予約日程ＩＤ
            Call DropSeq("SEQ_HEYARIYO_ID")
            Call CreateSeq("SEQ_HEYARIYO_ID", "TRN_HEYA_RIYO", "HEYARIYO_ID")
            '係員ＩＤ
            Call DropSeq("SEQ_TRN_KAKARI_ID")
            ' SEQ_KAKARI_ID further down is built from the same table and column, so both
            ' sequences start at the same value.
            Call CreateSeq("SEQ_TRN_KAKARI_ID", "TRN_KAKARI", "TRN_KAKARI_ID")
            '部門売上ＩＤ
            Call DropSeq("SEQ_BUMON_URIAGE_ID")
            Call CreateSeq("SEQ_BUMON_URIAGE_ID", "TRN_BUMON_URIAGE", "BUMON_URIAGE_ID")
            '宴会ＩＤ
            Call DropSeq("SEQ_ENKAI_ID")
            Call CreateSeq("SEQ_ENKAI_ID", "TRN_ENKAI", "ENKAI_ID")
            '入金ＩＤ
            Call DropSeq("SEQ_NYUKIN_ID")
            Call CreateSeq("SEQ_NYUKIN_ID", "TRN_RYOSYU_NYUKIN", "NYUKIN_ID")
            '冷蔵庫ＩＤ
            Call DropSeq("SEQ_REIZOKO_ID")
            Call CreateSeq("SEQ_REIZOKO_ID", "TRN_REIZOKO", "REIZOKO_ID")

            ' 明細ＩＤ
            Call DropSeq("SEQ_MEISAI_ID_YO")
            ' The _YO sequences read the TRN_YOYAKU tables, while the sequences above read the
            ' TRN_RYOSYU and TRN_HEYA tables. Each sequence follows only its own table's maximum,
            ' even where the column name is the same.
            Call CreateSeq("SEQ_MEISAI_ID_YO", "TRN_YOYAKU_MEISAI", "MEISAI_ID")
            '予約日程ＩＤ
            Call DropSeq("SEQ_HEYARIYO_ID_YO")
            Call CreateSeq("SEQ_HEYARIYO_ID_YO", "TRN_YOYAKU_HEYA_RIYO", "HEYARIYO_ID")
            'チェンジ履歴
            Call DropSeq("SEQ_CHAGE_HIST_ID")
            Call CreateSeq("SEQ_CHAGE_HIST_ID", "TRN_CHNGE_HISTORY", "CHAGE_HIST_ID")
            'yoyaku_heyariyo_kari_id
            Call DropSeq("SEQ_HEYARIYO_ID_YO_KARI")
            Call CreateSeq("SEQ_HEYARIYO_ID_YO_KARI", "TRN_YOYAKU_HEYA_RIYO_KARI", "HEYARIYO_ID")
            '領収証No
            Call DropSeq("SEQ_RYOSYUSYO_NO")
            ' This number goes through the same max + 1 step as the IDs, so the column's maximum
            ' must convert to a number for the arithmetic in CreateSeq.
            Call CreateSeq("SEQ_RYOSYUSYO_NO", "TRN_RYOSYU_KIHON", "RYOSYUSYO_NO")
            'yoyaku_kakari_id
            Call DropSeq("SEQ_YOYAKU_KAKARI_ID")
            Call CreateSeq("SEQ_YOYAKU_KAKARI_ID", "TRN_YOYAKU_KAKARI", "YOYAKU_KAKARI_ID")
            'kakari_kyujitu_id
            Call DropSeq("SEQ_KAKARI_KYUJITU_ID")
            Call CreateSeq("SEQ_KAKARI_KYUJITU_ID", "TRN_KAKARI_KYUJITU", "KAKARI_KYUJITU_ID")
            'sokeibus_id
            Call DropSeq("SEQ_SOKEIBUS_ID")
            Call CreateSeq("SEQ_SOKEIBUS_ID", "TRN_SOGEIBUS", "SOKEIBUS_ID")
            'totyaku_id
            Call DropSeq("SEQ_TOTYAKU_ID")
            Call CreateSeq("SEQ_TOTYAKU_ID", "TRN_TOTYAKU_KAKUNIN", "TOTYAKU_ID")
            'bumon_siharai_id
            Call DropSeq("SEQ_BUMON_SIHARAI_ID")
            Call CreateSeq("SEQ_BUMON_SIHARAI_ID", "TRN_BUMON_SIHARAI", "BUMON_SIHARAI_ID")
            'heya_kakunin_id
            Call DropSeq("SEQ_HEYA_KAKUNIN_ID")
            Call CreateSeq("SEQ_HEYA_KAKUNIN_ID", "TRN_HEYA_KAKUNIN", "HEYA_KAKUNIN_ID")
            'yoyaku_gyosya_id
            Call DropSeq("SEQ_YOYAKU_GYOSYA_ID")
            Call CreateSeq("SEQ_YOYAKU_GYOSYA_ID", "TRN_YOYAKU_GYOSYA", "YOYAKU_GYOSYA_ID")
            'ryosyu_gyosya_id
            Call DropSeq("SEQ_RYOSYU_GYOSYA_ID")
            Call CreateSeq("SEQ_RYOSYU_GYOSYA_ID", "TRN_RYOSYU_GYOSYA", "RYOSYU_GYOSYA_ID")
            'heyasitei_id
            Call DropSeq("SEQ_HEYASITEI_ID")
            Call CreateSeq("SEQ_HEYASITEI_ID", "TRN_YOYAKU_HEYA_SITEI", "HEYASITEI_ID")
            'syainsyokai_id
            Call DropSeq("SEQ_SYAINSYOKAI_ID")
            Call CreateSeq("SEQ_SYAINSYOKAI_ID", "TRN_SYAIN_SYOKAI", "SYAINSYOKAI_ID")
            'bus_over_id
            Call DropSeq("SEQ_BUS_OVER_ID")
            Call CreateSeq("SEQ_BUS_OVER_ID", "TRN_BUS_OVER", "BUS_OVER_ID")
            'bus_jikan_id
            Call DropSeq("SEQ_BUS_JIKAN_ID")
            Call CreateSeq("SEQ_BUS_JIKAN_ID", "TRN_BUS_JIKAN", "BUS_JIKAN_ID")
            'ryokinhyo_id
            Call DropSeq("SEQ_RYOKINHYO_ID")
            Call CreateSeq("SEQ_RYOKINHYO_ID", "TRN_RYOKINHYO", "RYOKINHYO_ID")
            'cti_log_id
            If gintUserID = 9 Then
                ' For user 9 only, GSTR_DBUSER is put in front of both the sequence name and the
                ' table name. That prefix is placed directly into the SQL text of both the drop
                ' and the create.
                Call DropSeq(GSTR_DBUSER & ".SEQ_CTI_LOG_ID")
                Call CreateSeq(GSTR_DBUSER & ".SEQ_CTI_LOG_ID", GSTR_DBUSER & ".TRN_CTI_LOG", "CTI_LOG_ID")
                Call DropSeq(GSTR_DBUSER & ".SEQ_UDP_LOG_ID")
                Call CreateSeq(GSTR_DBUSER & ".SEQ_UDP_LOG_ID", GSTR_DBUSER & ".TRN_UDP_LOG", "UDP_LOG_ID")
            End If
            'yoyaku_kondate_id
            Call DropSeq("SEQ_KONDATE_ID")
            Call CreateSeq("SEQ_KONDATE_ID", "TRN_YOYAKU_KONDATE", "KONDATE_ID")
            ' A value of 2 rebuilds both the customer-code sequence and the TRN_BIKO19 sequence,
            ' and 1 rebuilds only the customer-code one. Any other value leaves both untouched.
            ' KOKYAKU_CODE takes the special digit-extracting query in CreateSeq.
            If gintKOKYAKU_SEQ = 2 Then
                '厳密シーケンス
                'kokyaku_code
                Call DropSeq("SEQ_KOKYAKU_CODE")
                Call CreateSeq("SEQ_KOKYAKU_CODE", "MST_KOKYAKU", "KOKYAKU_CODE")

                'trn_biko_id
                Call DropSeq("SEQ_TRN_BIKO_ID")
                Call CreateSeq("SEQ_TRN_BIKO_ID", "TRN_BIKO19", "TRN_BIKO_ID")

            ElseIf gintKOKYAKU_SEQ = 1 Then
                '非厳密シーケンス
                'kokyaku_code
                Call DropSeq("SEQ_KOKYAKU_CODE")
                Call CreateSeq("SEQ_KOKYAKU_CODE", "MST_KOKYAKU", "KOKYAKU_CODE")
            End If
            'yoyaku_annai_id
            Call DropSeq("SEQ_YOYAKU_ANNAI_ID")
            Call CreateSeq("SEQ_YOYAKU_ANNAI_ID", "TRN_YOYAKU_ANNAI", "YOYAKU_ANNAI_ID")

            If gintUserID = 21 Then
                'yoyaku_sub_id
                Call DropSeq("SEQ_YOYAKU_SUB_ID")
                ' Rebuilt only when gintUserID is 21; for every other user this sequence keeps
                ' whatever position it already had.
                Call CreateSeq("SEQ_YOYAKU_SUB_ID", "TRN_YOYAKU_SUB21", "YOYAKU_SUB_ID")
            End If

            'yoyaku_heyatype_id
            Call DropSeq("SEQ_YOYAKU_HEYATYPE_ID")
            Call CreateSeq("SEQ_YOYAKU_HEYATYPE_ID", "TRN_YOYAKU_HEYATYPE", "YOYAKU_HEYATYPE_ID")

            '24時間頃献立名---------------------------------------------
            'kondate_id24
            Call DropSeq("SEQ_KONDATE_ID24")
            Call CreateSeq("SEQ_KONDATE_ID24", "TRN_KONDATE24", "KONDATE_ID24")

            'キャンセル献立名---------------------------------------------
            'kondate_code19
            Call DropSeq("SEQ_KONDATE_CODE19")
            ' Master (MST_) tables go through the same max + 1 rule as transaction tables; the
            ' only requirement is a numeric maximum in the named column.
            Call CreateSeq("SEQ_KONDATE_CODE19", "MST_KONDATE19", "KONDATE_CODE19")

            'kondate_id19
            Call DropSeq("SEQ_KONDATE_ID19")
            Call CreateSeq("SEQ_KONDATE_ID19", "TRN_KONDATE19", "KONDATE_ID19")

            'syokaisya_id
            Call DropSeq("SEQ_SYOKAISYA_ID")
            Call CreateSeq("SEQ_SYOKAISYA_ID", "TRN_SYOKAISYA", "SYOKAISYA_ID")

            'course_set_code
            Call DropSeq("SEQ_COURSE_SET_CODE")
            Call CreateSeq("SEQ_COURSE_SET_CODE", "MST_COURSE_SET", "COURSE_SET_CODE")

            'kihon_sub23_id
            Call DropSeq("SEQ_KIHON_SUB23_ID")
            Call CreateSeq("SEQ_KIHON_SUB23_ID", "TRN_KIHON_SUB23", "KIHON_SUB23_ID")
            'nyuukin_dtl_id
            Call DropSeq("SEQ_NYUKIN_DTL_ID")
            Call CreateSeq("SEQ_NYUKIN_DTL_ID", "TRN_NYUKIN_DTL", "NYUKIN_DTL_ID")
            'heya_riyo_sub_id
            Call DropSeq("SEQ_HEYARIYO_SUB_ID")
            Call CreateSeq("SEQ_HEYARIYO_SUB_ID", "TRN_HEYA_RIYO_SUB", "HEYARIYO_SUB_ID")
            'kihon_sub25_id
            Call DropSeq("SEQ_KIHON_SUB25_ID")
            Call CreateSeq("SEQ_KIHON_SUB25_ID", "TRN_KIHON_SUB25", "KIHON_SUB25_ID")
            'kondate_id25
            Call DropSeq("SEQ_KONDATE_ID25")
            Call CreateSeq("SEQ_KONDATE_ID25", "TRN_KONDATE25", "KONDATE_ID25")
            'kihon_sub08_id
            Call DropSeq("SEQ_KIHON_SUB08_ID")
            Call CreateSeq("SEQ_KIHON_SUB08_ID", "TRN_KIHON_SUB08", "KIHON_SUB08_ID")
            'dmy_kihon_id23
            ' 一時的にキャンセル(20080716)
            If gintUserID <> 48 Then
                ' User 48 skips this pair, so for that user an existing SEQ_DMY_KIHON_ID23 keeps
                ' its previous position and is not realigned to the table.
                Call DropSeq("SEQ_DMY_KIHON_ID23")
                Call CreateSeq("SEQ_DMY_KIHON_ID23", "TRN_DMY_KIHON23", "DMY_KIHON_ID23")
            End If
            'dmy_meisai_id23
            Call DropSeq("SEQ_DMY_MEISAI_ID23")
            Call CreateSeq("SEQ_DMY_MEISAI_ID23", "TRN_DMY_MEISAI23", "DMY_MEISAI_ID23")
            'heya_riyo_sub_id26
            Call DropSeq("SEQ_HEYARIYO_SUB_ID26")
            Call CreateSeq("SEQ_HEYARIYO_SUB_ID26", "TRN_HEYA_RIYO_SUB26", "HEYARIYO_SUB_ID26")
            'kihon_sub10_id
            Call DropSeq("SEQ_KIHON_SUB10_ID")
            Call CreateSeq("SEQ_KIHON_SUB10_ID", "TRN_KIHON_SUB10", "KIHON_SUB10_ID")
            'meisai_id8886
            Call DropSeq("SEQ_MEISAI_ID8886")
            Call CreateSeq("SEQ_MEISAI_ID8886", "MST_KONDATE_MEISAI8886", "MEISAI_ID8886")
            'kondate_id8886
            Call DropSeq("SEQ_KONDATE_ID8886")
            Call CreateSeq("SEQ_KONDATE_ID8886", "TRN_KONDATE_KIHON8886", "KONDATE_ID8886")
            'kondate_meisai_id8886
            Call DropSeq("SEQ_KONDATE_MEISAI_ID8886")
            Call CreateSeq("SEQ_KONDATE_MEISAI_ID8886", "TRN_KONDATE_MEISAI8886", "KONDATE_MEISAI_ID8886")
            'tehai_id
            Call DropSeq("SEQ_TEHAI_ID")
            Call CreateSeq("SEQ_TEHAI_ID", "TRN_TEHAI", "TEHAI_ID")

            'bikodict_id
            Call DropSeq("SEQ_BIKODICT_ID")
            Call CreateSeq("SEQ_BIKODICT_ID", "MST_BIKODICT", "BIKODICT_ID")

            'tl_ryokin_id
            Call DropSeq("SEQ_TL_RYOKIN_ID")
            Call CreateSeq("SEQ_TL_RYOKIN_ID", "TRN_TL_RYOKIN", "TL_RYOKIN_ID")

            'heya_riyo_sub_id14
            Call DropSeq("SEQ_HEYARIYO_SUB_ID14")
            Call CreateSeq("SEQ_HEYARIYO_SUB_ID14", "TRN_HEYA_RIYO_SUB14", "HEYARIYO_SUB_ID14")

            '非課税伝票作成日管理対応
            Call DropSeq("SEQ_KIHON_SUB32_ID")
            ' No check stands between these pairs. A failing CreateSeq reports through ERMS inside
            ' itself and returns False, that value is ignored, and the next pair still runs.
            Call CreateSeq("SEQ_KIHON_SUB32_ID", "TRN_KIHON_SUB32", "KIHON_SUB32_ID")
            Call DropSeq("SEQ_KIHON_SUB31_ID")
            Call CreateSeq("SEQ_KIHON_SUB31_ID", "TRN_KIHON_SUB31", "KIHON_SUB31_ID")
            Call DropSeq("SEQ_KONDATE_ID31")
            Call CreateSeq("SEQ_KONDATE_ID31", "TRN_KONDATE31", "KONDATE_ID31")
            Call DropSeq("SEQ_KONDATE_ID32")
            Call CreateSeq("SEQ_KONDATE_ID32", "TRN_KONDATE32", "KONDATE_ID32")

            'ツアー抽出機能拡張対応
            Call DropSeq("SEQ_TEIKYO_GYOSYA_ID")
            Call CreateSeq("SEQ_TEIKYO_GYOSYA_ID", "TRN_TEIKYO_GYOSYA", "TEIKYO_GYOSYA_ID")

            Call DropSeq("SEQ_KIHON_SUB33_ID")
            Call CreateSeq("SEQ_KIHON_SUB33_ID", "TRN_KIHON_SUB33", "KIHON_SUB33_ID")

            '請求書拡張対応
            Call DropSeq("SEQ_KIHON_SUB19_ID")
            Call CreateSeq("SEQ_KIHON_SUB19_ID", "TRN_KIHON_SUB19", "KIHON_SUB19_ID")

            '統合予約キャンセル情報（予定表データ）
            Call DropSeq("SEQ_TRN_TWAY_HEYA")
            ' This table's key column is named plain ID, so that name is what CreateSeq uses in
            ' max().
            Call CreateSeq("SEQ_TRN_TWAY_HEYA", "TRN_TWAY_HEYA", "ID")

            '(20110708)色分け設定対象にしました。(20110923)変更
            Call DropSeq("SEQ_KIHON_COLOR_ID")
            Call CreateSeq("SEQ_KIHON_COLOR_ID", "TRN_KIHON_COLOR", "KIHON_COLOR_ID")
            '係員ＩＤ
            Call DropSeq("SEQ_KAKARI_ID")
            ' This reads the same TRN_KAKARI.TRN_KAKARI_ID column as SEQ_TRN_KAKARI_ID above, so
            ' the two sequences start level but advance independently.
            Call CreateSeq("SEQ_KAKARI_ID", "TRN_KAKARI", "TRN_KAKARI_ID")

            '請求書拡張対応
            If gintUserID = 9 Then
                Call DropSeq("SEQ_KIHON_SUB09_ID")
                ' User 9 also gets the schema-qualified log sequences above and the Case 9
                ' sequences below, so several blocks apply to that user.
                Call CreateSeq("SEQ_KIHON_SUB09_ID", "TRN_KIHON_SUB09", "KIHON_SUB09_ID")
            End If
            '変更のために新アカウントを作る修正 '厳密版
            If gintUserID = 15 Or gintUserID = 47 Then
                'クラウド対応
                Call DropSeq("SEQ_CHANGE_RYORI_ID")
                ' Runs for users 15 and 47. User 47 additionally gets SEQ_KIHON_SUB47_ID a few
                ' lines below.
                Call CreateSeq("SEQ_CHANGE_RYORI_ID", "TRN_CHANGE_RYORI", "CHANGE_RYORI_ID")
                'ChangeされたTRN_RYORI専用に用意する特殊対応テーブル
                '他にも使えることが判明
                Call DropSeq("SEQ_CHANGE_RYORI_AHY_ID")
                ' The WRK_ tables are handled exactly like TRN_ tables: the sequence starts after
                ' the current maximum of the named column.
                Call CreateSeq("SEQ_CHANGE_RYORI_AHY_ID", "WRK_CHANGE_RYORI_AHY", "CHANGE_RYORI_AHY_ID")
                'ChangeされたTRN_ENKAI専用に用意する特殊対応テーブル
                '他にも使えることが判明
                Call DropSeq("SEQ_CHANGE_RYORI_ENKAI_ID")
                Call CreateSeq("SEQ_CHANGE_RYORI_ENKAI_ID", "WRK_CHANGE_RYORI_ENKAI", "CHANGE_RYORI_ENKAI_ID")
                'ChangeされたTRN_KIHON専用に用意する特殊対応テーブル
                '他にも使えることが判明
                Call DropSeq("SEQ_CHANGE_RYORI_KIHON_ID")
                Call CreateSeq("SEQ_CHANGE_RYORI_KIHON_ID", "WRK_CHANGE_RYORI_KIHON", "CHANGE_RYORI_KIHON_ID")
                '5分サマリ対応
                Call DropSeq("SEQ_KIHON_SUB15_ID")
                Call CreateSeq("SEQ_KIHON_SUB15_ID", "TRN_KIHON_SUB15", "KIHON_SUB15_ID")
            End If
            ' The order sequences are rebuilt for any gORDER value other than -1.
            If gORDER <> -1 Then
                Call DropSeq("SEQ_ORDER_ID")
                Call CreateSeq("SEQ_ORDER_ID", "TRN_ORDER_KIHON", "ORDER_ID")
                Call DropSeq("SEQ_ORDER_MEISAI_ID")
                Call CreateSeq("SEQ_ORDER_MEISAI_ID", "TRN_ORDER_MEISAI", "ORDER_MEISAI_ID")
            End If

            '新バス表用予約基本拡張テーブル
            If gintUserID = 47 Then
                Call DropSeq("SEQ_KIHON_SUB47_ID")
                Call CreateSeq("SEQ_KIHON_SUB47_ID", "TRN_KIHON_SUB47", "KIHON_SUB47_ID")
            End If


            '会社IDごとの設定（シーケンス設定を入れる）
            Select Case gintUserID
                ' Only one Case branch runs, and it adds per-user sequences after all the common
                ' ones. Users 2, 8 and 9 each rebuild SEQ_KINMU_SHIFT_ID, so that sequence appears
                ' in three branches.
                Case 2
                    Call DropSeq("SEQ_KINMU_SHIFT_ID")
                    Call CreateSeq("SEQ_KINMU_SHIFT_ID", "TRN_KINMU_SHIFT", "KINMU_SHIFT_ID")

                Case 8
                    Call DropSeq("SEQ_KINMU_SHIFT_ID")
                    Call CreateSeq("SEQ_KINMU_SHIFT_ID", "TRN_KINMU_SHIFT", "KINMU_SHIFT_ID")

                Case 9
                    Call DropSeq("SEQ_BUNKAI09_ID")
                    ' The column read here is BUNKAI_ID, not a name carrying the 09 suffix of the
                    ' table.
                    Call CreateSeq("SEQ_BUNKAI09_ID", "TRN_BUNKAI09", "BUNKAI_ID")
                    '--シフト管理
                    Call DropSeq("SEQ_KINMU_SHIFT_ID")
                    Call CreateSeq("SEQ_KINMU_SHIFT_ID", "TRN_KINMU_SHIFT", "KINMU_SHIFT_ID")

                Case 10
                    '成約状況個別管理用
                    Call DropSeq("SEQ_JOTAI_ID")
                    Call CreateSeq("SEQ_JOTAI_ID", "TRN_HEYA_JOTAI10", "JOTAI_ID")

                Case 12         '成約連絡報告書のある時のシーケンス
                    Call DropSeq("SEQ_KIHON_SUB12_ID")
                    Call CreateSeq("SEQ_KIHON_SUB12_ID", "TRN_KIHON_SUB12", "KIHON_SUB12_ID")
                Case 33         'ダミー予約
                    Call DropSeq("SEQ_DMY_KIHON_ID33")
                    ' The user 33 dummy tables are read through the DMY_KIHON_ID23 and
                    ' DMY_MEISAI_ID23 columns, so those columns must exist in the 33 and 33_2
                    ' tables.
                    Call CreateSeq("SEQ_DMY_KIHON_ID33", "TRN_DMY_KIHON33", "DMY_KIHON_ID23")
                    'dmy_meisai_id23
                    Call DropSeq("SEQ_DMY_MEISAI_ID33")
                    Call CreateSeq("SEQ_DMY_MEISAI_ID33", "TRN_DMY_MEISAI33", "DMY_MEISAI_ID23")
                    ' 別のルートでは使わなかったことを思い出した
                    Call DropSeq("SEQ_DMY_KIHON_ID33_2")
                    Call CreateSeq("SEQ_DMY_KIHON_ID33_2", "TRN_DMY_KIHON33_2", "DMY_KIHON_ID23")
                    'dmy_meisai_id23
                    Call DropSeq("SEQ_DMY_MEISAI_ID33_2")
                    Call CreateSeq("SEQ_DMY_MEISAI_ID33_2", "TRN_DMY_MEISAI33_2", "DMY_MEISAI_ID23")
                ' Users 42 and 43 share one sequence name and one table.
                Case 42, 43
                    Call DropSeq("SEQ_KIHON_SUB42_ID")
                    Call CreateSeq("SEQ_KIHON_SUB42_ID", "TRN_KIHON_SUB42", "KIHON_SUB42_ID")
                Case 34
                    Call DropSeq("SEQ_KIHON_SUB34_ID")
                    Call CreateSeq("SEQ_KIHON_SUB34_ID", "TRN_KIHON_SUB34", "KIHON_SUB34_ID")
                Case 48
                    ' 別のルートでは使わなかったことを思い出した
                    Call DropSeq("SEQ_DMY_KIHON_ID33_2")
                    ' The same 33_2 pair is also rebuilt in the 33 and 49 branches, so changes to
                    ' it must be made in all three places.
                    Call CreateSeq("SEQ_DMY_KIHON_ID33_2", "TRN_DMY_KIHON33_2", "DMY_KIHON_ID23")
                    'dmy_meisai_id23
                    Call DropSeq("SEQ_DMY_MEISAI_ID33_2")
                    Call CreateSeq("SEQ_DMY_MEISAI_ID33_2", "TRN_DMY_MEISAI33_2", "DMY_MEISAI_ID23")
                    Call DropSeq("SEQ_KIHON_SUB48_ID")
                    Call CreateSeq("SEQ_KIHON_SUB48_ID", "TRN_KIHON_SUB48", "KIHON_SUB48_ID")
                    ' ポイントカード
                    Call DropSeq("SEQ_POINTCARD_ID")
                    Call CreateSeq("SEQ_POINTCARD_ID", "TRN_POINTCARD", "POINTCARD_ID")

                Case 49
                    Call DropSeq("SEQ_KIHON_SUB49_ID")
                    ' The four 49-specific sequences each follow their own table. The 33_2 dummy
                    ' pair is then rebuilt as well.
                    Call CreateSeq("SEQ_KIHON_SUB49_ID", "TRN_KIHON_SUB49", "KIHON_SUB49_ID")

                    Call DropSeq("SEQ_TEHAI_49_ID")
                    Call CreateSeq("SEQ_TEHAI_49_ID", "TRN_TEHAI_49", "TEHAI_49_ID")

                    Call DropSeq("SEQ_RYOSYU_NYUKIN_49_ID")
                    Call CreateSeq("SEQ_RYOSYU_NYUKIN_49_ID", "TRN_RYOSYU_NYUKIN_49", "RYOSYU_NYUKIN_49_ID")

                    Call DropSeq("SEQ_RYOSYU_MISYUKIN_49_ID")
                    Call CreateSeq("SEQ_RYOSYU_MISYUKIN_49_ID", "TRN_RYOSYU_MISYUKIN_49", "RYOSYU_MISYUKIN_49_ID")
                    ' 別のルートでは使わなかったことを思い出した
                    Call DropSeq("SEQ_DMY_KIHON_ID33_2")
                    Call CreateSeq("SEQ_DMY_KIHON_ID33_2", "TRN_DMY_KIHON33_2", "DMY_KIHON_ID23")
                    'dmy_meisai_id23
                    Call DropSeq("SEQ_DMY_MEISAI_ID33_2")
                    Call CreateSeq("SEQ_DMY_MEISAI_ID33_2", "TRN_DMY_MEISAI33_2", "DMY_MEISAI_ID23")
                Case 51
                    Call DropSeq("SEQ_KIHON_SUB51_ID")
                    Call CreateSeq("SEQ_KIHON_SUB51_ID", "TRN_KIHON_SUB51", "KIHON_SUB51_ID")
                ' Case Else is reached only when gintUserID matches none of the listed IDs.
                ' Because of that, a listed user never gets the business sequences, even when
                ' gblBUSINESS is set.
                Case Else
                    'セットアップ追加
                    If gblBUSINESS Then
                        '仮予約
                        'busines_id
                        Call DropSeq("SEQ_KIHON_SUB38_ID")
                        Call CreateSeq("SEQ_KIHON_SUB38_ID", "TRN_KIHON_SUB38", "KIHON_SUB38_ID")

                        Call DropSeq("SEQ_TEHAI_BUSINESS_ID")
                        Call CreateSeq("SEQ_TEHAI_BUSINESS_ID", "TRN_TEHAI_BUSINESS", "TEHAI_BUSINESS_ID")
                        'dmy_business_id
                        Call DropSeq("SEQ_DMY_BUSINESS_ID")
                        Call CreateSeq("SEQ_DMY_BUSINESS_ID", "TRN_DMY_KIHON_BUSINESS", "DMY_BUSINESS_ID")
                        '仮予約
                    End If
            End Select

            ' The connection is closed only if it was opened at the top of this routine; a
            ' caller's connection stays open.
            If intOpenMode = 0 Then Call closeDB()

        Catch ex As Exception
            ' The connection is closed before the error is reported, so a connection opened here
            ' does not stay open after a failure.
            If intOpenMode = 0 Then Call closeDB()
            ' DropSeq and CreateSeq catch their own exceptions, so this handler sees failures from
            ' openDB, closeDB or the rest of this body.
            ERMS(ex, "", True)
        End Try
    End Sub

    '****************************************************************
    '　機能：DropSeq
    '　備考：
    '　引数：
    '　戻値：
    '****************************************************************
    Public Function DropSeq(ByVal strSeqName As String) As Boolean
        ' Returns True when the drop statement ran and False otherwise.
        Dim strSQL As String

        Try
            ' The name is placed into the SQL as given, so a schema-qualified name such as the
            ' GSTR_DBUSER-prefixed ones works unchanged.
            strSQL = "drop sequence " & strSeqName

            ' The drop runs on the shared gcmd, with whatever connection that command currently
            ' carries.
            With gcmd
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With

            ' Every exception, including the one raised for a sequence that does not exist, is
            ' swallowed and turned into False with no message. updateSequence ignores the result
            ' and goes straight on to CreateSeq.
            DropSeq = True

        Catch ex As Exception
            '不具合修正　20110601　緊急
            DropSeq = False
        End Try
    End Function

    '****************************************************************
    '　機能：CreateSeq
    '　備考：
    '　引数：
    '　戻値：
    '****************************************************************
    Public Function CreateSeq(ByVal strSeqName As String, ByVal strTrnName As String, ByVal strIDName As String, Optional ByVal blIncrement As Boolean = True, Optional ByVal intCacheSize As Integer = 1) As Boolean
        ' Receives the result of late-bound arithmetic on the scalar.
        Dim intSeq As Integer
        ' Holds the scalar from the max or min query and then the unused result of the create
        ' statement.
        Dim varResult As Object
        Dim strSQL As String

        Try
            ' True builds an ascending sequence from the column maximum. False builds a descending
            ' sequence (increment by -1) from the column minimum.
            If blIncrement = True Then
                '大きい方向
                'MST_KOKYAKU.KOKYAKU_CODEの場合DBのコンバージョンの関係上、連番シーケンスに桁数を問わない
                If strTrnName = "MST_KOKYAKU" And strIDName = "KOKYAKU_CODE" Then
                    ' regexp_replace with the 'g' flag strips every non-digit character. The '0'
                    ' prefix keeps the cast valid when nothing is left, so a code with no digits
                    ' counts as 0. For example, 'A0123' becomes '00123', which casts to 123.
                    strSQL = "select max(cast('0' || regexp_replace(KOKYAKU_CODE, '[^0-9]+', '', 'g')as numeric)) " & " from " & strTrnName
                    ' Null, empty and single-space codes are excluded before the maximum is taken.
                    ' Codes containing a hyphen are excluded as well.
                    strSQL = strSQL & " where " & strIDName & " is not null"
                    strSQL = strSQL & " and " & strIDName & " <> ''"
                    strSQL = strSQL & " and " & strIDName & " <> ' '"
                    strSQL = strSQL & " and not KOKYAKU_CODE like '%-%'"    '20130601　お客様番号の数値以外の場合
                    ' Codes with a hyphen and codes of 10 or more characters are left out. The
                    ' remaining codes have at most 9 digits, so the maximum is at most 999,999,999
                    ' and still fits the Integer in intSeq.
                    strSQL = strSQL & " and length(KOKYAKU_CODE) < 10"      '20130604　お客様番号が外国人の場合を考慮

                    ' For user 32 only, digit values of 999999 or more are also ignored. For
                    ' example, '1234567' is excluded, while '998000' can still set the maximum.
                    If gintUserID = 32 Then strSQL = strSQL & " and cast('0' || regexp_replace(KOKYAKU_CODE, '[^0-9]+', '', 'g') as numeric) < 999999"

                Else
                    ' This general query needs a column whose maximum can be converted to a number
                    ' by the + 1 below.
                    strSQL = "select max(" & strIDName & ") from " & strTrnName
                    strSQL = strSQL & " where " & strIDName & " is not null"
                End If

                With gcmd
                    .CommandText = strSQL
                    ' getting the Max Value
                    varResult = .ExecuteScalar()
                    ' max() over no qualifying rows returns NULL, which arrives as DBNull, so an
                    ' empty table starts the sequence at 1. A maximum of 120 gives a start of 121.
                    If Not IsDBNull(varResult) Then
                        ' The Object + 1 result is implicitly converted to Integer. A maximum
                        ' above 2,147,483,646 makes that conversion throw, which lands in the
                        ' Catch: ERMS is called and the function returns False.
                        intSeq = varResult + 1
                    Else
                        intSeq = 1
                    End If
                    ' Only when GINT_DBMODE is 1 and the cache size is 1 does the statement use
                    ' the nocache keyword. Every other combination writes cache followed by
                    ' intCacheSize.
                    If GINT_DBMODE = 1 And intCacheSize = 1 Then
                        strSQL = "create sequence " & strSeqName & " increment by 1 start with " & intSeq & " nocache"
                    Else
                        strSQL = "create sequence " & strSeqName & " increment by 1 start with " & intSeq & " cache " & intCacheSize
                    End If
                    .CommandText = strSQL
                    ' The create is sent through ExecuteScalar. Its result is stored in varResult
                    ' and not read afterwards.
                    varResult = .ExecuteScalar()
                End With

            Else
                '小さい方向
                strSQL = "select min(" & strIDName & ")-1 from " & strTrnName

                ' The decrement happens inside the SQL, so a minimum of -3 gives a start of -4. An
                ' empty table yields DBNull, and the start becomes -1.
                With gcmd
                    .CommandText = strSQL
                    ' getting the Min Value
                    varResult = .ExecuteScalar()
                    If Not IsDBNull(varResult) Then
                        ' No arithmetic is needed here because the query already subtracted 1.
                        intSeq = varResult
                    Else
                        intSeq = -1
                    End If
                    ' The same cache rule as in the ascending branch, applied to a sequence that
                    ' counts down by 1.
                    If GINT_DBMODE = 1 And intCacheSize = 1 Then
                        strSQL = "create sequence " & strSeqName & " increment by -1 start with " & intSeq & " nocache"
                    Else
                        strSQL = "create sequence " & strSeqName & " increment by -1 start with " & intSeq & " cache " & intCacheSize
                    End If
                    .CommandText = strSQL
                    ' The descending create statement goes through the same gcmd, and its result
                    ' is likewise unused.
                    varResult = .ExecuteScalar()
                End With

            End If

            ' Reached only after both the query and the create statement have executed without an
            ' exception.
            CreateSeq = True

        Catch ex As Exception
            ' Unlike DropSeq, a failure here is reported through ERMS before False is returned, so
            ' each failed create is reported on its own while updateSequence carries on.
            Call ERMS(ex, "", True)
            CreateSeq = False
        End Try
    End Function

#End Region
End Module
