-- AppraisalMessenger's database on MariaDB: the tables and the procedures the service calls.
-- Loading it again keeps the data and replaces the procedures.

CREATE TABLE IF NOT EXISTS dealers (
  dealercode VARCHAR(20) PRIMARY KEY,
  dealerid VARCHAR(20) NULL,
  blackgold INT NOT NULL DEFAULT 0,
  dname VARCHAR(100), dcertificatelogo VARCHAR(255), daddress1 VARCHAR(100), dcity VARCHAR(50),
  dstate VARCHAR(20), dzip VARCHAR(10), dphone VARCHAR(30), dendoklink VARCHAR(255),
  dsalescontact1 VARCHAR(100), dsalescontact2 VARCHAR(100), dsalescontact3 VARCHAR(100),
  dsalescontact4 VARCHAR(100), dsalescontact5 VARCHAR(100), dsalescontact6 VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS dealeremail (
  dealercode VARCHAR(20) PRIMARY KEY,
  emailtocertificate VARCHAR(255), emailfromcertificate VARCHAR(255),
  emailbcccertificate VARCHAR(255), emailcertificatesubject VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS spanishprofiles (
  dealercode VARCHAR(20) PRIMARY KEY,
  leadfromaddress VARCHAR(255), leadsubject VARCHAR(255),
  appraisalfromaddress VARCHAR(255), appraisalsubject VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS trades (
  transid VARCHAR(20) PRIMARY KEY,
  dealercode VARCHAR(20) NOT NULL, origdealercode VARCHAR(20),
  createddate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  expires DATETIME NOT NULL DEFAULT '1900-01-01',
  checkemail VARCHAR(255), invalidstatus INT NOT NULL DEFAULT 0,
  cartype VARCHAR(10), kickout2 VARCHAR(10), kickmsg VARCHAR(255), invalidmsg VARCHAR(255),
  zip VARCHAR(10), price DECIMAL(12,2) NOT NULL DEFAULT 0, higherprice DECIMAL(12,2) NOT NULL DEFAULT 0,
  name VARCHAR(50), lastname VARCHAR(50), staddress VARCHAR(100),
  phone VARCHAR(20), phoneext VARCHAR(10), phone1 VARCHAR(20), phone1ext VARCHAR(10), email VARCHAR(100),
  year VARCHAR(4), make VARCHAR(50), model VARCHAR(50), style VARCHAR(100), color VARCHAR(50),
  miles VARCHAR(10), series VARCHAR(50), engine VARCHAR(50), bbgroup VARCHAR(50),
  newyear VARCHAR(4), newmake VARCHAR(50), newmodel VARCHAR(50), newstyle VARCHAR(100), newcolor VARCHAR(50),
  certifno VARCHAR(20), spanish BOOLEAN NOT NULL DEFAULT 0,
  appraisalsent INT NOT NULL DEFAULT 0, promoted INT NOT NULL DEFAULT 0, leadcopystatus INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS tradeequipment (transid VARCHAR(20), seq INT, name VARCHAR(100));
CREATE TABLE IF NOT EXISTS standardoptions (year VARCHAR(4), bbgroup VARCHAR(50), name VARCHAR(100));
CREATE TABLE IF NOT EXISTS condreports (
  transid VARCHAR(20), spanish BOOLEAN NOT NULL DEFAULT 0, seq INT,
  area VARCHAR(50), part VARCHAR(50), description VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS pageconfig (dealercode VARCHAR(20), page VARCHAR(20), seq INT, caption TEXT);
CREATE TABLE IF NOT EXISTS pageuicontrols (dealerid VARCHAR(20), page VARCHAR(20), languageid INT, seq INT, caption TEXT);
CREATE TABLE IF NOT EXISTS appointments (transid VARCHAR(20) PRIMARY KEY, selecteddate DATETIME);
CREATE TABLE IF NOT EXISTS appointmentcontrols (dealercode VARCHAR(20), languageid INT, caption TEXT);
CREATE TABLE IF NOT EXISTS dealerweblinks (dealercode VARCHAR(20), linktype INT, linkurl VARCHAR(255));
CREATE TABLE IF NOT EXISTS dealerlinkcontrols (dealercode VARCHAR(20), linktype INT, caption TEXT);
-- gm = 1: the GM message of that OEM code.
CREATE TABLE IF NOT EXISTS oempromos (oem VARCHAR(10), gm BOOLEAN NOT NULL DEFAULT 0, promohtml TEXT);
CREATE TABLE IF NOT EXISTS dealerpromos (
  promoid INT AUTO_INCREMENT PRIMARY KEY, dealercode VARCHAR(20),
  TradeinYear VARCHAR(50), TradeinMake VARCHAR(50), TradeinModel VARCHAR(50),
  NewYear VARCHAR(50), NewMake VARCHAR(50), NewModel VARCHAR(50), promohtml TEXT,
  active BOOLEAN NOT NULL DEFAULT 1, promodatefrom DATETIME NULL, promodateto DATETIME NULL, DynamicURLs INT NULL
);
CREATE TABLE IF NOT EXISTS promosections (promoid INT, seq INT, sectionhtml TEXT);
-- brand is FORD, LINCOLN or MERCURY.
CREATE TABLE IF NOT EXISTS modelurls (
  brand VARCHAR(10), model VARCHAR(50),
  URL1 VARCHAR(255), URL2 VARCHAR(255), URL3 VARCHAR(255), URL4 VARCHAR(255), URL5 VARCHAR(255)
);

DELIMITER //

-- p_days: how many days back a trade whose certificate has not been mailed is still picked up.
CREATE OR REPLACE PROCEDURE stp_Appr_FindRecsForAppraisals(p_days INT)
SELECT dealercode, origdealercode, transid AS Transid, createddate, checkemail, invalidstatus
FROM trades WHERE appraisalsent = 0 AND createddate >= NOW() - INTERVAL p_days DAY ORDER BY createddate, transid //

CREATE OR REPLACE PROCEDURE stp_ldas_GetTradeRecord(p_transid VARCHAR(20))
SELECT t.*, d.dname, d.dcertificatelogo, d.daddress1, d.dcity, d.dstate, d.dzip, d.dphone, d.dendoklink,
  d.dsalescontact1, d.dsalescontact2, d.dsalescontact3, d.dsalescontact4, d.dsalescontact5, d.dsalescontact6
FROM trades t JOIN dealers d ON d.dealercode = t.dealercode WHERE t.transid = p_transid //

CREATE OR REPLACE PROCEDURE stp_etradein_getTradeEquipment(p_transid VARCHAR(20))
SELECT name FROM tradeequipment WHERE transid = p_transid ORDER BY seq //

CREATE OR REPLACE PROCEDURE sp_pe_GetOptions(p_year VARCHAR(4), p_group VARCHAR(50))
SELECT name FROM standardoptions WHERE year = p_year AND bbgroup = p_group //

CREATE OR REPLACE PROCEDURE stp_ldas_ProcessCondRep(p_transid VARCHAR(20), p_spanish INT)
SELECT area AS Area, part AS Part, description AS Description FROM condreports
WHERE transid = p_transid AND spanish = p_spanish ORDER BY area, seq //

CREATE OR REPLACE PROCEDURE stp_appr_ReadSpanishProfile(p_transid VARCHAR(20))
SELECT s.leadfromaddress, s.leadsubject, s.appraisalfromaddress, s.appraisalsubject
FROM spanishprofiles s JOIN trades t ON t.dealercode = s.dealercode WHERE t.transid = p_transid //

CREATE OR REPLACE PROCEDURE stp_appr_CheckDealerUsesBlackGold(p_dealercode VARCHAR(20), p_transid VARCHAR(20))
SELECT COALESCE((SELECT blackgold FROM dealers WHERE dealercode = p_dealercode), 0) AS BlackGold,
  COALESCE((SELECT dealerid FROM dealers WHERE dealercode = p_dealercode), '') AS DealerID //

CREATE OR REPLACE PROCEDURE stp_etradein_getPageUIControls(p_dealerid VARCHAR(20), p_page VARCHAR(20), p_language INT)
SELECT caption FROM pageuicontrols WHERE dealerid = p_dealerid AND page = p_page AND languageid = p_language ORDER BY seq //

CREATE OR REPLACE PROCEDURE stp_appr_ReadPageconfig(p_transid VARCHAR(20), p_page VARCHAR(20))
SELECT p.caption FROM pageconfig p JOIN trades t ON t.dealercode = p.dealercode
WHERE t.transid = p_transid AND p.page = p_page ORDER BY p.seq //

CREATE OR REPLACE PROCEDURE stp_etradein_getAppointmentInfo(p_transid VARCHAR(20))
SELECT selecteddate FROM appointments WHERE transid = p_transid //

CREATE OR REPLACE PROCEDURE stp_appr_getAppointmentControl(p_dealercode VARCHAR(20), p_language INT)
SELECT caption FROM appointmentcontrols WHERE dealercode = p_dealercode AND languageid = p_language //

CREATE OR REPLACE PROCEDURE stp_etradein_getDealerWebLinks(p_dealercode VARCHAR(20), p_linktype INT)
SELECT linkurl FROM dealerweblinks WHERE dealercode = p_dealercode AND linktype = p_linktype //

CREATE OR REPLACE PROCEDURE stp_appr_GetDealerLinksControlHTML(p_dealercode VARCHAR(20), p_linktype INT)
SELECT caption FROM dealerlinkcontrols WHERE dealercode = p_dealercode AND linktype = p_linktype //

CREATE OR REPLACE PROCEDURE stp_appr_GetOEMPromoMsg(p_oem VARCHAR(10), p_transid VARCHAR(20))
SELECT o.promohtml AS PromoHTML FROM oempromos o JOIN trades t ON t.transid = p_transid
WHERE o.oem = p_oem AND o.gm = 0 //

CREATE OR REPLACE PROCEDURE stp_appr_GetGMPromoMsg(p_oem VARCHAR(10), p_transid VARCHAR(20))
SELECT o.promohtml AS PromoHTML FROM oempromos o JOIN trades t ON t.transid = p_transid
WHERE o.oem = p_oem AND o.gm = 1 //

CREATE OR REPLACE PROCEDURE stp_appr_getPromoDealers(p_dealercode VARCHAR(20))
SELECT promoid, TradeinYear, TradeinMake, TradeinModel, NewYear, NewMake, NewModel, promohtml,
  active, promodatefrom, promodateto, DynamicURLs
FROM dealerpromos WHERE dealercode = p_dealercode ORDER BY promoid //

CREATE OR REPLACE PROCEDURE stp_appr_getPromoSections(p_promoid INT)
SELECT sectionhtml FROM promosections WHERE promoid = p_promoid ORDER BY seq //

CREATE OR REPLACE PROCEDURE stp_appr_getFordModelsURLs(p_model VARCHAR(50))
SELECT URL1, URL2, URL3, URL4, URL5 FROM modelurls WHERE brand = 'FORD' AND model = p_model //

CREATE OR REPLACE PROCEDURE stp_appr_getLincolnModelsURLs(p_model VARCHAR(50))
SELECT URL1, URL2, URL3, URL4, URL5 FROM modelurls WHERE brand = 'LINCOLN' AND model = p_model //

CREATE OR REPLACE PROCEDURE stp_appr_getMercuryModelsURLs(p_model VARCHAR(50))
SELECT URL1, URL2, URL3, URL4, URL5 FROM modelurls WHERE brand = 'MERCURY' AND model = p_model //

CREATE OR REPLACE PROCEDURE stp_appr_UpdateTradePromotion(p_transid VARCHAR(20))
UPDATE trades SET promoted = 1 WHERE transid = p_transid //

CREATE OR REPLACE PROCEDURE stp_appr_GetEmailToFields(p_dealercode VARCHAR(20))
SELECT emailtocertificate, emailfromcertificate, emailbcccertificate, emailcertificatesubject
FROM dealeremail WHERE dealercode = p_dealercode //

CREATE OR REPLACE PROCEDURE stp_appr_UpdateAppraisalFlags(p_transid VARCHAR(20), p_sent INT)
UPDATE trades SET appraisalsent = p_sent WHERE transid = p_transid //

CREATE OR REPLACE PROCEDURE stp_appr_UpdateLeadCopyStatus(p_transid VARCHAR(20), p_status INT)
UPDATE trades SET leadcopystatus = p_status WHERE transid = p_transid //

DELIMITER ;
