-- LorraTix database (PostgreSQL): the tables, columns and functions the server and the slips use.
-- Text columns the code compares with '' are NOT NULL DEFAULT ''.
CREATE TABLE orderh (
  rno serial PRIMARY KEY, orderpid varchar(30) NOT NULL DEFAULT '', tblname varchar(30) NOT NULL DEFAULT '',
  tblno varchar(10) NOT NULL DEFAULT '', tblseq int NOT NULL DEFAULT 0, areano int NOT NULL DEFAULT 0,
  billtime varchar(20) NOT NULL DEFAULT '', checkno varchar(30) NOT NULL DEFAULT '', custtotal int NOT NULL DEFAULT 0,
  custcount01 int NOT NULL DEFAULT 0, custcount02 int NOT NULL DEFAULT 0, custcount03 int NOT NULL DEFAULT 0,
  custcount04 int NOT NULL DEFAULT 0, orderamt numeric(14,2) NOT NULL DEFAULT 0, orderdate date, opdate date,
  posid varchar(10) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '', servid varchar(20) NOT NULL DEFAULT '',
  storeid varchar(10) NOT NULL DEFAULT '', userid varchar(20) NOT NULL DEFAULT '',
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE orderi (
  rno serial PRIMARY KEY, orderpid varchar(30) NOT NULL DEFAULT '', orderdate date, ordertime varchar(8) NOT NULL DEFAULT '',
  orderuserid varchar(20) NOT NULL DEFAULT '', listno int NOT NULL DEFAULT 0, typeno int NOT NULL DEFAULT 0,
  itemcode varchar(30) NOT NULL DEFAULT '', itemname varchar(100) NOT NULL DEFAULT '', itemtype varchar(10) NOT NULL DEFAULT '',
  itemremark varchar(200) NOT NULL DEFAULT '', qty numeric(12,2) NOT NULL DEFAULT 0, price numeric(14,2) NOT NULL DEFAULT 0,
  amt numeric(14,2) NOT NULL DEFAULT 0, pricetype varchar(10) NOT NULL DEFAULT '', pricecap varchar(20) NOT NULL DEFAULT '',
  delmark varchar(10) NOT NULL DEFAULT '', kport varchar(30) NOT NULL DEFAULT '', kpmark varchar(10) NOT NULL DEFAULT '',
  ksmark varchar(10) NOT NULL DEFAULT '', refkptype varchar(30) NOT NULL DEFAULT '', refcheckno varchar(30) NOT NULL DEFAULT '',
  remark varchar(200) NOT NULL DEFAULT '', servtype varchar(10) NOT NULL DEFAULT '', posid varchar(10) NOT NULL DEFAULT '',
  storeid varchar(10) NOT NULL DEFAULT '', tblname varchar(30) NOT NULL DEFAULT '', tblseq int NOT NULL DEFAULT 0,
  availqty varchar(20) NOT NULL DEFAULT '', ctrlflag varchar(20) NOT NULL DEFAULT '', opdate date,
  userid varchar(20) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE po_h (
  rno serial PRIMARY KEY, orderno varchar(30) NOT NULL DEFAULT '', ordertype varchar(10) NOT NULL DEFAULT '',
  orderdate date, storeid varchar(10) NOT NULL DEFAULT '', posid varchar(10) NOT NULL DEFAULT '',
  sourceid varchar(20) NOT NULL DEFAULT '', status varchar(20) NOT NULL DEFAULT '', vipno varchar(30) NOT NULL DEFAULT '',
  custname varchar(60) NOT NULL DEFAULT '', tel1 varchar(30) NOT NULL DEFAULT '', tel2 varchar(30) NOT NULL DEFAULT '',
  addr varchar(200) NOT NULL DEFAULT '', areacode varchar(20) NOT NULL DEFAULT '', shipcustname varchar(60) NOT NULL DEFAULT '',
  shiptel1 varchar(30) NOT NULL DEFAULT '', shiptel2 varchar(30) NOT NULL DEFAULT '', shipaddr varchar(200) NOT NULL DEFAULT '',
  shipdate date, shiptime varchar(10) NOT NULL DEFAULT '', shipterm varchar(20) NOT NULL DEFAULT '',
  paytype varchar(20) NOT NULL DEFAULT '', amt numeric(14,2) NOT NULL DEFAULT 0, discount numeric(14,2) NOT NULL DEFAULT 0,
  miscamt numeric(14,2) NOT NULL DEFAULT 0, payedamt numeric(14,2) NOT NULL DEFAULT 0, invtype varchar(10) NOT NULL DEFAULT '',
  invmark varchar(10) NOT NULL DEFAULT '', invcustname varchar(60) NOT NULL DEFAULT '', ubno varchar(20) NOT NULL DEFAULT '',
  remark varchar(400) NOT NULL DEFAULT '', userid varchar(20) NOT NULL DEFAULT '', upduserid varchar(20) NOT NULL DEFAULT '',
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE po_i (
  rno serial PRIMARY KEY, orderno varchar(30) NOT NULL DEFAULT '', ordertype varchar(10) NOT NULL DEFAULT '',
  orderdate date, listno int NOT NULL DEFAULT 0, typeno int NOT NULL DEFAULT 0, typename varchar(60) NOT NULL DEFAULT '',
  itemcode varchar(30) NOT NULL DEFAULT '', itemname varchar(100) NOT NULL DEFAULT '', itemtype varchar(10) NOT NULL DEFAULT '',
  kptype varchar(30) NOT NULL DEFAULT '', qty numeric(12,2) NOT NULL DEFAULT 0, price numeric(14,2) NOT NULL DEFAULT 0,
  amt numeric(14,2) NOT NULL DEFAULT 0, pricetype varchar(10) NOT NULL DEFAULT '', pricecap varchar(20) NOT NULL DEFAULT '',
  delmark varchar(10) NOT NULL DEFAULT '', paytype varchar(20) NOT NULL DEFAULT '', areacode varchar(20) NOT NULL DEFAULT '',
  shipdate date, shiptime varchar(10) NOT NULL DEFAULT '', sourceid varchar(20) NOT NULL DEFAULT '',
  storeid varchar(10) NOT NULL DEFAULT '', posid varchar(10) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '',
  userid varchar(20) NOT NULL DEFAULT '', upduserid varchar(20) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE tblinfo (
  rno serial PRIMARY KEY, tblname varchar(30) NOT NULL DEFAULT '', status varchar(10) NOT NULL DEFAULT '',
  areano int NOT NULL DEFAULT 0, tblno varchar(10) NOT NULL DEFAULT '', tbltype varchar(10) NOT NULL DEFAULT '',
  seqcount int NOT NULL DEFAULT 0, remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE tblarea (
  rno serial PRIMARY KEY, areano int NOT NULL DEFAULT 0, remark varchar(200) NOT NULL DEFAULT '',
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE menutype (
  rno serial PRIMARY KEY, typeno int NOT NULL DEFAULT 0, typename varchar(60) NOT NULL DEFAULT '',
  remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE menuitem (
  rno serial PRIMARY KEY, typeno int NOT NULL DEFAULT 0, itemno int NOT NULL DEFAULT 0,
  itemname varchar(100) NOT NULL DEFAULT '', itemcode varchar(30) NOT NULL DEFAULT '', itemtype varchar(10) NOT NULL DEFAULT '',
  kptype varchar(30) NOT NULL DEFAULT '', ctrlflag varchar(20) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '',
  price1 numeric(14,2) NOT NULL DEFAULT 0, filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE callbell (
  rno serial PRIMARY KEY, calldate timestamp, tblname varchar(30) NOT NULL DEFAULT '', calldscp varchar(200) NOT NULL DEFAULT '',
  calltype varchar(10) NOT NULL DEFAULT '', posid varchar(10) NOT NULL DEFAULT '', doflag varchar(10) NOT NULL DEFAULT '',
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE xxparam (
  rno serial PRIMARY KEY, paramid varchar(60) NOT NULL DEFAULT '', paramvalue varchar(400) NOT NULL DEFAULT '',
  remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE xxno (
  rno serial PRIMARY KEY, nocode varchar(30) NOT NULL DEFAULT '', noby varchar(30) NOT NULL DEFAULT '',
  nonext int NOT NULL DEFAULT 1, filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE xxaplog (
  rno serial PRIMARY KEY, userid varchar(20) NOT NULL DEFAULT '', loginws varchar(60) NOT NULL DEFAULT '',
  progid varchar(60) NOT NULL DEFAULT '', actionid varchar(60) NOT NULL DEFAULT '', logmsg varchar(2000) NOT NULL DEFAULT '',
  remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE xxcode (
  rno serial PRIMARY KEY, codetype varchar(30) NOT NULL DEFAULT '', code varchar(30) NOT NULL DEFAULT '',
  dscp varchar(100) NOT NULL DEFAULT '', progcode varchar(60) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE ocheck (
  rno serial PRIMARY KEY, checkno varchar(30) NOT NULL DEFAULT '', checkdate date, checkamt numeric(14,2) NOT NULL DEFAULT 0,
  service numeric(14,2) NOT NULL DEFAULT 0, orderamt numeric(14,2) NOT NULL DEFAULT 0, tax numeric(14,2) NOT NULL DEFAULT 0,
  discount numeric(14,2) NOT NULL DEFAULT 0, deductamt numeric(14,2) NOT NULL DEFAULT 0, cashamt numeric(14,2) NOT NULL DEFAULT 0,
  payamt1 numeric(14,2) NOT NULL DEFAULT 0, payamt2 numeric(14,2) NOT NULL DEFAULT 0, payamt3 numeric(14,2) NOT NULL DEFAULT 0,
  payamt4 numeric(14,2) NOT NULL DEFAULT 0, paytype varchar(20) NOT NULL DEFAULT '', custtotal int NOT NULL DEFAULT 0,
  billtime varchar(20) NOT NULL DEFAULT '', custno varchar(30) NOT NULL DEFAULT '', servid varchar(20) NOT NULL DEFAULT '',
  userid varchar(20) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '', vipno varchar(30) NOT NULL DEFAULT '',
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE invoice (
  rno serial PRIMARY KEY, checkno varchar(30) NOT NULL DEFAULT '', invno varchar(20) NOT NULL DEFAULT '',
  delmark varchar(10) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '', bno varchar(20) NOT NULL DEFAULT '',
  cardtype varchar(20) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE txnlog_vcard (
  rno serial PRIMARY KEY, txnno varchar(30) NOT NULL DEFAULT '', vipno varchar(30) NOT NULL DEFAULT '',
  checkno varchar(30) NOT NULL DEFAULT '', txnname varchar(30) NOT NULL DEFAULT '', cardamt numeric(14,2) NOT NULL DEFAULT 0,
  balance numeric(14,2) NOT NULL DEFAULT 0, remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE cust (
  rno serial PRIMARY KEY, custno varchar(30) NOT NULL DEFAULT '', custname varchar(60) NOT NULL DEFAULT '',
  tel1 varchar(30) NOT NULL DEFAULT '', mobile varchar(30) NOT NULL DEFAULT '', billaddr1 varchar(200) NOT NULL DEFAULT '',
  billaddr2 varchar(200) NOT NULL DEFAULT '', remark varchar(200) NOT NULL DEFAULT '', remark1 varchar(200) NOT NULL DEFAULT '',
  goodthru date, tbonusamt numeric(14,2) NOT NULL DEFAULT 0, tpoint numeric(14,2) NOT NULL DEFAULT 0,
  filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE id_user (
  rno serial PRIMARY KEY, userid varchar(20) NOT NULL DEFAULT '', username varchar(60) NOT NULL DEFAULT '',
  userpwd varchar(60) NOT NULL DEFAULT '', grpid varchar(20) NOT NULL DEFAULT '', pwdupddate date,
  remark varchar(200) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

CREATE TABLE id_right (
  rno serial PRIMARY KEY, grpid varchar(20) NOT NULL DEFAULT '', progid varchar(60) NOT NULL DEFAULT '',
  rflag varchar(10) NOT NULL DEFAULT '', filedate timestamp DEFAULT now(), upddate timestamp);

-- The next number of a numbering key: 1 for a new key, then one more each call. The text form is
-- the key followed by the number, as "0000" above 999 and "-000" below.
CREATE FUNCTION getnonext(pnocode varchar, pnoby varchar, OUT pnonext int, OUT pnonextstr varchar) AS $$
BEGIN
  UPDATE xxno SET nonext = nonext + 1, upddate = now() WHERE nocode = pnocode AND noby = pnoby
    RETURNING nonext - 1 INTO pnonext;
  IF pnonext IS NULL THEN
    INSERT INTO xxno (nocode, noby, nonext) VALUES (pnocode, pnoby, 2);
    pnonext := 1;
  END IF;
  pnonextstr := pnoby || CASE WHEN pnonext > 999 THEN to_char(pnonext, 'FM0000') ELSE to_char(pnonext, 'FM"-"000') END;
END $$ LANGUAGE plpgsql;

-- SQL Server spellings that the program's SQL sends.
CREATE FUNCTION getdate() RETURNS timestamp AS $$ SELECT localtimestamp $$ LANGUAGE sql;
CREATE FUNCTION len(text) RETURNS int AS $$ SELECT length($1) $$ LANGUAGE sql;
