-- Exports of invoices to Muse and Octagri (Process/Export): the miscellaneous parameters the exports read, and the
-- Octagri companies and Muse tiers of the two example tiers (90_example_data.sql: 67123001 GAEC du Tilleul, Octagri
-- code OCT001; 67456002 Earl des Vergers, OCT002), as the two other systems know them.

-- EXP_MUSE_FILL_PX_HT / EXP_OCT_FILL_PX_HT: write the unit price excluding VAT in the Muse / Octagri export even for a
-- tariff that is not an old one (1 yes, 0 no). COMPTA_DEST_MAIL: the accounting's addresses for the export mails,
-- separated by ";", the first one being the main recipient.
INSERT INTO interservices.ref_param_divers (cdparam, texte, nombre, dateparam) VALUES
    ('EXP_MUSE_FILL_PX_HT', NULL, 1, NULL),
    ('EXP_OCT_FILL_PX_HT', NULL, 0, NULL),
    ('COMPTA_DEST_MAIL', 'compta@localhost;compta.titres@localhost', NULL, NULL)
ON CONFLICT (cdparam) DO NOTHING;

-- The Octagri companies of the example tiers: same name and billing address as in the tiers base.
INSERT INTO octagri.entreprise (codeoctagri, typetiers, numerotiers, numerodetenteur, raisonsociale, denominationcourte,
    adressevoie, codepostal, commune, pays, telephone1, mail, actif) VALUES
    ('OCT001', 2, '67123001', 'FR67001', 'GAEC du Tilleul', 'GAEC Tilleul', '12 rue des Prés', '67000', 'Strasbourg', 'France',
     '0388000001', 'gaec.tilleul@localhost', 1),
    ('OCT002', 1, '67456002', NULL, 'Earl des Vergers', 'Earl Vergers', '3 chemin du Moulin', '67100', 'Strasbourg', 'France',
     '0388000002', 'earl.vergers@localhost', 1);

-- Their customer records in the Muse accounting 067 (establishment 067), nature M, code = Octagri code.
INSERT INTO muse.tiers (coetab, natier, cotier, raisoc, adres1, adres2, copost, commun, remise, actif) VALUES
    ('067', 'M', 'OCT001', 'GAEC du Tilleul', '12 rue des Prés', NULL, '67000', 'Strasbourg', 0, 1),
    ('067', 'M', 'OCT002', 'Earl des Vergers', '3 chemin du Moulin', NULL, '67100', 'Strasbourg', 0, 1);
