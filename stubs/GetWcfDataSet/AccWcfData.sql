-- Stand-in for the head office data server's database (GetWcfDataSet.AccWcfData): the tables its requests read and write.
-- Member cards (IC cards are registered here too). zf: Y valid, GS lost, ZF void, TY stopped; ny2: last day valid
-- (yyyy-MM-dd, '' = no end); pid: the card's business group (yw_group); syje, jf, sycs: money, points, uses left;
-- kl: payment password ('' = none); sr: birthday.
CREATE TABLE IF NOT EXISTS card (id TEXT PRIMARY KEY, mid TEXT NOT NULL DEFAULT '', mc TEXT NOT NULL DEFAULT '',
  tel TEXT NOT NULL DEFAULT '', kl TEXT NOT NULL DEFAULT '', sr TEXT NOT NULL DEFAULT '', zf TEXT NOT NULL DEFAULT 'Y',
  ny2 TEXT NOT NULL DEFAULT '', pid TEXT NOT NULL DEFAULT '', syje NUMERIC NOT NULL DEFAULT 0,
  jf NUMERIC NOT NULL DEFAULT 0, sycs NUMERIC NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS yw_group (id TEXT PRIMARY KEY, name TEXT NOT NULL DEFAULT '');
-- The business of a group. type names the kind before an optional ".": 积分 (valuefield spent earns valuemain points),
-- 支付/现金卡/代金 (pays from syje), 计次/领用/套餐 (package valuemain, one use of sycs), 价格 (the item's price column
-- valuemain, '' = hyj), 折扣 (valuemain: percent kept), 模式.结账模式 (pays at once); other1 Y: 价格/折扣 apply again.
CREATE TABLE IF NOT EXISTS yw_lists (pid TEXT NOT NULL, id TEXT NOT NULL, type TEXT NOT NULL DEFAULT '',
  je1 NUMERIC NOT NULL DEFAULT 0, value1 NUMERIC NOT NULL DEFAULT 0, valuefield NUMERIC NOT NULL DEFAULT 0,
  valuemain TEXT NOT NULL DEFAULT '', other1 TEXT NOT NULL DEFAULT '', PRIMARY KEY (pid, id));
-- Items excepted from (lw) or limited to (xz) the group's business entry id ('' = every entry): spno item codes,
-- flno categories (comma lists).
CREATE TABLE IF NOT EXISTS vip_lw_lists (pid TEXT NOT NULL, id TEXT NOT NULL DEFAULT '', spno TEXT NOT NULL DEFAULT '',
  flno TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS vip_xz_lists (pid TEXT NOT NULL, id TEXT NOT NULL DEFAULT '', spno TEXT NOT NULL DEFAULT '',
  flno TEXT NOT NULL DEFAULT '');
-- Packages: a 领用/计次/套餐 entry names one in valuemain (parentid); row id gives item spno at price jg; ishaveson Y:
-- the row may be swapped for one of its vip_spgroupmx2 rows (pid = that row's id).
CREATE TABLE IF NOT EXISTS vip_spgroupmx (parentid TEXT NOT NULL, id TEXT NOT NULL, spno TEXT NOT NULL DEFAULT '',
  jg NUMERIC NOT NULL DEFAULT 0, ishaveson TEXT NOT NULL DEFAULT 'N', PRIMARY KEY (parentid, id));
CREATE TABLE IF NOT EXISTS vip_spgroupmx2 (pid TEXT NOT NULL, spno TEXT NOT NULL DEFAULT '', jg NUMERIC NOT NULL DEFAULT 0);
-- Advanced points of a group (used instead of its 积分 entry's rate when it has any rule): rule id earns jfds points for
-- each jfje spent on the items it takes, from day ny1 to ny2 (yyyy-MM-dd) between time1 and time2 (HH:mm:ss) while
-- stop is 'run', in the stores of mdz_use but not of mdz_lw. jf_type_check says how items are taken: F by the item
-- field jf_type (SPNO, NO1, MRCS, GZ, FLNO) in bh_lists, U by kind (jf_type ALL, FLNO2 …), GROUP by the item group
-- bh_lists, ZF/USER by payment. vip_jf_lw: rules whose items earn nothing; vip_jf_fb: rule id earns jffb times.
CREATE TABLE IF NOT EXISTS vip_jf_use (pid TEXT NOT NULL, id TEXT NOT NULL, jf_type TEXT NOT NULL DEFAULT '',
  jf_type_check TEXT NOT NULL DEFAULT '', bh_lists TEXT NOT NULL DEFAULT '', jfje NUMERIC NOT NULL DEFAULT 1,
  jfds NUMERIC NOT NULL DEFAULT 0, ny1 TEXT NOT NULL DEFAULT '', ny2 TEXT NOT NULL DEFAULT '9999-12-31',
  time1 TEXT NOT NULL DEFAULT '00:00:00', time2 TEXT NOT NULL DEFAULT '23:59:59', stop TEXT NOT NULL DEFAULT 'run',
  mdz_use TEXT NOT NULL DEFAULT '', mdz_lw TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS vip_jf_lw (pid TEXT NOT NULL, id TEXT NOT NULL, jf_type TEXT NOT NULL DEFAULT '',
  jf_type_check TEXT NOT NULL DEFAULT '', bh_lists TEXT NOT NULL DEFAULT '', ny1 TEXT NOT NULL DEFAULT '',
  ny2 TEXT NOT NULL DEFAULT '9999-12-31', time1 TEXT NOT NULL DEFAULT '00:00:00', time2 TEXT NOT NULL DEFAULT '23:59:59',
  stop TEXT NOT NULL DEFAULT 'run', mdz_use TEXT NOT NULL DEFAULT '', mdz_lw TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS vip_jf_fb (pid TEXT NOT NULL, id TEXT NOT NULL, jffb NUMERIC NOT NULL DEFAULT 1);
-- Tickets (scanned as Q/O followed by the id): zt Y valid, N invalid; pid: their business group.
CREATE TABLE IF NOT EXISTS vip_pq_lists (id TEXT PRIMARY KEY, zt TEXT NOT NULL DEFAULT 'Y', pid TEXT NOT NULL DEFAULT '');
-- Top-ups: No1 store, ny business date, sx pay mode, xz kind (JE/CS/JF), syje/bcje/bchje before/amount/after,
-- blr till, czy cashier.
CREATE TABLE IF NOT EXISTS bccard (No1 TEXT NOT NULL DEFAULT '', ny TEXT NOT NULL DEFAULT '', sx TEXT NOT NULL DEFAULT '',
  id TEXT NOT NULL DEFAULT '', mid TEXT NOT NULL DEFAULT '', mc TEXT NOT NULL DEFAULT '', xz TEXT NOT NULL DEFAULT '',
  syje NUMERIC NOT NULL DEFAULT 0, bcje NUMERIC NOT NULL DEFAULT 0, bchje NUMERIC NOT NULL DEFAULT 0,
  ctime TEXT NOT NULL DEFAULT '', blr TEXT NOT NULL DEFAULT '', czy TEXT NOT NULL DEFAULT '', cs NUMERIC NOT NULL DEFAULT 1,
  ifdel TEXT NOT NULL DEFAULT 'N', ifdelyy TEXT NOT NULL DEFAULT '', onlyid TEXT PRIMARY KEY);
-- Items a member can take for points (jf points each, sl in stock).
CREATE TABLE IF NOT EXISTS vip_jfdh (spno TEXT PRIMARY KEY, mc TEXT NOT NULL DEFAULT '', jf NUMERIC NOT NULL DEFAULT 0,
  sl NUMERIC NOT NULL DEFAULT 0);
-- Redemption documents made at head office, scanned at the till: member vipid gives jf points for sl of item spno
-- (mc); zt N open, Y redeemed.
CREATE TABLE IF NOT EXISTS vip_jfdh_dj (id TEXT PRIMARY KEY, vipid TEXT NOT NULL DEFAULT '', spno TEXT NOT NULL DEFAULT '',
  mc TEXT NOT NULL DEFAULT '', sl NUMERIC NOT NULL DEFAULT 1, jf NUMERIC NOT NULL DEFAULT 0, zt TEXT NOT NULL DEFAULT 'N');
-- Points redeemed (VipSubJfDh) and the card movements of member checkouts (VipJzSub), by request id.
CREATE TABLE IF NOT EXISTS vip_jfdh_log (onlyid TEXT NOT NULL, sc TEXT, skj TEXT, sky TEXT, ny TEXT, vipid TEXT,
  spno TEXT, usesl NUMERIC, usejf NUMERIC);
CREATE TABLE IF NOT EXISTS vip_jz_sub (onlyid TEXT NOT NULL, sc TEXT, skj TEXT, sky TEXT, ny TEXT, lsh TEXT, mode TEXT,
  tag TEXT, pid TEXT, ywlistid TEXT, vipid TEXT, viptype TEXT, je NUMERIC, je1 NUMERIC);
-- Activities (vou_mode 红包/代金券/抢购/秒杀, tj_je the spend needed), their vouchers (zt Y free, L taken by a till's
-- sale, U used) and their conditions.
CREATE TABLE IF NOT EXISTS vou (id TEXT PRIMARY KEY, vou_mode TEXT NOT NULL DEFAULT '代金券', tj_je NUMERIC NOT NULL DEFAULT 0,
  ms TEXT NOT NULL DEFAULT '', je NUMERIC NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS vou_list (pid TEXT NOT NULL, id TEXT PRIMARY KEY, p_id TEXT NOT NULL DEFAULT '',
  fans_id TEXT NOT NULL DEFAULT '', spno TEXT NOT NULL DEFAULT '', new_price NUMERIC NOT NULL DEFAULT 0,
  order_sl NUMERIC NOT NULL DEFAULT 0, xs_info TEXT NOT NULL DEFAULT '', zt TEXT NOT NULL DEFAULT 'Y',
  sc TEXT NOT NULL DEFAULT '', skj TEXT NOT NULL DEFAULT '', lsh TEXT NOT NULL DEFAULT '', je NUMERIC NOT NULL DEFAULT 0,
  onlyid TEXT NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS vou_tj (pid TEXT NOT NULL, mode TEXT NOT NULL DEFAULT '', id TEXT NOT NULL DEFAULT '');
-- Kargo cards to activate: zt N waiting, Y active; ms: the slip printed on activation ({id} = the card).
CREATE TABLE IF NOT EXISTS kargo (id TEXT PRIMARY KEY, zt TEXT NOT NULL DEFAULT 'N', ms TEXT NOT NULL DEFAULT '',
  sc TEXT NOT NULL DEFAULT '', ny TEXT NOT NULL DEFAULT '', ctime TEXT NOT NULL DEFAULT '');
-- Controlled discounts (GetSeekZVip 折扣控制): store sc ('' = every store) may give discounts of mode zk_mode (the sale
-- state's name, e.g. DPBFBZK).
CREATE TABLE IF NOT EXISTS zk_kz (sc TEXT NOT NULL DEFAULT '', zk_mode TEXT NOT NULL);
-- Payment lines the tills have sent (ny business date, out_trade_no the gateway's order number), asked by 3PAY.SEEK_OD_HAVE.
CREATE TABLE IF NOT EXISTS xsfk (ny TEXT NOT NULL DEFAULT '', out_trade_no TEXT NOT NULL DEFAULT '');
