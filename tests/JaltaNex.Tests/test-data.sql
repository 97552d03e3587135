-- Beside the example's sample data: a composition party (GST type 2) and a template that already
-- holds the IGST, CGST and SGST rows.
INSERT INTO comn_partymaster (partyid, partyname, stateid, gstnno, gstpartytype, natureofparty) VALUES (3, 'Ghosh Composition', 27, '27AAACG1111C1Z9', 2, 1);
INSERT INTO acc_taxtemplate (taxtemplateid, taxtemplatename) VALUES (3, 'GST Split Sales');
INSERT INTO acc_taxtemplatedetail (taxtemplateid, taxid, rate, formula, formulavalue, taxorder) VALUES
    (3, -20, 0, '[Gross Total]', '[0]', 1), (3, 102, 0, NULL, NULL, 2), (3, 103, 0, NULL, NULL, 3), (3, 101, 0, NULL, NULL, 4);
-- An inactive item with an alternate unit but no conversion, names with an apostrophe, and a template
-- whose formula names a tax that is not in it.
INSERT INTO stor_itemmaster (itemid, itemcode, itemname, unitid, altunitid, conversion, denominator, exciseclassificationid, isactive) VALUES
    (4, 'OP01', 'Old Pipe', 1, 2, NULL, 1, 1, false);
INSERT INTO comn_partymaster (partyid, partyname, stateid, gstnno, gstpartytype, natureofparty) VALUES (4, 'D''Souza Traders', 27, '27AAACD2222D1Z3', 1, 1);
INSERT INTO comn_fieldmaster (fieldname, fieldfor) VALUES ('Driver''s Name', 'SO'), ('Driver''s Name', 'SI');
INSERT INTO acc_taxtemplate (taxtemplateid, taxtemplatename) VALUES (4, 'Bad Formula Sales');
INSERT INTO acc_taxtemplatedetail (taxtemplateid, taxid, rate, formula, formulavalue, taxorder) VALUES (4, 301, 5, '[Freight]', '[999]', 1);
