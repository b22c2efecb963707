-- The tables pda's SQL names, with the columns it uses; the local database (SQL Server Compact
-- stand-in) and the SQL Server stand-in are both made from this file.
CREATE TABLE IF NOT EXISTS STOKLAR (sto_kod TEXT PRIMARY KEY, sto_isim TEXT, sto_birim1_ad TEXT);
CREATE TABLE IF NOT EXISTS STOK_HAREKETLERI (
  sth_evrakno_seri TEXT, sth_evrakno_sira INTEGER, sth_satirno INTEGER, sth_stok_kod TEXT,
  sth_cari_kodu TEXT, sth_tarih TEXT, sth_tip INTEGER, sth_cins INTEGER, sth_normal_iade INTEGER,
  sth_evraktip INTEGER, sth_miktar REAL, sth_tutar REAL, sth_vergi_pntr INTEGER, sth_vergi REAL,
  sth_giris_depo_no INTEGER, sth_cikis_depo_no INTEGER, sth_checksum INTEGER);
CREATE TABLE IF NOT EXISTS CARI_HESAPLAR (cari_kod TEXT PRIMARY KEY, cari_unvan1 TEXT, cari_unvan2 TEXT,
  cari_EMail TEXT, cari_vdaire_adi TEXT, cari_vdaire_no TEXT);
CREATE TABLE IF NOT EXISTS CARI_HESAP_HAREKETLERI (cha_tip INTEGER, cha_meblag REAL, cha_CheckSum INTEGER);
CREATE TABLE IF NOT EXISTS STOK_FIYAT_DEGISIKLIKLERI (fid_stok_kod TEXT, fid_tarih TEXT);
