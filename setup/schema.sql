-- Schema of the suite's PostgreSQL database, as far as TELRIREL reads and upkeeps it.
-- Loaded by setup/startdb.sh as the settings file's DBUSER, into the schema of that name.

-- 起動: 日次日付
create table mst_system (nitiji_dt date);
insert into mst_system (nitiji_dt) values (current_date);

-- キャンセル集計
create table trn_yoyaku_kihon (
    yoyaku_no integer, totyaku_dt date, syuppatu_dt date, kokyaku_code varchar(20),
    kokyaku_name2 varchar(100), tiku_code integer, course_code integer, gyosya_code integer,
    heya_suryo integer, akaden_flg integer, kanji_code varchar(20), yoyaku_kbn integer);
create table trn_yoyaku_meisai (
    meisai_id integer, yoyaku_no integer, riyo_dt date, syohin_code integer, syohin_kbn integer,
    suryo integer, kingaku integer, rakingaku integer, syohizei integer, nyutozei integer,
    serviceryo integer, riyo_kbn integer, sex_ad_ch_kbn integer);
create table mst_syohin (syohin_code integer, syohin_kbn integer);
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
    syohin_kbn integer, bunkatu_no integer);
create table trn_ryosyu_meisai_rev (kanri_no integer);
create table trn_ryosyu_taizai (kanri_no integer);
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
