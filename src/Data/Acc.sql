-- Main database (Acc): items, bar codes, cashiers, cards, promotions; created when missing.
CREATE TABLE sc0 (
  no1 TEXT, spno TEXT, dm TEXT, flno TEXT, flno2 TEXT, mc TEXT, longmc TEXT, spgg TEXT, dw TEXT,
  jhj NUMERIC DEFAULT 0, dxj NUMERIC DEFAULT 0, pfj NUMERIC DEFAULT 0, lsj NUMERIC DEFAULT 0,
  hyj NUMERIC DEFAULT 0, hcj NUMERIC DEFAULT 0, psj NUMERIC DEFAULT 0, js NUMERIC DEFAULT 0,
  bzdw TEXT, bzq NUMERIC DEFAULT 0, mrcs TEXT, jjldq NUMERIC DEFAULT 0, mlldq NUMERIC DEFAULT 0,
  jjlpj NUMERIC DEFAULT 0, mllpj NUMERIC DEFAULT 0, jjltb NUMERIC DEFAULT 0, mlltb NUMERIC DEFAULT 0,
  bz TEXT, maxkc NUMERIC DEFAULT 0, minkc NUMERIC DEFAULT 0, maxdssl NUMERIC DEFAULT 0,
  mindssl NUMERIC DEFAULT 0, maxkcsl NUMERIC DEFAULT 0, minkcsl NUMERIC DEFAULT 0,
  sl NUMERIC DEFAULT 0, kcsl NUMERIC DEFAULT 0, dssl NUMERIC DEFAULT 0, jxsl NUMERIC DEFAULT 0,
  kcjx NUMERIC DEFAULT 0, bf NUMERIC DEFAULT 0, sl1 NUMERIC DEFAULT 0, dj1 NUMERIC DEFAULT 0,
  sl2 NUMERIC DEFAULT 0, dj2 NUMERIC DEFAULT 0, sl3 NUMERIC DEFAULT 0, dj3 NUMERIC DEFAULT 0,
  jxxs NUMERIC DEFAULT 0, jxth NUMERIC DEFAULT 0, thzs NUMERIC DEFAULT 0, lcid TEXT, bmid TEXT,
  gz TEXT, pjjhj NUMERIC DEFAULT 0, tbcb NUMERIC DEFAULT 0, maxjhj NUMERIC DEFAULT 0,
  minjhj NUMERIC DEFAULT 0, maxlsj NUMERIC DEFAULT 0, minlsj NUMERIC DEFAULT 0,
  maxhyj NUMERIC DEFAULT 0, minhyj NUMERIC DEFAULT 0, firstxs TEXT, prevxs TEXT, lastxs TEXT,
  firstjh TEXT, prevjh TEXT, lastjh TEXT, spzbj NUMERIC DEFAULT 0, spsx TEXT, ifly TEXT, iftj TEXT,
  ifth TEXT, ifcx TEXT, ifhzxs TEXT, ifkd TEXT, kdl NUMERIC DEFAULT 0, ifdcdz TEXT, ifjczk TEXT,
  zkc NUMERIC DEFAULT 0, ifxs TEXT, ifzy TEXT, ifsx TEXT, ifzz TEXT, ifyc TEXT, ifxjkxs TEXT,
  ifjf TEXT, ifcxjf TEXT, ifdb TEXT, bz1 TEXT, je1 NUMERIC DEFAULT 0, bz2 TEXT,
  je2 NUMERIC DEFAULT 0, ifdbcx TEXT, ifjjcx TEXT, bzbz1 TEXT, bzbz2 TEXT, ifdjw TEXT, onlyid TEXT,
  ifdel TEXT DEFAULT 'N', ifdz TEXT, zkccb NUMERIC DEFAULT 0, ifzs TEXT, ifglkc TEXT, ifdsljj TEXT, ifjexs TEXT,
  ifzdje TEXT, ifzdjg TEXT, cd TEXT, pp TEXT, fdl NUMERIC DEFAULT 0, fdje NUMERIC DEFAULT 0,
  tcl NUMERIC DEFAULT 0, ifycl TEXT, iftt TEXT, chgmode TEXT, chgtime TEXT, chgdate TEXT,
  PRIMARY KEY (no1, spno));
CREATE INDEX ix_sc0_bz ON sc0(bz, no1);
-- zsp0: the items of all stores (Scno ALL_), same columns as sc0.
CREATE TABLE zsp0 AS SELECT * FROM sc0 WHERE 0;
CREATE TABLE tmz (
  bz TEXT PRIMARY KEY, spno TEXT, dysl NUMERIC DEFAULT 0, yhje NUMERIC DEFAULT 0, ms TEXT, spgg TEXT,
  dw TEXT);
CREATE TABLE sky (
  sc TEXT, skj TEXT, sky TEXT, skymc TEXT, password TEXT, chgdate TEXT, ms TEXT, skystate TEXT);
CREATE TABLE zsp_flno2 (
  bz TEXT, id TEXT, flno TEXT);
CREATE TABLE card (
  id TEXT PRIMARY KEY, zf TEXT, sr TEXT);
-- spgroupmx: product groups (parentbz @CXGROUP); also the rows of spCxGroupTab and of
-- GlobalSaleS's group table.
CREATE TABLE spgroupmx (
  parentid TEXT, parentbz TEXT, spno TEXT);
-- xsfk: payments already made, for the duplicate order-number check.
CREATE TABLE xsfk (
  ny TEXT, ym TEXT, yy TEXT, sc TEXT, jqh TEXT, sky TEXT, lsh TEXT, ctime TEXT, chgdate TEXT,
  chgtime TEXT, onlyid TEXT, saleid TEXT, fkid TEXT, fkfs TEXT, fkxx TEXT, out_trade_no TEXT,
  trade_no TEXT, payer TEXT, backjeonlyid TEXT, paymode TEXT, vip TEXT, vipsx TEXT,
  fkje NUMERIC DEFAULT 0, zqje NUMERIC DEFAULT 0, otherj3 NUMERIC DEFAULT 0);
-- csta0/csta1: whole-sale promotions, header and detail rows (GlobalSaleS.SetDataTableV2).
CREATE TABLE csta0 (
  id TEXT, no1 TEXT, ny1 TEXT, ny2 TEXT, time1 TEXT, time2 TEXT, cxmode TEXT, spz TEXT, other1 TEXT,
  tjtype TEXT, je NUMERIC DEFAULT 0, dj NUMERIC DEFAULT 0, repeat TEXT, tabletype TEXT,
  selectrow NUMERIC DEFAULT 0);
CREATE TABLE csta1 (
  id TEXT, typename TEXT, idsp TEXT, lw TEXT, spz TEXT, je NUMERIC DEFAULT 0, isonce TEXT,
  ifmustselect TEXT, other1 TEXT, selectnum NUMERIC DEFAULT 0);
-- csttime: timed prices (XsSetInfo.cstTimeTab).
CREATE TABLE csttime (
  pid TEXT, spno TEXT, lwspno TEXT, ny1 TEXT, ny2 TEXT, mdz TEXT, lwno1 TEXT, t1 TEXT, t2 TEXT,
  spnomarkbz TEXT, ost1 TEXT, ost2 TEXT, ost3 TEXT, oje1 TEXT, je NUMERIC DEFAULT 0,
  cb NUMERIC DEFAULT 0, cbmode TEXT, jemode TEXT);
-- cst0/cst1: item promotions of CxCritical.Criticals. cst0 is the header: cxmode the mode
-- (本身降价, 其他降价, 整体优惠, 赠送, 第N个降价, 够数全降价, 够数变金额), cxlx its type, no1 the
-- stores (comma list, ''/ALL every store), ifvip 'Y' members only, isonce 'Y' the first group is one
-- pool of selectspz items per set. cst1 are its items: lx '0' the first group (cxsl per set starts
-- it), lx '1' the second group (discounted or given); cxjg the price (or amount), xpoint the unit
-- position a price belongs to.
CREATE TABLE cst0 (
  id TEXT, no1 TEXT, ny1 TEXT, ny2 TEXT, time1 TEXT, time2 TEXT, cxmode TEXT, cxlx TEXT,
  ifvip TEXT, isonce TEXT, selectspz NUMERIC DEFAULT 0);
CREATE TABLE cst1 (
  id TEXT, lx TEXT, spno TEXT, cxsl NUMERIC DEFAULT 0, cxjg NUMERIC DEFAULT 0,
  xpoint NUMERIC DEFAULT 0);
