-- Schema of the suite's PostgreSQL database, as far as TELRIREL reads and upkeeps it.
-- Loaded by setup/startdb.sh as the settings file's DBUSER, into the schema of that name.

-- 起動: 日次日付
create table mst_system (nitiji_dt date, nyuto_ryo_s_adult integer);
insert into mst_system (nitiji_dt) values (current_date);

-- キャンセル集計
create table trn_yoyaku_kihon (
    yoyaku_no integer, totyaku_dt date, syuppatu_dt date, kokyaku_code varchar(20),
    kokyaku_name2 varchar(100), tiku_code integer, course_code integer, gyosya_code integer,
    heya_suryo integer, akaden_flg integer, kanji_code varchar(20), yoyaku_kbn integer,
    heya_no integer, syohizei_ritu numeric, riyo_kbn integer);
create table trn_yoyaku_meisai (
    meisai_id integer, yoyaku_no integer, riyo_dt date, syohin_code integer, syohin_kbn integer,
    suryo integer, kingaku integer, rakingaku integer, syohizei integer, nyutozei integer,
    serviceryo integer, riyo_kbn integer, sex_ad_ch_kbn integer,
    bunkatu_no integer, syohin_name varchar(100), coupon_no varchar(255), set_kbn integer,
    kazei_kbn integer, adult_kbn integer, serviceryo_kbn integer, nyutozei_kbn integer,
    syohizei_kbn integer, komi_code integer, serviceryo_komi_kbn integer,
    nyutozei_komi_kbn integer, syohizei_komi_kbn integer, tokusyozei_komi_kbn integer,
    tanka integer, nyutoryo integer, tokusyozei integer, tokusyozei_hyojun integer,
    kingaku_sykuhaku integer, serviceryo_syuku integer, nyutoryo_syuku integer,
    nyutozei_syuku integer, syohizei_syuku integer, tokusyozei_syuku integer,
    tokusyozei_hyojun_syuku integer, nitiji_flg integer, siire_tanka integer, heya_no integer,
    ninzu_hm integer, ninzu_m integer, ninzu_w integer, ryori_rank integer, gu_code integer,
    gu_kingaku integer, syohizei_ritu integer, uketuke_dt timestamp, tesuryo_percent integer);
create table mst_syohin (
    syohin_code integer, syohin_kbn integer, syohin_name varchar(100), nyutozei_kbn integer,
    kazei_kbn integer, seijin_kbn integer, hosiryo_kbn integer, syohizei_kbn integer,
    komi_code integer);
create table mst_tiku (tiku_code integer, tiku_name varchar(100));
create table mst_course (course_code integer, course_name varchar(100));
create table mst_gyosya (gyosya_code integer, gyosya_name varchar(100));
create table mst_kokyaku (
    kokyaku_code varchar(20), zip_code varchar(10), address1 varchar(100), address2 varchar(100),
    tel_no varchar(20), tel_no_keitai varchar(20));
create table trn_chnge_history (
    chage_hist_id integer, kanri_no integer, yoyaku_no integer, update_dt timestamp,
    henko_naiyo varchar(255), kosin_kbn integer);

-- DB安定化: 項目追加の対象
create table trn_ryosyu_kihon (
    ryosyusyo_no integer, kanri_no integer, totyaku_dt date, syuppatu_dt date, keijo_dt date,
    akaden_flg integer, kokyaku_code varchar(20));
create table trn_ryosyu_meisai (
    meisai_id integer, kanri_no integer, riyo_dt date, keijo_dt date, riyo_kbn integer,
    syohin_kbn integer, bunkatu_no integer,
    syohin_code integer, syohin_name varchar(100), coupon_no varchar(255), set_kbn integer,
    kazei_kbn integer, adult_kbn integer, serviceryo_kbn integer, nyutozei_kbn integer,
    syohizei_kbn integer, komi_code integer, serviceryo_komi_kbn integer,
    nyutozei_komi_kbn integer, syohizei_komi_kbn integer, tokusyozei_komi_kbn integer,
    suryo integer, tanka integer, kingaku integer, rakingaku integer, serviceryo integer,
    nyutoryo integer, nyutozei integer, syohizei integer, tokusyozei integer,
    tokusyozei_hyojun integer, kingaku_sykuhaku integer, serviceryo_syuku integer,
    nyutoryo_syuku integer, nyutozei_syuku integer, syohizei_syuku integer,
    tokusyozei_syuku integer, tokusyozei_hyojun_syuku integer, nitiji_flg integer,
    siire_tanka integer, heya_no integer, konrei_percentage1 integer, konrei_ninzu1 integer,
    konrei_suryo1 integer, konrei_kingaku1 integer, konrei_biko1 varchar(255),
    konrei_percentage2 integer, konrei_ninzu2 integer, konrei_suryo2 integer,
    konrei_kingaku2 integer, konrei_biko2 varchar(255), tesuryo_percent integer,
    syohizei_ritu integer, uketuke_dt timestamp, akakuro_flg integer);
create table trn_ryosyu_meisai_rev (kanri_no integer);
-- 滞在分: VIW_RYOSYU_MEISAI が select * で明細と繋ぐので同じ列を同じ順に持つ
create table trn_ryosyu_taizai (like trn_ryosyu_meisai);
create table wrk_prt_ryosyu_meisai (kanri_no integer);
create table trn_ryosyu_kihon_rev (kanri_no integer);
create table wrk_prt_ryosyu_kihon (kanri_no integer);

-- DB安定化: シーケンスの元になる表
create table trn_ryosyu_atesaki (atesaki_id integer, kanri_no integer);
create table trn_heya_riyo (heyariyo_id integer, heya_no integer, kanri_no integer, riyo_dt date);
create table trn_kakari (trn_kakari_id integer, kanri_no integer);
create table trn_bumon_uriage (bumon_uriage_id integer, uriage_dt date);
create table trn_enkai (enkai_id integer);
create table trn_ryosyu_nyukin (nyukin_id integer);
create table trn_reizoko (reizoko_id integer);
create table trn_yoyaku_heya_riyo (heyariyo_id integer, yoyaku_no integer, heya_no integer, riyo_dt date);
create table trn_yoyaku_heya_riyo_kari (heyariyo_id integer, heya_no integer, riyo_dt date);
create table trn_yoyaku_kakari (yoyaku_kakari_id integer);
create table trn_kakari_kyujitu (kakari_kyujitu_id integer);
create table trn_sogeibus (sokeibus_id integer);
create table trn_totyaku_kakunin (totyaku_id integer);
create table trn_bumon_siharai (bumon_siharai_id integer, siharai_dt date);
create table trn_heya_kakunin (heya_kakunin_id integer);
create table trn_yoyaku_gyosya (yoyaku_gyosya_id integer);
create table trn_ryosyu_gyosya (ryosyu_gyosya_id integer);
create table trn_yoyaku_heya_sitei (heyasitei_id integer);
create table trn_syain_syokai (syainsyokai_id integer);
create table trn_bus_over (bus_over_id integer);
create table trn_bus_jikan (bus_jikan_id integer);
create table trn_ryokinhyo (ryokinhyo_id integer);
create table trn_yoyaku_kondate (kondate_id integer);
create table trn_yoyaku_annai (yoyaku_annai_id integer);
create table trn_yoyaku_heyatype (yoyaku_heyatype_id integer);
create table trn_kondate24 (kondate_id24 integer);
create table mst_kondate19 (kondate_code19 integer);
create table trn_kondate19 (kondate_id19 integer);
create table trn_syokaisya (syokaisya_id integer);
create table mst_course_set (course_set_code integer);
create table trn_kihon_sub23 (kihon_sub23_id integer);
create table trn_nyukin_dtl (nyukin_dtl_id integer);
create table trn_heya_riyo_sub (heyariyo_sub_id integer);
create table trn_kihon_sub25 (kihon_sub25_id integer);
create table trn_kondate25 (kondate_id25 integer);
create table trn_kihon_sub08 (kihon_sub08_id integer);
create table trn_dmy_kihon23 (dmy_kihon_id23 integer);
create table trn_dmy_meisai23 (dmy_meisai_id23 integer);
create table trn_heya_riyo_sub26 (heyariyo_sub_id26 integer);
create table trn_kihon_sub10 (kihon_sub10_id integer);
create table mst_kondate_meisai8886 (meisai_id8886 integer);
create table trn_kondate_kihon8886 (kondate_id8886 integer);
create table trn_kondate_meisai8886 (kondate_meisai_id8886 integer);
create table trn_tehai (tehai_id integer);
create table mst_bikodict (bikodict_id integer);
create table trn_tl_ryokin (tl_ryokin_id integer, riyo_dt date);
create table trn_heya_riyo_sub14 (heyariyo_sub_id14 integer, heyariyo_id_yo integer, heyariyo_id integer);
create table trn_kihon_sub32 (kihon_sub32_id integer, yoyaku_no integer, kanri_no integer);
create table trn_kihon_sub31 (kihon_sub31_id integer);
create table trn_kondate31 (kondate_id31 integer);
create table trn_kondate32 (kondate_id32 integer);
create table trn_teikyo_gyosya (teikyo_gyosya_id integer);
create table trn_kihon_sub33 (kihon_sub33_id integer);
create table trn_kihon_sub19 (kihon_sub19_id integer);
create table trn_tway_heya (id integer);
create table trn_kihon_color (kihon_color_id integer);

-- 帳票View (replaceView) の元になる表
create table mst_komi (
    komi_code integer, service_komi_kbn integer, nyutozei_komi_kbn integer,
    syohizei_komi_kbn integer);
create table trn_tehai_49 (
    tehai_49_id integer, yoyaku_no integer, riyo_dt date, syohin_code integer, suryo integer,
    tanka integer, kingaku integer, rakingaku integer, serviceryo integer, nyutoryo integer,
    nyutozei integer, syohizei integer, tokusyozei integer);
create table mst_jugyoin (
    jugyoin_code integer, jugyoin_name varchar(100), ryakusyo varchar(20), busyo_code integer,
    nodisp_flg integer, sort_index integer, password varchar(20));
-- VIW_RANK_PLANGROUP が select * で繋ぐので二つは同じ列を同じ順に持つ
create table mst_tl_net_plangroup (
    plangroupcode varchar(20), pricerangecount1 varchar(10), pricerangecount2 varchar(10),
    pricerangecount3 varchar(10), pricerangecount4 varchar(10), pricerangecount5 varchar(10),
    pricerangecount6 varchar(10), pricerangecount7 varchar(10), pricerangecount8 varchar(10),
    pricerangecount9 varchar(10), pricerangecount10 varchar(10));
create table mst_rank_plangroup (like mst_tl_net_plangroup);
create table mst_tl_rank (
    plangroupcode varchar(20), kbn integer,
    kingakua integer, kingakub integer, kingakuc integer, kingakud integer, kingakue integer,
    kingakuf integer, kingakug integer, kingakuh integer, kingakui integer, kingakuj integer,
    kingakuk integer, kingakul integer, kingakum integer, kingakun integer, kingakuo integer,
    kingakup integer, kingakuq integer, kingakur integer, kingakus integer, kingakut integer,
    kingakuu integer, kingakuv integer, kingakuw integer, kingakux integer, kingakuy integer,
    kingakuz integer, kingakuaa integer, kingakuab integer, kingakuac integer, kingakuad integer,
    kingakuae integer, kingakuaf integer, kingakuag integer, kingakuah integer, kingakuai integer,
    kingakuaj integer, kingakuak integer, kingakual integer, kingakuam integer, kingakuan integer,
    kingakuao integer, kingakuap integer, kingakuaq integer, kingakuar integer, kingakuas integer,
    kingakuat integer, kingakuau integer, kingakuav integer, kingakuaw integer, kingakuax integer,
    kingakuay integer, kingakuaz integer);
