-- Sales database (AccXs): one file per store (XsNy, XsShared); created when missing.
CREATE TABLE xs (
  ny TEXT DEFAULT '', ym TEXT DEFAULT '', yy TEXT DEFAULT '', sc TEXT DEFAULT '',
  jqh TEXT DEFAULT '', sky TEXT DEFAULT '', lsh TEXT DEFAULT '', xh TEXT DEFAULT '',
  ctime TEXT DEFAULT '', chgdate TEXT DEFAULT '', chgtime TEXT DEFAULT '', onlyid TEXT DEFAULT '',
  saleid TEXT DEFAULT '', bz TEXT DEFAULT '', spno TEXT DEFAULT '', tm TEXT DEFAULT '',
  flno TEXT DEFAULT '', mc TEXT DEFAULT '', longmc TEXT DEFAULT '', spgg TEXT DEFAULT '',
  dw TEXT DEFAULT '', mrcs TEXT DEFAULT '', lcid TEXT DEFAULT '', bmid TEXT DEFAULT '',
  gz TEXT DEFAULT '', spsx TEXT DEFAULT '', ifkd TEXT DEFAULT '', ifzy TEXT DEFAULT '',
  ifsx TEXT DEFAULT '', ifzz TEXT DEFAULT '', ifyc TEXT DEFAULT '', bzbz1 TEXT DEFAULT '',
  bzbz2 TEXT DEFAULT '', ifdel TEXT DEFAULT '', cd TEXT DEFAULT '', pp TEXT DEFAULT '',
  fph TEXT DEFAULT '', vip TEXT DEFAULT '', vipsx TEXT DEFAULT '', wl TEXT DEFAULT '',
  dcsm1 TEXT DEFAULT '', dcsm2 TEXT DEFAULT '', zksm TEXT DEFAULT '', xssl NUMERIC DEFAULT 0,
  xsdj NUMERIC DEFAULT 0, xsje NUMERIC DEFAULT 0, zkje NUMERIC DEFAULT 0, jhj NUMERIC DEFAULT 0,
  dxj NUMERIC DEFAULT 0, pfj NUMERIC DEFAULT 0, lsj NUMERIC DEFAULT 0, hyj NUMERIC DEFAULT 0,
  hcj NUMERIC DEFAULT 0, sl NUMERIC DEFAULT 0, kcsl NUMERIC DEFAULT 0, dssl NUMERIC DEFAULT 0,
  pjjhj NUMERIC DEFAULT 0, tbcb NUMERIC DEFAULT 0, kdl NUMERIC DEFAULT 0, fdl NUMERIC DEFAULT 0,
  fdje NUMERIC DEFAULT 0, tcl NUMERIC DEFAULT 0, bf NUMERIC DEFAULT 0, spzbj NUMERIC DEFAULT 0,
  dcje1 NUMERIC DEFAULT 0,
  PRIMARY KEY (onlyid));
CREATE INDEX ix_xs_lsh ON xs(ny, sc, jqh, sky, lsh);
CREATE TABLE xsfk (
  ny TEXT DEFAULT '', ym TEXT DEFAULT '', yy TEXT DEFAULT '', sc TEXT DEFAULT '',
  jqh TEXT DEFAULT '', sky TEXT DEFAULT '', lsh TEXT DEFAULT '', ctime TEXT DEFAULT '',
  chgdate TEXT DEFAULT '', chgtime TEXT DEFAULT '', onlyid TEXT DEFAULT '', saleid TEXT DEFAULT '',
  fkid TEXT DEFAULT '', fkfs TEXT DEFAULT '', fkxx TEXT DEFAULT '', out_trade_no TEXT DEFAULT '',
  trade_no TEXT DEFAULT '', payer TEXT DEFAULT '', backjeonlyid TEXT DEFAULT '',
  paymode TEXT DEFAULT '', vip TEXT DEFAULT '', vipsx TEXT DEFAULT '', fkje NUMERIC DEFAULT 0,
  zqje NUMERIC DEFAULT 0, otherj3 NUMERIC DEFAULT 0,
  PRIMARY KEY (onlyid));
CREATE INDEX ix_xsfk_lsh ON xsfk(ny, sc, jqh, sky, lsh);
-- xsstate: the promotion and discount states of each line (columns of seaPosTableInfo.xsstateInfo).
CREATE TABLE xsstate (
  onlyid TEXT PRIMARY KEY, parentonlyid TEXT DEFAULT '', ny TEXT DEFAULT '', skj TEXT DEFAULT '',
  sc TEXT DEFAULT '', sky TEXT DEFAULT '', lsh TEXT DEFAULT '', indexid TEXT DEFAULT '',
  id TEXT DEFAULT '', cxmode TEXT DEFAULT '', cxlx TEXT DEFAULT '', ms TEXT DEFAULT '',
  xpms TEXT DEFAULT '', showtext TEXT DEFAULT '', cxjustshow TEXT DEFAULT '',
  value NUMERIC DEFAULT 0, newvalue NUMERIC DEFAULT 0, oldje NUMERIC DEFAULT 0,
  newje NUMERIC DEFAULT 0, oldsl NUMERIC DEFAULT 0, newsl NUMERIC DEFAULT 0,
  oldlsj NUMERIC DEFAULT 0, newlsj NUMERIC DEFAULT 0, zkl NUMERIC DEFAULT 0, usesl NUMERIC DEFAULT 0,
  xpointsl NUMERIC DEFAULT 0, xpointindex NUMERIC DEFAULT 0, addmoney NUMERIC DEFAULT 0,
  other2 TEXT DEFAULT '', chgmode TEXT DEFAULT '', chgdate TEXT DEFAULT '', chgtime TEXT DEFAULT '',
  csttime_id TEXT DEFAULT '');
CREATE INDEX ix_xsstate_parent ON xsstate(ny, parentonlyid);
CREATE TABLE xsvipsub_u (
  mode TEXT DEFAULT '', tag TEXT DEFAULT '', ywgroupid TEXT DEFAULT '', vipid TEXT DEFAULT '',
  bz TEXT DEFAULT '', sc TEXT DEFAULT '', ny TEXT DEFAULT '', ctime TEXT DEFAULT '',
  lsh TEXT DEFAULT '', jqh TEXT DEFAULT '', sky TEXT DEFAULT '', viptype TEXT DEFAULT '',
  ywlistid TEXT DEFAULT '', je NUMERIC DEFAULT 0, je1 NUMERIC DEFAULT 0, je2 NUMERIC DEFAULT 0,
  chgdate TEXT DEFAULT '', chgtime TEXT DEFAULT '', onlyid TEXT DEFAULT '');
CREATE TABLE xs_canc (
  id TEXT PRIMARY KEY, ny TEXT DEFAULT '', sc TEXT DEFAULT '', jqh TEXT DEFAULT '',
  sky TEXT DEFAULT '', canc_mode TEXT DEFAULT '', canc_ms TEXT DEFAULT '', je NUMERIC DEFAULT 0,
  ctime TEXT DEFAULT '', server_date TEXT DEFAULT '', server_time TEXT DEFAULT '');
