-- The tables, columns and functions that clsDebitNote reads, in their plainest working form.
DROP SCHEMA IF EXISTS public CASCADE;
CREATE SCHEMA public;

CREATE TABLE comn_erpsettings (settingid integer PRIMARY KEY, settingname varchar(200), settingvalue varchar(200));
CREATE TABLE comn_countrymaster (countryid serial PRIMARY KEY, countryname varchar(100) NOT NULL);
CREATE TABLE comn_statemaster (stateid serial PRIMARY KEY, statename varchar(100) NOT NULL, countryid integer REFERENCES comn_countrymaster);
CREATE TABLE branchmaster (branchid serial PRIMARY KEY, branchname varchar(200) NOT NULL, stateid integer REFERENCES comn_statemaster);
CREATE TABLE stor_storemaster (storeid serial PRIMARY KEY, storename varchar(200) NOT NULL, branchid integer REFERENCES branchmaster, isactive boolean NOT NULL DEFAULT true);
CREATE TABLE comn_partymaster (partyid serial PRIMARY KEY, partyname varchar(200) NOT NULL, stateid integer REFERENCES comn_statemaster,
    gstnno varchar(20), gstpartytype integer, natureofparty integer);
CREATE TABLE comn_partyaddress (partyaddressid serial PRIMARY KEY, partyid integer REFERENCES comn_partymaster, sitename varchar(200), address text,
    stateid integer REFERENCES comn_statemaster, countryid integer REFERENCES comn_countrymaster);
CREATE TABLE comn_fieldmaster (fieldid serial PRIMARY KEY, fieldname varchar(200) NOT NULL, fieldfor varchar(10) NOT NULL,
    isdeleted boolean NOT NULL DEFAULT false, isauthorized boolean NOT NULL DEFAULT true);
CREATE TABLE comn_voucher (voucherid serial PRIMARY KEY, vouchername varchar(200) NOT NULL, formid integer,
    isauthorized boolean NOT NULL DEFAULT true, isactive boolean NOT NULL DEFAULT true);

CREATE TABLE stor_measurementunit (unitid serial PRIMARY KEY, unitname varchar(50) NOT NULL, noofdecimalplace integer NOT NULL DEFAULT 0);
CREATE TABLE stor_itemattributevalue (attributevalueid serial PRIMARY KEY, valuename varchar(200));
-- gstincalculationbasedon 2: the GST rate depends on the item's rate (slabs fromrate..torate; torate 0 is open-ended).
CREATE TABLE acc_exciseclassification (exciseclassificationid serial PRIMARY KEY, hsncode varchar(20) NOT NULL, gstincalculationbasedon integer NOT NULL DEFAULT 1);
-- stateid -1: the rate of every state.
CREATE TABLE acc_gstclassificationrate (gstrateid serial PRIMARY KEY, exciseclassificationid integer NOT NULL REFERENCES acc_exciseclassification,
    stateid integer NOT NULL DEFAULT -1, applicabledate date NOT NULL, fromrate numeric(18,2) NOT NULL DEFAULT 0, torate numeric(18,2) NOT NULL DEFAULT 0,
    igstrate numeric(6,2) NOT NULL DEFAULT 0, cgstrate numeric(6,2) NOT NULL DEFAULT 0, sgstrate numeric(6,2) NOT NULL DEFAULT 0, cessrate numeric(6,2) NOT NULL DEFAULT 0);
-- conversion base units make denominator alternate units.
CREATE TABLE stor_itemmaster (itemid serial PRIMARY KEY, itemcode varchar(50), itemname varchar(200) NOT NULL, itemcategory integer NOT NULL DEFAULT 0,
    unitid integer REFERENCES stor_measurementunit, altunitid integer REFERENCES stor_measurementunit, conversion numeric(18,4), denominator numeric(18,4),
    isfixed boolean NOT NULL DEFAULT true, attributevalue4 integer REFERENCES stor_itemattributevalue, parentitemid integer REFERENCES stor_itemmaster,
    exciseclassificationid integer REFERENCES acc_exciseclassification, isenablebatchcreation boolean NOT NULL DEFAULT false, isactive boolean NOT NULL DEFAULT true);
-- Stock movements: a positive quantity comes in at its rate, a negative one goes out. batchid 0: no batch.
CREATE TABLE stor_stockledger (stockledgerid serial PRIMARY KEY, branchid integer NOT NULL REFERENCES branchmaster, storeid integer NOT NULL REFERENCES stor_storemaster,
    itemid integer NOT NULL REFERENCES stor_itemmaster, batchid integer NOT NULL DEFAULT 0, trandate date NOT NULL,
    baseqty numeric(18,4) NOT NULL, altqty numeric(18,4) NOT NULL DEFAULT 0, rate numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE stor_itemlastconsumptiondate (branchid integer NOT NULL, storeid integer NOT NULL, itemid integer NOT NULL, lastdate date NOT NULL, PRIMARY KEY (branchid, storeid, itemid));
CREATE TABLE stag_itemlastconsumptiondate (branchid integer NOT NULL, stageid integer NOT NULL, itemid integer NOT NULL, lastdate date NOT NULL, PRIMARY KEY (branchid, stageid, itemid));

-- taxtypeid: 1 CST, 2 VAT, 6 other tax, 8 IGST, 9 CGST, 10 SGST, 11 GST cess. Fixed taxids: -1 VAT, -9 round off, -20 GST.
CREATE TABLE acc_taxmaster (taxid integer PRIMARY KEY, taxname varchar(200) NOT NULL, taxtypeid integer, rate numeric(8,3) NOT NULL DEFAULT 0,
    subtype boolean NOT NULL DEFAULT false, issurcharge boolean NOT NULL DEFAULT false, isindefaultcurrency boolean NOT NULL DEFAULT true,
    isamountofcurrentheadincluded boolean NOT NULL DEFAULT true, rounding_limit integer NOT NULL DEFAULT 2, isactive boolean NOT NULL DEFAULT true);
CREATE TABLE acc_taxtemplate (taxtemplateid serial PRIMARY KEY, taxtemplatename varchar(200) NOT NULL,
    isauthorized boolean NOT NULL DEFAULT true, isactive boolean NOT NULL DEFAULT true);
-- formulavalue: [0] item total, [-13] freight total, [-17] discount total, [taxid] that row's amount.
CREATE TABLE acc_taxtemplatedetail (taxtemplatedetailid serial PRIMARY KEY, taxtemplateid integer NOT NULL REFERENCES acc_taxtemplate,
    taxid integer NOT NULL REFERENCES acc_taxmaster, rate numeric(8,3) NOT NULL DEFAULT 0, formula varchar(500), formulavalue varchar(500),
    taxorder integer NOT NULL, asperactual boolean NOT NULL DEFAULT false);
CREATE TABLE crmapping (crmappingid serial PRIMARY KEY, fromformid integer, toformid integer);

-- The sales documents, whose layouts the Connection setter loads.
CREATE TABLE sale_deliverynote (deliverynoteid serial PRIMARY KEY, deliverynoteno varchar(50), deliverynotedate date, partyid integer, branchid integer,
    storeid integer, taxtemplateid integer, grosstotal numeric(18,2), nettotal numeric(18,2));
CREATE TABLE sale_deliverynotedetail (deliverynotedetailid serial PRIMARY KEY, deliverynoteid integer, itemid integer, baseqty numeric(18,4),
    altqty numeric(18,4), rate numeric(18,4), discountper numeric(8,3), discountamount numeric(18,2), itemamount numeric(18,2));
CREATE TABLE sale_dlnfielddetail (dlnfielddetailid serial PRIMARY KEY, deliverynoteid integer, fieldid integer, fieldvalue text);
CREATE TABLE sale_deliverynotebatchdetail (batchdetailid serial PRIMARY KEY, deliverynotedetailid integer, batchid integer, baseqty numeric(18,4), altqty numeric(18,4));
CREATE TABLE sale_salesinvoice (salesinvoiceid serial PRIMARY KEY, invoiceno varchar(50), invoicedate date, partyid integer, branchid integer,
    storeid integer, taxtemplateid integer, voucherid integer, grosstotal numeric(18,2), nettotal numeric(18,2));
CREATE TABLE sale_salesinvoicedetail (salesinvoicedetailid serial PRIMARY KEY, salesinvoiceid integer, itemid integer, baseqty numeric(18,4),
    altqty numeric(18,4), rate numeric(18,4), discountper numeric(8,3), discountamount numeric(18,2), itemamount numeric(18,2),
    vatrate numeric(8,3), vatamount numeric(18,2), cstrate numeric(8,3), cstamount numeric(18,2));
CREATE TABLE sale_sigstdetail (sigstdetailid serial PRIMARY KEY, salesinvoiceid integer, salesinvoicedetailid integer, itemid integer,
    igstrate numeric(6,2), cgstrate numeric(6,2), sgstrate numeric(6,2), gstcessrate numeric(6,2), igstamount numeric(18,2), cgstamount numeric(18,2),
    sgstamount numeric(18,2), gstcessamount numeric(18,2), gst_asseablevalue numeric(18,2), taxtemplateid integer);
CREATE TABLE sale_sifielddetail (sifielddetailid serial PRIMARY KEY, salesinvoiceid integer, fieldid integer, fieldvalue text);
CREATE TABLE sale_sitaxdetail (sitaxdetailid serial PRIMARY KEY, salesinvoiceid integer, taxid integer, rate numeric(8,3), formula varchar(500),
    formulavalue varchar(500), taxorder integer, amount numeric(18,2));

-- Weighted average rate of what came into the store up to the date (of one batch when a batch card is given).
CREATE FUNCTION fun_stock_evaluation(p_itemid integer, p_storeid integer, p_branchid integer, p_date date, p_methodid text, p_qty numeric, p_isstage boolean, p_batchcardid integer)
RETURNS TABLE (rate numeric) LANGUAGE sql STABLE AS $$
    SELECT round(sum(l.baseqty * l.rate) / nullif(sum(l.baseqty), 0), 4) FROM stor_stockledger l
    WHERE l.itemid = p_itemid AND l.storeid = p_storeid AND l.branchid = p_branchid AND l.trandate <= p_date AND l.baseqty > 0
      AND (p_batchcardid = 0 OR l.batchid = p_batchcardid)
$$;

-- Batch stock of a store as of a date (of one item, or of every item for 0).
CREATE FUNCTION store_batchstock_deliverynote(p_branchid integer, p_storeid integer, p_date date, p_itemid integer)
RETURNS TABLE (itemid integer, batchid integer, baseqty numeric, altqty numeric) LANGUAGE sql STABLE AS $$
    SELECT l.itemid, l.batchid, sum(l.baseqty), sum(l.altqty) FROM stor_stockledger l
    WHERE l.branchid = p_branchid AND l.storeid = p_storeid AND l.trandate <= p_date AND l.batchid > 0 AND (p_itemid = 0 OR l.itemid = p_itemid)
    GROUP BY l.itemid, l.batchid
$$;

-- The HSN classification of each item (or of one item) that has a GST rate by the date.
CREATE FUNCTION get_hsnclassificationid(p_itemid integer, p_date text)
RETURNS TABLE (item_id integer, hsnclassificationid integer) LANGUAGE sql STABLE AS $$
    SELECT im.itemid, im.exciseclassificationid FROM stor_itemmaster im
    WHERE (p_itemid = 0 OR im.itemid = p_itemid)
      AND EXISTS (SELECT 1 FROM acc_gstclassificationrate r WHERE r.exciseclassificationid = im.exciseclassificationid AND r.applicabledate <= p_date::date)
$$;

-- Both return the text of the query that gives the item's GST rates applicable by the date, latest first.
CREATE FUNCTION getgstclassificationrate(p_itemid integer, p_date text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT format('SELECT im.itemid, r.stateid, r.applicabledate, r.igstrate, r.cgstrate, r.sgstrate, r.cessrate FROM stor_itemmaster im'
        ' JOIN acc_gstclassificationrate r ON r.exciseclassificationid = im.exciseclassificationid'
        ' WHERE im.itemid = %s AND r.applicabledate <= %L::date ORDER BY r.applicabledate DESC, r.stateid DESC', p_itemid, p_date)
$$;

-- Only the slab that the item's rate falls in (and, when a GST tax rate is given, of that IGST rate).
CREATE FUNCTION getgstclassificationrate_basedonmanualrate(p_itemid integer, p_rate numeric, p_date text, p_gsttaxrate numeric) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT format('SELECT im.itemid, r.stateid, r.applicabledate, r.igstrate, r.cgstrate, r.sgstrate, r.cessrate FROM stor_itemmaster im'
        ' JOIN acc_gstclassificationrate r ON r.exciseclassificationid = im.exciseclassificationid'
        ' WHERE im.itemid = %s AND r.applicabledate <= %L::date AND r.fromrate <= %s AND (r.torate = 0 OR %s <= r.torate)'
        ' AND (%s = 0 OR r.igstrate = %s) ORDER BY r.applicabledate DESC, r.stateid DESC', p_itemid, p_date, p_rate, p_rate, p_gsttaxrate, p_gsttaxrate)
$$;
