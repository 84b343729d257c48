-- The small set of rows the example runs on, and that the tests build on: one accounting set-up (Muse), two
-- organisations (a chamber of agriculture and the ATM levy body), two tiers, VAT sectors, accounts, a prestation
-- with its category, two article references and their tariffs, known as products in Octagri and Muse.
INSERT INTO interservices.comptabilite (cdcomptabilite, libelle, dtdebutvalidite) VALUES
    ('CAB', 'Comptabilité Chambre 67', '2000-01-01'),
    ('ATM', 'Comptabilité ATM Ruminants', '2000-01-01');
INSERT INTO interservices.options_comptabilite (cdcomptabilite, dtdebvalidite, estcomptabilitemuse, estcomptabilitequaliac,
    ordrecheque, domiciliationrib, releveidentitebancaire, iban, bic, octagriprefixecodeexterne) VALUES
    ('CAB', '2000-01-01', 1, 0, 'Agent comptable de la Chambre 67', 'Banque de l''Ill', 'RIB Chambre 67',
     'FR7612345000010000000000178', 'BILLFRPPXXX', 'CA67'),
    ('ATM', '2000-01-01', 1, 0, 'Agent comptable ATM', 'Banque de l''Ill', 'RIB ATM', 'FR7612345000010000000000275', 'BILLFRPPXXX', 'ATM');
INSERT INTO interservices.organisme (cdorganisme, libelle, libellelong, cdcomptabilite, nomservice, estatm, estede, estgds,
    identifiantchambreoctagri, prefixeserviceoctagri, serviceoctagri) VALUES
    ('CA67 ', 'Chambre 67', 'Chambre d''agriculture du Bas-Rhin', 'CAB', 'Service identification', 0, 1, 0, 'CH67', 'CA67', 'IDENT'),
    ('ATMRU', 'ATM Ruminants', 'Association des travaux et missions ruminants', 'ATM', 'Service CVO', 1, 0, 0, 'CH67', 'ATM', 'CVO');
INSERT INTO muse.comptabilite (cdcomptabilite, coetab, cocomp) VALUES ('CAB', '067', '01'), ('ATM', 'ATM', '01');

INSERT INTO interservices.tiers (typetiers, numerotiers, numdetenteur, uniqueid, denomination, denominationcourte,
    destinataire1, adressevoie, codepostal, commune, pays, telephone1, mail, codeoctagri, dtdebutactivite) VALUES
    (2, '67123001', 'FR67001', 'c0a80001-0000-0000-0000-000000000001', 'GAEC du Tilleul', 'GAEC Tilleul',
     'GAEC du Tilleul', '12 rue des Prés', '67000', 'Strasbourg', 'France', '0388000001', 'gaec.tilleul@localhost', 'OCT001', '2005-01-01'),
    (1, '67456002', NULL, 'c0a80001-0000-0000-0000-000000000002', 'Earl des Vergers', 'Earl Vergers',
     'Earl des Vergers', '3 chemin du Moulin', '67100', 'Strasbourg', 'France', '0388000002', 'earl.vergers@localhost', 'OCT002', '2010-01-01');

INSERT INTO dbo.fac_secteur_tva (cdcomptabilite, codetva, tauxtva, libelle, dtdebvalidite, dtfinvalidite, typesecteurtva) VALUES
    ('CAB', 'T20', 0.2, 'TVA normale 20 %', '2000-01-01', NULL, 'N'),
    ('CAB', 'T55', 0.055, 'TVA réduite 5,5 %', '2000-01-01', NULL, 'N');
INSERT INTO dbo.fac_compte_budgetaire (cdcomptabilite, numcompte, libelle, dtdebvalidite, dtfinvalidite) VALUES
    ('CAB', '706100', 'Prestations de services', '2000-01-01', NULL);
INSERT INTO dbo.fac_compte_analytique (cdcomptabilite, numcompte, libelle, dtdebvalidite, dtfinvalidite) VALUES
    ('CAB', 'IDENT', 'Identification', '2000-01-01', NULL);

INSERT INTO dbo.fac_categorie_prestations (idcategorie, cdorganisme, libcategorie, esttypespecial, prefixecategorieoctagri) VALUES
    ('IDEN', 'CA67 ', 'Identification', false, 'ID');
INSERT INTO dbo.fac_prestations (codeprestation, cdorganisme, cdcategorie, libprestation, libforprint, dtdebvalidite, dtfinvalidite,
    typespecial, tauxremiseprelauto, groupe) VALUES
    ('IPG', 'CA67 ', 'IDEN', 'Identification pérenne généralisée', 'Identification', '2000-01-01', NULL, NULL, 0, NULL);
INSERT INTO dbo.fac_categorie_article (idcategorie, cdorganisme, libcategorie) VALUES ('IDEN', 'CA67 ', 'Identification');
INSERT INTO dbo.fac_reference_articles (idreference, cdorganisme, cdcategorie, libreference, reffournisseur, typespecial,
    estarticlecotisation, cdoffreservice, codeexterne) VALUES
    ('BOUCLE', 'CA67 ', 'IDEN', 'Boucle d''identification', NULL, NULL, true, NULL, 'CA67-BOUCLE'),
    ('CVOBOV', 'CA67 ', 'IDEN', 'CVO bovine', NULL, 'CVOB', true, NULL, 'CA67-CVOBOV');
INSERT INTO dbo.fac_tarif_article (cdorganisme, libelle, montantunitht, dtdebvalidite, dtfinvalidite, cdcategorie, cdreference,
    remisable, cdcomptebudgetaire, cdcompteanalytique, cdsecteurtva, identifianttechnique, rythmefacturation) VALUES
    ('CA67 ', 'Boucle d''identification', 10, '2000-01-01', NULL, 'IDEN', 'BOUCLE', true, 1, 1, 1, 'BOUCLE-ID', 'A'),
    ('CA67 ', 'CVO bovine', 3, '2000-01-01', NULL, 'IDEN', 'CVOBOV', false, 1, 1, 2, 'CVO-BOV', 'A');
-- The same two products in Octagri (with their prices) and in the Muse accounting.
INSERT INTO octagri.produit (idproduit, identifianttechnique, libelle, codetva, libelletva) VALUES
    (1, 'BOUCLE-ID', 'Boucle', 'T20', 'TVA 20'), (2, 'CVO-BOV', 'CVO bovine', 'T55', 'TVA 5,5');
INSERT INTO octagri.tarif_produit (idproduit, dtdebut, dtfin, prixunitaireht) VALUES (1, '2020-01-01', NULL, 10), (2, '2020-01-01', NULL, 3);
INSERT INTO muse.produit (coetab, cocomp, coprod, libell) VALUES ('067', '01', 'BOUCLE-ID', 'Boucle'), ('067', '01', 'CVO-BOV', 'CVO bovine');
-- The user of the settings (.ci/env: LORDAREN_USER_SHORT_NAME=TEST), signed in on the domain, with the identifier Octagri
-- knows them by: the creator of the Octagri invoices put into billing.
INSERT INTO dbo.prg_utilisateur (iduser, login, nom, courriel, identifiantoctagri) VALUES
    (1, 'TELLARIO\TEST', 'Utilisateur Test', 'test@localhost', 'OCTUSER1');
