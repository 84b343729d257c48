-- The other systems the sibling modules read: Muse accounting (schema muse) and Octagri (schema octagri), read by
-- their replacements in stubs/Lordaren; and the users of the product's programs (dbo.prg_utilisateur).
CREATE SCHEMA muse;
CREATE SCHEMA octagri;

CREATE TABLE muse.comptabilite (cdcomptabilite varchar(5) PRIMARY KEY, coetab varchar(3) NOT NULL, cocomp varchar(3) NOT NULL);
-- tyliqu 'TR' for titles, 'DR' for reductions of a title
CREATE TABLE muse.liquidation (coetab varchar(3), cocomp varchar(3), tyliqu varchar(2), exerci int, joliqu varchar(3), nuliqu varchar(10),
    numand varchar(10), nutitr int, dtliqu date, natier char(1), cotier varchar(15), nufact varchar(20), mtht numeric(12,2) DEFAULT 0,
    mtttc numeric(12,2) DEFAULT 0, cobudg varchar(10), lettra varchar(20), lettcara varchar(20), lettcaia varchar(20), libell varchar(60),
    nupiec int, exorig int, joorig varchar(3), nuorig varchar(10), PRIMARY KEY (coetab, cocomp, tyliqu, exerci, joliqu, nuliqu));
CREATE TABLE muse.piece_vente (coetab varchar(3), cocomp varchar(3), exerci int, nupiec int, dtpiec date, natier char(1), cotier varchar(15),
    nurib int, PRIMARY KEY (coetab, cocomp, exerci, nupiec));
CREATE TABLE muse.rib (coetab varchar(3), natier char(1), cotier varchar(15), nurib int, tyrib varchar(2), iban varchar(34), bic varchar(11),
    libban varchar(60), rum varchar(35), actif smallint DEFAULT 1, PRIMARY KEY (coetab, natier, cotier, nurib));
CREATE TABLE muse.tiers (coetab varchar(3), natier char(1), cotier varchar(15), raisoc varchar(60), adres1 varchar(60), adres2 varchar(60),
    copost varchar(10), commun varchar(60), remise numeric(5,2) DEFAULT 0, actif smallint DEFAULT 1, PRIMARY KEY (coetab, natier, cotier));
CREATE TABLE muse.tiers_externe (coetab varchar(3), idtiers int, natier char(1), cotier varchar(15), raisoc varchar(60), commun varchar(60),
    PRIMARY KEY (coetab, idtiers));
CREATE TABLE muse.produit (coetab varchar(3), cocomp varchar(3), coprod varchar(30), libell varchar(60), remisable char(1) DEFAULT 'N',
    coimpu varchar(10), cpexte varchar(15), secana varchar(10), actif smallint DEFAULT 1, PRIMARY KEY (coetab, cocomp, coprod));

CREATE TABLE octagri.entreprise (codeoctagri varchar(15) PRIMARY KEY, typetiers int NOT NULL, numerotiers varchar(20) NOT NULL,
    numerodetenteur varchar(12), raisonsociale varchar(60), denominationcourte varchar(30), destinataire2 varchar(60),
    complementadresse varchar(60), adressevoie varchar(60), distributionspeciale varchar(60), codepostal varchar(10), commune varchar(60),
    pays varchar(60), telephone1 varchar(20), telephone2 varchar(20), fax varchar(20), mail varchar(100), actif smallint DEFAULT 1);
CREATE TABLE octagri.produit (idproduit int PRIMARY KEY, identifianttechnique varchar(30) UNIQUE NOT NULL, libelle varchar(60),
    codetva varchar(5), libelletva varchar(30), actif smallint DEFAULT 1);
CREATE TABLE octagri.tarif_produit (idproduit int REFERENCES octagri.produit, dtdebut date, dtfin date, prixunitaireht numeric(12,4) NOT NULL,
    PRIMARY KEY (idproduit, dtdebut));
CREATE TABLE octagri.commande (idcommande int PRIMARY KEY, idfacture int NOT NULL, numerocommande varchar(20), dtcommande date,
    montantht numeric(12,2) DEFAULT 0, montanttva numeric(12,2) DEFAULT 0, montantttc numeric(12,2) DEFAULT 0, statut varchar(10));

CREATE TABLE dbo.prg_utilisateur (iduser int PRIMARY KEY, login varchar(60) NOT NULL, nom varchar(60), courriel varchar(100),
    identifiantoctagri varchar(30), actif smallint DEFAULT 1);
