-- The shared data of the product that Lordaren.InterServices reads (replacement in stubs/Lordaren): organisations,
-- accounting set-ups and their options, tiers and their other addresses, miscellaneous parameters.
CREATE SCHEMA interservices;

CREATE TABLE interservices.comptabilite (
    cdcomptabilite varchar(3) PRIMARY KEY,
    libelle varchar(60) NOT NULL DEFAULT '',
    dtdebutvalidite date NULL);

CREATE TABLE interservices.options_comptabilite (
    cdcomptabilite varchar(3) NOT NULL REFERENCES interservices.comptabilite,
    dtdebvalidite date NOT NULL,
    estcomptabilitemuse smallint NOT NULL DEFAULT 1,
    estcomptabilitequaliac smallint NOT NULL DEFAULT 0,
    ordrecheque varchar(60) NULL,
    domiciliationrib varchar(60) NULL,
    releveidentitebancaire varchar(60) NULL,
    iban varchar(34) NULL,
    bic varchar(11) NULL,
    octagriprefixecodeexterne varchar(10) NULL,
    PRIMARY KEY (cdcomptabilite, dtdebvalidite));

CREATE TABLE interservices.organisme (
    cdorganisme char(5) PRIMARY KEY,
    libelle varchar(30) NOT NULL DEFAULT '',
    libellelong varchar(100) NOT NULL DEFAULT '',
    cdcomptabilite varchar(3) NULL REFERENCES interservices.comptabilite,
    nomservice varchar(60) NULL,
    estatm smallint NOT NULL DEFAULT 0,
    estede smallint NOT NULL DEFAULT 0,
    estgds smallint NOT NULL DEFAULT 0,
    identifiantchambreoctagri varchar(20) NULL,
    prefixeserviceoctagri varchar(10) NULL,
    serviceoctagri varchar(20) NULL);

CREATE TABLE interservices.tiers (
    typetiers integer NOT NULL,
    numerotiers varchar(16) NOT NULL,
    numdetenteur varchar(12) NULL,
    uniqueid varchar(36) NULL,
    denomination varchar(60) NOT NULL DEFAULT '',
    denominationcourte varchar(30) NOT NULL DEFAULT '',
    destinataire1 varchar(60) NULL,
    destinataire2 varchar(60) NULL,
    complementadresse varchar(60) NULL,
    adressevoie varchar(60) NULL,
    distributionspeciale varchar(60) NULL,
    codepostal varchar(10) NULL,
    commune varchar(60) NULL,
    pays varchar(60) NULL,
    telephone1 varchar(20) NULL,
    telephone2 varchar(20) NULL,
    fax varchar(20) NULL,
    mail varchar(100) NULL,
    nomcontact varchar(60) NULL,
    codeoctagri varchar(15) NULL,
    nomagentcl varchar(60) NULL,
    dtdebutactivite date NULL,
    dtfinactivite date NULL,
    PRIMARY KEY (typetiers, numerotiers));

-- Other addresses of a tiers: typeadresse 'C' (mail) or 'F' (billing)
CREATE TABLE interservices.tiers_adresse (
    typetiers integer NOT NULL,
    numerotiers varchar(16) NOT NULL,
    typeadresse char(1) NOT NULL,
    destinataire1 varchar(60) NULL,
    destinataire2 varchar(60) NULL,
    complementadresse varchar(60) NULL,
    adressevoie varchar(60) NULL,
    distributionspeciale varchar(60) NULL,
    codepostal varchar(10) NULL,
    commune varchar(60) NULL,
    pays varchar(60) NULL,
    PRIMARY KEY (typetiers, numerotiers, typeadresse));

CREATE TABLE interservices.ref_param_divers (
    cdparam varchar(30) PRIMARY KEY,
    texte varchar(500) NULL,
    nombre numeric(18,4) NULL,
    dateparam date NULL);
