-- Beside the example's sample data: a composition party (GST type 2) and a template that already
-- holds the IGST, CGST and SGST rows.
INSERT INTO comn_partymaster (partyid, partyname, stateid, gstnno, gstpartytype, natureofparty) VALUES (3, 'Ghosh Composition', 27, '27AAACG1111C1Z9', 2, 1);
INSERT INTO acc_taxtemplate (taxtemplateid, taxtemplatename) VALUES (3, 'GST Split Sales');
INSERT INTO acc_taxtemplatedetail (taxtemplateid, taxid, rate, formula, formulavalue, taxorder) VALUES
    (3, -20, 0, '[Gross Total]', '[0]', 1), (3, 102, 0, NULL, NULL, 2), (3, 103, 0, NULL, NULL, 3), (3, 101, 0, NULL, NULL, 4);
