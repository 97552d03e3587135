-- Sample data of the debit-note example (and of the tests): one branch in Maharashtra, a party in
-- the same state and one in Gujarat, a GST item taxed on value, a GST item taxed by rate slab,
-- batch stock, a GST template and a VAT template.
INSERT INTO comn_erpsettings VALUES (543, 'GST activated', 'true'), (1056, 'Consume batches FIFO on import', 'true'),
    (1027, 'GST on the shipping site', 'false');
INSERT INTO comn_countrymaster (countryid, countryname) VALUES (1, 'India'), (2, 'Nepal');
INSERT INTO comn_statemaster (stateid, statename, countryid) VALUES (27, 'Maharashtra', 1), (24, 'Gujarat', 1), (90, 'Bagmati', 2);
INSERT INTO branchmaster (branchid, branchname, stateid) VALUES (1, 'Pune Branch', 27);
INSERT INTO stor_storemaster (storeid, storename, branchid) VALUES (1, 'Main Store', 1), (2, 'Old Store', 1);
UPDATE stor_storemaster SET isactive = false WHERE storeid = 2;
INSERT INTO comn_partymaster (partyid, partyname, stateid, gstnno, gstpartytype, natureofparty) VALUES
    (1, 'Sharma Traders', 27, '27AAACS1234A1Z5', 1, 1), (2, 'Patel Exports', 24, '24AAACP5678B1Z2', 1, 1);
INSERT INTO comn_partyaddress (partyid, sitename, address, stateid, countryid) VALUES (1, 'Ahmedabad Depot', '4 Ring Road, Ahmedabad', 24, 1);
INSERT INTO comn_fieldmaster (fieldname, fieldfor) VALUES ('Transporter', 'SO'), ('Transporter', 'SI');
INSERT INTO comn_voucher (voucherid, vouchername, formid) VALUES (341, 'Debit Note', 340);

INSERT INTO stor_measurementunit (unitid, unitname, noofdecimalplace) VALUES (1, 'Nos', 0), (2, 'Box', 2);
INSERT INTO acc_exciseclassification (exciseclassificationid, hsncode, gstincalculationbasedon) VALUES (1, '7306', 1), (2, '6205', 2);
INSERT INTO acc_gstclassificationrate (exciseclassificationid, stateid, applicabledate, fromrate, torate, igstrate, cgstrate, sgstrate, cessrate) VALUES
    (1, -1, '2017-07-01', 0, 0, 18, 9, 9, 0),
    (2, -1, '2017-07-01', 0, 1000, 5, 2.5, 2.5, 0),
    (2, -1, '2017-07-01', 1000.01, 0, 12, 6, 6, 0);
INSERT INTO stor_itemmaster (itemid, itemcode, itemname, unitid, altunitid, conversion, denominator, exciseclassificationid, isenablebatchcreation) VALUES
    (1, 'ST20', 'Steel Tube', 1, 2, 10, 1, 1, true),
    (2, 'SH01', 'Cotton Shirt', 1, NULL, NULL, NULL, 2, false),
    (3, 'BV01', 'Brass Valve', 1, NULL, NULL, NULL, 1, false);
INSERT INTO stor_stockledger (branchid, storeid, itemid, batchid, trandate, baseqty, altqty, rate) VALUES
    (1, 1, 1, 11, '2024-01-05', 10, 1, 100), (1, 1, 1, 12, '2024-02-05', 20, 2, 110),
    (1, 1, 2, 0, '2024-01-10', 50, 0, 400), (1, 1, 3, 0, '2024-01-10', 40, 0, 250);

INSERT INTO acc_taxmaster (taxid, taxname, taxtypeid, rate, subtype, isamountofcurrentheadincluded) VALUES
    (-20, 'GST', NULL, 0, false, false), (-1, 'VAT', NULL, 0, false, false), (-9, 'Round Off', NULL, 0, false, true),
    (101, 'IGST', 8, 0, true, true), (102, 'CGST', 9, 0, true, true), (103, 'SGST', 10, 0, true, true), (104, 'GST Cess', 11, 0, true, true),
    (201, 'VAT 5%', 2, 5, false, true), (202, 'VAT 12.5%', 2, 12.5, false, true),
    (301, 'Packing Charges', 6, 0, false, true);
INSERT INTO acc_taxtemplate (taxtemplateid, taxtemplatename) VALUES (1, 'GST Sales'), (2, 'VAT Sales');
INSERT INTO acc_taxtemplatedetail (taxtemplateid, taxid, rate, formula, formulavalue, taxorder) VALUES
    (1, -20, 0, '[Gross Total]', '[0]', 1), (1, 301, 0, NULL, NULL, 2), (1, -9, 0, NULL, NULL, 3),
    (2, -1, 0, '[Gross Total]', '[0]', 1), (2, -9, 0, NULL, NULL, 2);
