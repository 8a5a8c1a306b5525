-- Tables, columns and sequences that LORVATIA's SQL uses. Dates and times written by the code
-- are Thai-calendar text (yyyyMMdd, hh24miss); "date" columns hold a date and time.

-- officers, members, patrons
CREATE TABLE lib_ptofficer (officerid numeric PRIMARY KEY, username varchar(100), password varchar(100), lockflag numeric, offgrpid numeric, officerstatus numeric, memberid numeric);
CREATE TABLE lib_ptmember (memberid numeric PRIMARY KEY, fnamethai varchar(200), lnamethai varchar(200), fnameeng varchar(200), lnameeng varchar(200), picpath varchar(500));
CREATE TABLE lib_pttype (pttypeid numeric PRIMARY KEY);
CREATE TABLE lib_ptuser (userid numeric PRIMARY KEY, memberid numeric, pttypeid numeric, locationid numeric);
CREATE TABLE lib_useronline (useronlineid numeric PRIMARY KEY, officerid numeric, ipaddress varchar(50), logintypeid numeric, note varchar(500), logindate date DEFAULT sysdate(), logoffdate date);
CREATE TABLE lib_officerapp (appid numeric PRIMARY KEY, appname varchar(200));
CREATE TABLE lib_parameter (key varchar(100) PRIMARY KEY, value varchar(4000));
CREATE TABLE lib_picparameter (parameterid numeric PRIMARY KEY, picprotocal varchar(20), serveraddr varchar(200), folderpath varchar(500), picusername varchar(100), picpassword varchar(100));

-- catalogue
CREATE TABLE lib_bibinfo (bibid varchar(20) PRIMARY KEY, title varchar(4000), author varchar(1000), mattypeid numeric);
CREATE TABLE lib_bibdirdf (bibid varchar(20), tagid varchar(10), subfield varchar(4000));
CREATE TABLE v_bib008bk (bibid varchar(20), formofitem_23 varchar(10), natureofcontents_2427 varchar(10));
CREATE TABLE v_bib008cr (bibid varchar(20), formofitem_23 varchar(10));
CREATE TABLE lib_location (locationid numeric PRIMARY KEY, locationinitial varchar(50), locationnamethai varchar(200));
CREATE TABLE lib_collection (collectionid numeric PRIMARY KEY, collectionname varchar(200));
CREATE TABLE lib_itemstatus (itemstatusid numeric PRIMARY KEY, itemstatusname varchar(200));
CREATE TABLE lib_itemclassgrp (grpid numeric PRIMARY KEY);
CREATE TABLE lib_itemclass (itemclassid numeric PRIMARY KEY, itemclassname varchar(200), ddstatus numeric, grpid numeric);
CREATE TABLE lib_itemclassgrpoccup (grpid numeric, maxcirnum numeric, locationid numeric, pttypeid numeric);
CREATE TABLE lib_ptpolicy (itemclassid numeric, maxoccup numeric, locationid numeric, pttypeid numeric);
CREATE TABLE lib_item (itemid numeric PRIMARY KEY, barcode varchar(50), bibid varchar(20), unit varchar(100), copy numeric, callno varchar(200), itemclassid numeric, locationid numeric, collectionid numeric, itemstatusid numeric);
CREATE TABLE lib_itemlabel (itemid numeric, callno varchar(200));
CREATE TABLE lib_srlmarcholding (holdingid numeric PRIMARY KEY, locationid numeric, bibid varchar(20), leader varchar(100));
CREATE TABLE lib_srltaglist (holdingid numeric, tagid varchar(10), subfield varchar(4000));
CREATE TABLE lib_srljfilter (jmarcid varchar(20) PRIMARY KEY, title varchar(4000));
CREATE TABLE lib_opacsuggest (bibid varchar(20), title varchar(4000), countbib numeric, countuser numeric, stype varchar(10), sorder numeric, isbnissn varchar(100), lang varchar(20), sdatetime date);

-- circulation
CREATE TABLE lib_circulation (cirid numeric PRIMARY KEY, itemid numeric, userid numeric, checkoutdate varchar(20), duedate varchar(20), returndate varchar(20), cirflag numeric, cirnote varchar(500));
CREATE TABLE lib_cirpaymenttype (cpid numeric PRIMARY KEY, cpname varchar(200));
CREATE TABLE lib_cirtransac (invoiceid varchar(20), cirid numeric, userid numeric, cpid numeric, transacdate varchar(8), transactime varchar(6), realpaymoney numeric(12,2));
CREATE TABLE lib_ciritemrequest (itemid numeric, userid numeric, informdate varchar(8), requestflag numeric, requestdate varchar(8), requesttime varchar(6));
CREATE TABLE lib_itembringout (barcode varchar(50), itembringoutdate varchar(8), itembringouttime varchar(6), gate varchar(100));

-- acquisition
CREATE SEQUENCE lib_acqsuggestion_seq;
CREATE TABLE lib_acqsuggestion (sgid numeric PRIMARY KEY DEFAULT nextval('lib_acqsuggestion_seq'), sgtitle varchar(4000), sgauthor varchar(1000), sgisbn varchar(100), sgpublisher numeric, sgprice varchar(50), sgquantity numeric, sgdate varchar(8), sgtime varchar(6), sgrepeatflag varchar(10), sgrepeatnote varchar(1000), sgstatus numeric, sgreason varchar(4000), suggestuserid numeric, prioid numeric, confirmflag numeric);
CREATE SEQUENCE lib_acqedbsuggest_seq;
CREATE TABLE lib_acqedbsuggest (esgid numeric PRIMARY KEY, esgtitle varchar(4000), esgdescription varchar(4000), esgvdid varchar(50), esglink varchar(4000), esgdate varchar(8), esgtime varchar(6), esgstatus numeric, suggestuserid numeric, esgreason varchar(4000), esgrepeatflag varchar(10), esgrepeatnote varchar(1000));
CREATE TABLE lib_acqvendor (vdid numeric PRIMARY KEY, vdnameth varchar(500), vdnameeng varchar(500));
CREATE TABLE lib_acqprocessstatus (pcsid numeric PRIMARY KEY, pcsdetailthai varchar(500));
CREATE TABLE lib_acqrecord (acqrecid numeric PRIMARY KEY, title varchar(4000), quantity numeric, userid varchar(50), acqrecstatusid numeric, createdate varchar(8), createtime varchar(6));
CREATE TABLE lib_acqrecprecate (acqrecid numeric, itemid numeric);

-- old document delivery
CREATE SEQUENCE lib_ddrequest_seq;
CREATE TABLE lib_ddlocation (ddlocationid numeric PRIMARY KEY, ddlocationstatus numeric);
CREATE TABLE lib_ddrequest (ddreqid numeric PRIMARY KEY DEFAULT nextval('lib_ddrequest_seq'), userid numeric, itemid numeric, ddreqdate varchar(8), ddreqtime varchar(6), ddlocationid numeric, ddreqstatus numeric);
CREATE TABLE lib_ddcosttype (ddcosttypeid numeric PRIMARY KEY, ddcosttype varchar(200), ddcosttyperate numeric, ddcosttypeactive numeric);
CREATE TABLE lib_ddprivilege (pttypeid numeric, maxdelivery numeric, ddlevelid numeric);

-- addresses
CREATE TABLE lib_addprovince (provinceid numeric PRIMARY KEY, provincename varchar(200));
CREATE TABLE lib_adddistrict (districtid numeric PRIMARY KEY, districtname varchar(200), provinceid numeric);
CREATE TABLE lib_addpostcode (postcode varchar(10), districtid numeric);

-- document delivery
CREATE TABLE lib_nddcontact (userid numeric PRIMARY KEY, address varchar(1000), provinceid numeric, districtid numeric, postcode varchar(10), tel varchar(50), email varchar(200), pointid numeric);
CREATE TABLE lib_nddtype (ddtypeid numeric PRIMARY KEY, ddtypenamethai varchar(200), ddtypenameeng varchar(200), statusid numeric, defaultcost numeric);
CREATE TABLE lib_nddrequesttype (ddreqtypeid numeric PRIMARY KEY, ddreqtype varchar(200), ddreqtypedesc varchar(1000), statusid numeric, ddagreement varchar(4000), costrate numeric, maxtotalcost numeric, maxrequest numeric);
CREATE TABLE lib_nddlocation (locationid numeric PRIMARY KEY, mainlibflag numeric, shippingcost numeric, homedelflag numeric, pointdelflag numeric, filedelflag numeric, duedateflag numeric);
CREATE TABLE lib_ndditemclass (itemclassid numeric PRIMARY KEY, realitemflag numeric, copyflag numeric, fileflag numeric);
CREATE TABLE lib_nddcollection (collectionid numeric PRIMARY KEY, realitemflag numeric, copyflag numeric, fileflag numeric);
CREATE TABLE lib_nddpatrontype (patrontypeid numeric PRIMARY KEY);
CREATE TABLE lib_nddbasket (ddinbasketid numeric PRIMARY KEY, ddformat numeric(2), page varchar(200), copynum numeric, fee numeric, inbasketst numeric, userid numeric, locationid numeric, itemid numeric, jmarcid varchar(20), mattypeid numeric);
CREATE SEQUENCE lib_nddrequest_seq;
CREATE TABLE lib_nddrequest (requestid numeric PRIMARY KEY DEFAULT nextval('lib_nddrequest_seq'), requestcode varchar(20),
  requestdate varchar(8) DEFAULT to_char(sysdate(), 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA'''), requesttime varchar(6) DEFAULT to_char(sysdate(), 'hh24miss'),
  deliverydate varchar(8), deliverytime varchar(8), requeststatus numeric, rqcurrentprocess numeric, address varchar(1000), districtid numeric, provinceid numeric, postcode varchar(10),
  sendfileemail varchar(200), tel varchar(50), pointid numeric, pointname varchar(500), mappath varchar(1000), pointdelvdate varchar(8), pointdelvtime varchar(8), shippingcost numeric,
  totalcost numeric, paymentstatus numeric, paymentevidencepath varchar(1000), userid numeric, ddtypeid numeric, locationid numeric, logisticcompid numeric, officernote varchar(4000), changeflag numeric DEFAULT 0);
CREATE SEQUENCE lib_nddreqitem_seq;
CREATE TABLE lib_nddreqitem (rditemid numeric PRIMARY KEY DEFAULT nextval('lib_nddreqitem_seq'), requestid numeric, ddreqtypeid numeric, page varchar(200), copynum numeric, feeprice numeric, rdstatus numeric, rdcurrentprocess numeric, itemid numeric, jmarcid varchar(20), mattypeid numeric, cirid numeric, changeflag numeric DEFAULT 0);
CREATE TABLE lib_nddreqhistory (requestid numeric, userflag numeric, actpersonid numeric, condid numeric,
  hisdate varchar(8) DEFAULT to_char(sysdate(), 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA'''), histime varchar(6) DEFAULT to_char(sysdate(), 'hh24miss'));
CREATE TABLE lib_ndditemhistory (rditemid numeric, userflag numeric, actid numeric, actpersonid numeric,
  hisdate varchar(8) DEFAULT to_char(sysdate(), 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA'''), histime varchar(6) DEFAULT to_char(sysdate(), 'hh24miss'));
CREATE TABLE lib_nddreqcondition (condid numeric PRIMARY KEY, action varchar(500), reqprocessid numeric);
CREATE TABLE lib_nddreqprocess (reqprocessid numeric PRIMARY KEY, reqprocess varchar(500), remarkstatus numeric);
-- the code names these columns two ways: processid/ddprocessid, actdetail/ddactdetail
CREATE TABLE lib_nddprocess (processid numeric PRIMARY KEY, actdetail varchar(500), displaytext varchar(500), editflag numeric, deleteflag numeric,
  ddprocessid numeric GENERATED ALWAYS AS (processid) STORED, ddactdetail varchar(500) GENERATED ALWAYS AS (actdetail) STORED);
-- and these: pointid/ddpointid, pointname/ddpointname
CREATE TABLE lib_nddpoint (pointid numeric PRIMARY KEY, pointname varchar(500), pointtype numeric, mappath varchar(1000), status numeric,
  ddpointid numeric GENERATED ALWAYS AS (pointid) STORED, ddpointname varchar(500) GENERATED ALWAYS AS (pointname) STORED);
CREATE TABLE lib_nddpointlink (pointid numeric, locationid numeric, dayofweek numeric, pointtime varchar(10));
CREATE TABLE lib_nddpointschedule (ddpointid numeric, dayofweek numeric, deliverytime varchar(10));
CREATE SEQUENCE lib_nddpointdeliver_seq;
CREATE TABLE lib_nddpointdeliver (deliverid numeric PRIMARY KEY, officerid numeric, userid numeric, pointid numeric, deliverdate varchar(8), delivertime varchar(8), status numeric, requestid numeric, delivertype numeric, signature varchar(1000));
CREATE TABLE lib_nddlogisticcomp (logisticcompid numeric PRIMARY KEY, logisticcompname varchar(500), trackinglink varchar(1000));
CREATE TABLE lib_nddrecord (ddrecid numeric PRIMARY KEY, userid numeric, itemid numeric, ddrecstatus numeric, requestdate varchar(8), requesttime varchar(6), deliverdate varchar(8), delivertime varchar(6), requestcode varchar(20), ddtypeid numeric, ddcost numeric, paymentstatus numeric, paymentevidentpath varchar(1000), downloadlink varchar(1000), sendfileemail varchar(200), copynumber numeric, ddpointid numeric, ddaddress varchar(1000), dddistrict numeric, ddprovince numeric, ddpostcode varchar(10), ddgeneralnote varchar(4000), ddofficernote varchar(4000), ddreqtypeid numeric, ddreceiveflag numeric, logisticcompid numeric, ddtrackingcode varchar(100), ddcurrentprocess numeric);
CREATE TABLE lib_nddhistory (ddrecid numeric, ddhisdate varchar(8), ddhistime varchar(6), userflag numeric, actpersonid numeric, ddactid numeric, ddprocessid numeric);
-- patron accounts, applications and saved lists
ALTER TABLE lib_ptuser ADD COLUMN IF NOT EXISTS username varchar(100), ADD COLUMN IF NOT EXISTS password varchar(100), ADD COLUMN IF NOT EXISTS userstatus numeric,
  ADD COLUMN IF NOT EXISTS expiredate varchar(8), ADD COLUMN IF NOT EXISTS privacyflag numeric DEFAULT 0;
ALTER TABLE lib_ptmember ADD COLUMN IF NOT EXISTS mobile varchar(50), ADD COLUMN IF NOT EXISTS email varchar(200);
ALTER TABLE lib_pttype ADD COLUMN IF NOT EXISTS pttypename varchar(200);
CREATE TABLE lib_opacapp (appid numeric PRIMARY KEY, appname varchar(200));
CREATE TABLE lib_opacapppriv (appid numeric, pttypeid numeric);
CREATE TABLE lib_mylist (mlid numeric PRIMARY KEY, userid numeric, name varchar(500));
CREATE TABLE lib_mylistbib (mbid numeric PRIMARY KEY, mlid numeric, bibid varchar(20), addeddate varchar(8), source varchar(20));

-- pinned items, shelves, inventory
-- shelf map: bookcases (point on the floor map), their shelves (row, column), the shelf an item stands on
CREATE TABLE lib_bookcase (bookcaseid numeric PRIMARY KEY, bookcasename varchar(200), locationid numeric, collectionid numeric, mappath varchar(1000), pointx numeric, pointy numeric);
CREATE TABLE lib_bookshelf (bookshelfid numeric PRIMARY KEY, bookshelfname varchar(200), bookcaseid numeric, shelfrow numeric, shelfcol numeric);
ALTER TABLE lib_item ADD COLUMN bookshelfid numeric;
CREATE TABLE lib_pinitem (userid numeric, itemid numeric, pindate varchar(8), pintime varchar(6));
-- stock-take: one row per item found in place; a reset closes the round (invstatus 0)
CREATE SEQUENCE lib_inventory_seq;
CREATE TABLE lib_inventory (invid numeric PRIMARY KEY DEFAULT nextval('lib_inventory_seq'), itemid numeric, officerid numeric, invdate varchar(8), invtime varchar(6), invstatus numeric DEFAULT 1, resetofficerid numeric);

-- checkout, renewal, holds
-- closed days of a location; loan days and hold limit per patron type, item class and location
CREATE TABLE lib_holiday (locationid numeric, holidaydate date, holidayname varchar(200));
ALTER TABLE lib_ptpolicy ADD COLUMN cirday numeric, ADD COLUMN maxhold numeric;
CREATE SEQUENCE lib_circulation_seq;
CREATE SEQUENCE lib_ciritemrequest_seq;
ALTER TABLE lib_ciritemrequest ADD COLUMN requestid numeric, ADD COLUMN requestnote varchar(500);
ALTER TABLE lib_ptuser ADD COLUMN lastaction varchar(20), ADD COLUMN lastactiondate varchar(20);

-- record display: journal tags, news, lookup lists
CREATE TABLE lib_srljtaglist (jmarcid varchar(20), tagid varchar(10), subfield varchar(4000));
CREATE TABLE lib_opacnews (newsid numeric PRIMARY KEY, newstype numeric, newstitle varchar(1000), newsdetail varchar(4000), newsdate varchar(8));
CREATE TABLE lib_country (countrycode varchar(10) PRIMARY KEY, countryname varchar(200));
CREATE TABLE lib_publisher (publisherid numeric PRIMARY KEY, publishername varchar(500));
CREATE TABLE lib_mattype (mattypeid numeric PRIMARY KEY, mattypename varchar(200));
CREATE TABLE lib_language (langcode varchar(10) PRIMARY KEY, langname varchar(200));

-- loans, fines and notices
-- fines of a loan (finetype 1 overdue, 2 lost item) and what has been paid of each; a patron's deposit
CREATE TABLE lib_cirfine (fineid numeric PRIMARY KEY, cirid numeric, userid numeric, finetype numeric, fineamount numeric(12,2), payamount numeric(12,2) DEFAULT 0, finedate varchar(8));
ALTER TABLE lib_ptuser ADD COLUMN IF NOT EXISTS deposit numeric(12,2);
-- catalogue search
-- OPAC search terms, one row per term searched (field, term, source "1" = OPAC)
CREATE SEQUENCE lib_keywordhistory_seq;
CREATE TABLE lib_keywordhistory (khid numeric PRIMARY KEY, keyword varchar(4000), keyfield varchar(100), source varchar(10), searchdate varchar(8), searchtime varchar(6));
