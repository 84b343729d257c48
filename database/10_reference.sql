-- Reference data of the module: prestations and their categories, article categories, references and
-- tariffs, VAT sectors, analytic and budget accounts, service offers, reference codes (REF_DIVERS) and
-- circulation documents. One function per procedure the module names; parameters are the @names
-- without the @, values come in as parameters.

CREATE TABLE dbo.ref_divers (
    coderef varchar(20) NOT NULL,
    valref varchar(20) NOT NULL,
    libref varchar(200) NOT NULL DEFAULT '',
    ordre integer NULL,
    PRIMARY KEY (coderef, valref));

CREATE TABLE dbo.fac_categorie_prestations (
    idcategorie varchar(5) NOT NULL,
    cdorganisme char(5) NOT NULL,
    libcategorie varchar(30) NOT NULL DEFAULT '',
    esttypespecial boolean NOT NULL DEFAULT false,
    prefixecategorieoctagri varchar(5) NULL,
    PRIMARY KEY (cdorganisme, idcategorie));

CREATE TABLE dbo.fac_prestations (
    idprestation serial PRIMARY KEY,
    codeprestation varchar(10) NOT NULL,
    cdorganisme char(5) NOT NULL,
    cdcategorie varchar(5) NOT NULL,
    libprestation varchar(100) NOT NULL DEFAULT '',
    libforprint varchar(100) NOT NULL DEFAULT '',
    dtdebvalidite timestamp NOT NULL,
    dtfinvalidite timestamp NULL,
    typespecial varchar(4) NULL,
    tauxremiseprelauto numeric(9,4) NOT NULL DEFAULT 0,
    groupe varchar(20) NULL);

CREATE TABLE dbo.fac_categorie_article (
    idcategorie varchar(5) NOT NULL,
    cdorganisme char(5) NOT NULL,
    libcategorie varchar(30) NOT NULL DEFAULT '',
    PRIMARY KEY (cdorganisme, idcategorie));

CREATE TABLE dbo.fac_offre_service (
    idoffreservice serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    intitule varchar(100) NOT NULL DEFAULT '',
    detail varchar(500) NULL,
    typecontrat varchar(20) NOT NULL DEFAULT '');

CREATE TABLE dbo.fac_reference_articles (
    idreference varchar(10) NOT NULL,
    cdorganisme char(5) NOT NULL,
    cdcategorie varchar(5) NOT NULL,
    libreference varchar(50) NOT NULL DEFAULT '',
    reffournisseur varchar(20) NULL,
    typespecial varchar(4) NULL,
    estarticlecotisation boolean NOT NULL DEFAULT false,
    cdoffreservice integer NULL,
    codeexterne varchar(100) NULL,
    PRIMARY KEY (cdorganisme, cdcategorie, idreference));

CREATE TABLE dbo.fac_secteur_tva (
    idsecteurtva serial PRIMARY KEY,
    cdcomptabilite varchar(3) NOT NULL,
    codetva varchar(4) NOT NULL,
    tauxtva numeric(9,4) NOT NULL,
    libelle varchar(100) NOT NULL DEFAULT '',
    dtdebvalidite date NULL,
    dtfinvalidite date NULL,
    typesecteurtva varchar(10) NULL);

CREATE TABLE dbo.fac_compte_analytique (
    idcompteanalytique serial PRIMARY KEY,
    cdcomptabilite varchar(3) NOT NULL,
    numcompte varchar(10) NOT NULL,
    libelle varchar(100) NOT NULL DEFAULT '',
    dtdebvalidite date NULL,
    dtfinvalidite date NULL);

CREATE TABLE dbo.fac_compte_budgetaire (
    idcomptebudgetaire serial PRIMARY KEY,
    cdcomptabilite varchar(3) NOT NULL,
    numcompte varchar(10) NOT NULL,
    libelle varchar(100) NOT NULL DEFAULT '',
    dtdebvalidite date NULL,
    dtfinvalidite date NULL);

CREATE TABLE dbo.fac_tarif_article (
    idtarifarticle serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    libelle varchar(100) NOT NULL DEFAULT '',
    montantunitht numeric(18,4) NOT NULL DEFAULT 0,
    dtdebvalidite date NULL,
    dtfinvalidite date NULL,
    cdcategorie varchar(5) NOT NULL,
    cdreference varchar(10) NOT NULL,
    remisable boolean NOT NULL DEFAULT false,
    cdcomptebudgetaire integer NULL REFERENCES dbo.fac_compte_budgetaire,
    cdcompteanalytique integer NULL REFERENCES dbo.fac_compte_analytique,
    cdsecteurtva integer NOT NULL REFERENCES dbo.fac_secteur_tva,
    identifianttechnique varchar(50) NULL,
    rythmefacturation varchar(4) NOT NULL DEFAULT '');

-- ---------------------------------------------------------------- REF_DIVERS
CREATE FUNCTION dbo.sp_get_ref_divers(coderef text, valref text) RETURNS SETOF dbo.ref_divers
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.ref_divers WHERE coderef = $1 AND valref = $2 $$;
CREATE FUNCTION dbo.sp_getcol_ref_divers(coderef text) RETURNS SETOF dbo.ref_divers
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.ref_divers WHERE coderef = $1 ORDER BY ordre, valref $$;

-- ---------------------------------------------------------------- prestation categories
CREATE FUNCTION dbo.action_fac_categorie_prestations(mode text, idcategorie text, cdorganisme bpchar, libcategorie text,
    esttypespecial boolean, prefixecategorieoctagri text) RETURNS TABLE(rowsaffected integer, newid integer)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_categorie_prestations VALUES ($2, $3, $4, coalesce($5, false), $6);
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_categorie_prestations SET libcategorie = $4, esttypespecial = coalesce($5, false),
            prefixecategorieoctagri = $6 WHERE cdorganisme = $3 AND fac_categorie_prestations.idcategorie = $2;
    ELSE
        DELETE FROM dbo.fac_categorie_prestations WHERE cdorganisme = $3 AND fac_categorie_prestations.idcategorie = $2;
    END IF;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT n, NULL::integer;
END $$;
CREATE FUNCTION dbo.sp_get_fac_categorie_prestations(idcategorie text, cdorganisme bpchar) RETURNS SETOF dbo.fac_categorie_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_prestations WHERE idcategorie = trim($1) AND cdorganisme = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_categorie_prestations_all(withspecial boolean) RETURNS SETOF dbo.fac_categorie_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_prestations WHERE $1 OR NOT esttypespecial ORDER BY cdorganisme, idcategorie $$;
CREATE FUNCTION dbo.sp_getcol_fac_categorie_prestations_organisme(cdorganisme bpchar, withspecial boolean) RETURNS SETOF dbo.fac_categorie_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_prestations WHERE cdorganisme = $1 AND ($2 OR NOT esttypespecial) ORDER BY idcategorie $$;
CREATE FUNCTION dbo.sp_getexists_fac_categorie_prestations(cdorganisme bpchar, idcategorie text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_categorie_prestations WHERE cdorganisme = $1 AND idcategorie = trim($2) $$;
CREATE FUNCTION dbo.sp_getused_fac_categorie_prestations(cdorganisme bpchar, cdcategorie text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_prestations WHERE cdorganisme = $1 AND cdcategorie = trim($2) $$;

-- ---------------------------------------------------------------- prestations
CREATE FUNCTION dbo.sp_get_fac_prestations_id(idprestation integer) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE idprestation = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_prestations_code(cdorganisme bpchar, codeprestation text) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $1 AND codeprestation = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_all() RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations ORDER BY cdorganisme, codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organisme(cdorganisme bpchar) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $1 ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organismetypespecial(cdorganisme bpchar, typespecial text) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $1 AND typespecial LIKE $2 ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organismecategorie(cdorganisme bpchar, cdcategorie text) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $1 AND cdcategorie = trim($2) ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organismecategorietypespecial(cdorganisme bpchar, cdcategorie text, typespecial text) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $1 AND cdcategorie = trim($2) AND typespecial LIKE $3 ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organismedate(dt timestamp, cdorganisme bpchar) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $2 AND dtdebvalidite::date <= $1::date
    AND (dtfinvalidite IS NULL OR dtfinvalidite::date >= $1::date) ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getcol_fac_prestations_organismedatetypespecial(dt timestamp, cdorganisme bpchar, typespecial text) RETURNS SETOF dbo.fac_prestations
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_prestations WHERE cdorganisme = $2 AND typespecial LIKE $3 AND dtdebvalidite::date <= $1::date
    AND (dtfinvalidite IS NULL OR dtfinvalidite::date >= $1::date) ORDER BY codeprestation $$;
CREATE FUNCTION dbo.sp_getexists_fac_prestations(cdorganisme bpchar, cdprestation text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_prestations WHERE cdorganisme = $1 AND codeprestation = $2 $$;

-- ---------------------------------------------------------------- article categories
CREATE FUNCTION dbo.action_fac_categorie_article(mode text, idcategorie text, cdorganisme bpchar, libcategorie text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_categorie_article VALUES ($2, $3, $4);
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_categorie_article SET libcategorie = $4 WHERE cdorganisme = $3 AND fac_categorie_article.idcategorie = $2;
    ELSE
        DELETE FROM dbo.fac_categorie_article WHERE cdorganisme = $3 AND fac_categorie_article.idcategorie = $2;
    END IF;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT n, NULL::integer;
END $$;
CREATE FUNCTION dbo.sp_get_fac_categorie_article(idcategorie text, cdorganisme bpchar) RETURNS SETOF dbo.fac_categorie_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_article WHERE idcategorie = trim($1) AND cdorganisme = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_categorie_article_all() RETURNS SETOF dbo.fac_categorie_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_article ORDER BY cdorganisme, idcategorie $$;
CREATE FUNCTION dbo.sp_getcol_fac_categorie_article_organisme(cdorganisme bpchar) RETURNS SETOF dbo.fac_categorie_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_article WHERE cdorganisme = $1 ORDER BY idcategorie $$;
CREATE FUNCTION dbo.sp_getexists_fac_categorie_article(cdorganisme bpchar, idcategorie text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_categorie_article WHERE cdorganisme = $1 AND idcategorie = trim($2) $$;
CREATE FUNCTION dbo.sp_getused_fac_categorie_article(cdorganisme bpchar, cdcategorie text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT ((SELECT count(*) FROM dbo.fac_reference_articles WHERE cdorganisme = $1 AND cdcategorie = trim($2))
    + (SELECT count(*) FROM dbo.fac_tarif_article WHERE cdorganisme = $1 AND cdcategorie = trim($2)))::integer $$;

-- ---------------------------------------------------------------- article references
CREATE FUNCTION dbo.action_fac_reference_articles(mode text, idreference text, cdcategorie text, cdorganisme bpchar,
    libreference text, reffournisseur text, typespecial text, estarticlecotisation boolean, cdoffreservice integer, codeexterne text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_reference_articles VALUES ($2, $4, $3, $5, $6, $7, coalesce($8, false), nullif($9, 0), $10);
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_reference_articles r SET libreference = $5, reffournisseur = $6, typespecial = $7,
            estarticlecotisation = coalesce($8, false), cdoffreservice = nullif($9, 0), codeexterne = $10
         WHERE r.cdorganisme = $4 AND r.cdcategorie = $3 AND r.idreference = $2;
    ELSE
        DELETE FROM dbo.fac_reference_articles r WHERE r.cdorganisme = $4 AND r.cdcategorie = $3 AND r.idreference = $2;
    END IF;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT n, NULL::integer;
END $$;
CREATE FUNCTION dbo.sp_get_fac_reference_articles(idreference text, cdcategorie text, cdorganisme bpchar) RETURNS SETOF dbo.fac_reference_articles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_reference_articles WHERE idreference = trim($1) AND cdcategorie = trim($2) AND cdorganisme = $3 $$;
CREATE FUNCTION dbo.sp_getcol_fac_reference_articles_all() RETURNS SETOF dbo.fac_reference_articles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_reference_articles ORDER BY cdorganisme, cdcategorie, idreference $$;
CREATE FUNCTION dbo.sp_getcol_fac_reference_articles_organisme(cdorganisme bpchar) RETURNS SETOF dbo.fac_reference_articles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_reference_articles WHERE cdorganisme = $1 ORDER BY cdcategorie, idreference $$;
CREATE FUNCTION dbo.sp_getcol_fac_reference_articles_organismecategorie(cdorganisme bpchar, cdcategorie text) RETURNS SETOF dbo.fac_reference_articles
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_reference_articles WHERE cdorganisme = $1 AND cdcategorie = trim($2) ORDER BY idreference $$;
CREATE FUNCTION dbo.sp_getexists_fac_reference_articles(cdorganisme bpchar, cdcategorie text, idreference text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_reference_articles WHERE cdorganisme = $1 AND cdcategorie = trim($2) AND idreference = trim($3) $$;
CREATE FUNCTION dbo.sp_getexists_fac_reference_articles_codeexterne(codeexterne text, cdorganisme bpchar, cdcategorie text, idreference text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_reference_articles WHERE codeexterne = $1
    AND NOT (cdorganisme = $2 AND cdcategorie = trim($3) AND idreference = trim($4)) $$;
CREATE FUNCTION dbo.sp_getused_fac_reference_articles(cdorganisme bpchar, cdcategorie text, cdreference text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article WHERE cdorganisme = $1 AND cdcategorie = trim($2) AND cdreference = trim($3) $$;

-- ---------------------------------------------------------------- service offers
CREATE FUNCTION dbo.sp_get_fac_offre_service(idoffreservice integer) RETURNS SETOF dbo.fac_offre_service
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_offre_service WHERE idoffreservice = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_offre_service_all() RETURNS SETOF dbo.fac_offre_service
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_offre_service ORDER BY cdorganisme, intitule $$;
CREATE FUNCTION dbo.sp_getcol_fac_offre_service_organisme(cdorganisme bpchar) RETURNS SETOF dbo.fac_offre_service
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_offre_service WHERE cdorganisme = $1 ORDER BY intitule $$;
CREATE FUNCTION dbo.sp_getused_fac_offre_service(cdoffreservice integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_reference_articles WHERE cdoffreservice = $1 $$;

-- ---------------------------------------------------------------- VAT sectors
CREATE FUNCTION dbo.sp_get_fac_secteur_tva(idsecteurtva integer) RETURNS SETOF dbo.fac_secteur_tva
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_secteur_tva WHERE idsecteurtva = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_secteur_tva_all() RETURNS SETOF dbo.fac_secteur_tva
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_secteur_tva ORDER BY cdcomptabilite, codetva, dtdebvalidite $$;
CREATE FUNCTION dbo.sp_getcol_fac_secteur_tva_actif(dt date) RETURNS SETOF dbo.fac_secteur_tva
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_secteur_tva WHERE coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdcomptabilite, codetva $$;
CREATE FUNCTION dbo.sp_getcol_fac_secteur_tva_actifcomptabilite(dt date, cdcomptabilite text) RETURNS SETOF dbo.fac_secteur_tva
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_secteur_tva WHERE cdcomptabilite = trim($2) AND coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY codetva $$;
CREATE FUNCTION dbo.sp_getchevauchement_fac_secteur_tva(idsecteurtva integer, dtdebvalidite date, dtfinvalidite date,
    cdcomptabilite text, codetva text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_secteur_tva t WHERE t.idsecteurtva <> coalesce($1, 0)
    AND t.cdcomptabilite = trim($4) AND t.codetva = $5
    AND coalesce(t.dtdebvalidite, '-infinity') <= coalesce($3, 'infinity') AND coalesce(t.dtfinvalidite, 'infinity') >= coalesce($2, '-infinity') $$;
CREATE FUNCTION dbo.sp_getincoherent_fac_secteur_tva(cdsecteurtva integer, dtdebvalidite date, dtfinvalidite date) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article t WHERE t.cdsecteurtva = $1
    AND (coalesce(t.dtdebvalidite, '-infinity') < coalesce($2, '-infinity') OR coalesce(t.dtfinvalidite, 'infinity') > coalesce($3, 'infinity')) $$;
CREATE FUNCTION dbo.sp_getused_fac_secteur_tva(cdsecteurtva integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article WHERE cdsecteurtva = $1 $$;

-- ---------------------------------------------------------------- analytic and budget accounts
CREATE FUNCTION dbo.sp_get_fac_compte_analytique_id(idcompteanalytique integer) RETURNS SETOF dbo.fac_compte_analytique
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_analytique WHERE idcompteanalytique = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_compte_analytique_actifnumcomptabilite(dt date, numcompte text, cdcomptabilite text) RETURNS SETOF dbo.fac_compte_analytique
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_analytique WHERE numcompte = $2 AND cdcomptabilite = trim($3)
    AND coalesce(dtdebvalidite, '-infinity') <= $1 AND coalesce(dtfinvalidite, 'infinity') >= $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_analytique_all() RETURNS SETOF dbo.fac_compte_analytique
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_analytique ORDER BY cdcomptabilite, numcompte, dtdebvalidite $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_analytique_actif(dt date) RETURNS SETOF dbo.fac_compte_analytique
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_analytique WHERE coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdcomptabilite, numcompte $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_analytique_actifcomptabilite(dt date, cdcomptabilite text) RETURNS SETOF dbo.fac_compte_analytique
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_analytique WHERE cdcomptabilite = trim($2) AND coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY numcompte $$;
CREATE FUNCTION dbo.sp_getchevauchement_fac_compte_analytique(idcompteanalytique integer, dtdebvalidite date, dtfinvalidite date,
    cdcomptabilite text, numcompte text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_compte_analytique c WHERE c.idcompteanalytique <> coalesce($1, 0)
    AND c.cdcomptabilite = trim($4) AND c.numcompte = $5
    AND coalesce(c.dtdebvalidite, '-infinity') <= coalesce($3, 'infinity') AND coalesce(c.dtfinvalidite, 'infinity') >= coalesce($2, '-infinity') $$;
CREATE FUNCTION dbo.sp_getincoherent_fac_compte_analytique(cdcompteanalytique integer, dtdebvalidite date, dtfinvalidite date) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article t WHERE t.cdcompteanalytique = $1
    AND (coalesce(t.dtdebvalidite, '-infinity') < coalesce($2, '-infinity') OR coalesce(t.dtfinvalidite, 'infinity') > coalesce($3, 'infinity')) $$;
CREATE FUNCTION dbo.sp_getused_fac_compte_analytique(cdcompteanalytique integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article WHERE cdcompteanalytique = $1 $$;

CREATE FUNCTION dbo.sp_get_fac_compte_budgetaire_id(idcomptebudgetaire integer) RETURNS SETOF dbo.fac_compte_budgetaire
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_budgetaire WHERE idcomptebudgetaire = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_compte_budgetaire_actifnumcomptabilite(dt date, numcompte text, cdcomptabilite text) RETURNS SETOF dbo.fac_compte_budgetaire
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_budgetaire WHERE numcompte = $2 AND cdcomptabilite = trim($3)
    AND coalesce(dtdebvalidite, '-infinity') <= $1 AND coalesce(dtfinvalidite, 'infinity') >= $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_budgetaire_all() RETURNS SETOF dbo.fac_compte_budgetaire
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_budgetaire ORDER BY cdcomptabilite, numcompte, dtdebvalidite $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_budgetaire_actif(dt date) RETURNS SETOF dbo.fac_compte_budgetaire
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_budgetaire WHERE coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdcomptabilite, numcompte $$;
CREATE FUNCTION dbo.sp_getcol_fac_compte_budgetaire_actifcomptabilite(dt date, cdcomptabilite text) RETURNS SETOF dbo.fac_compte_budgetaire
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_compte_budgetaire WHERE cdcomptabilite = trim($2) AND coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY numcompte $$;
CREATE FUNCTION dbo.sp_getchevauchement_fac_compte_budgetaire(idcomptebudgetaire integer, dtdebvalidite date, dtfinvalidite date,
    cdcomptabilite text, numcompte text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_compte_budgetaire c WHERE c.idcomptebudgetaire <> coalesce($1, 0)
    AND c.cdcomptabilite = trim($4) AND c.numcompte = $5
    AND coalesce(c.dtdebvalidite, '-infinity') <= coalesce($3, 'infinity') AND coalesce(c.dtfinvalidite, 'infinity') >= coalesce($2, '-infinity') $$;
CREATE FUNCTION dbo.sp_getincoherent_fac_compte_budgetaire(cdcomptebudgetaire integer, dtdebvalidite date, dtfinvalidite date) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article t WHERE t.cdcomptebudgetaire = $1
    AND (coalesce(t.dtdebvalidite, '-infinity') < coalesce($2, '-infinity') OR coalesce(t.dtfinvalidite, 'infinity') > coalesce($3, 'infinity')) $$;
CREATE FUNCTION dbo.sp_getused_fac_compte_budgetaire(cdcomptebudgetaire integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article WHERE cdcomptebudgetaire = $1 $$;

-- ---------------------------------------------------------------- tariffs
CREATE FUNCTION dbo.sp_get_fac_tarif_article(idtarifarticle integer) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE idtarifarticle = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_tarif_article_actifcategoriereferenceorganisme(dt date, cdcategorie text, cdreference text, cdorganisme bpchar)
RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE cdcategorie = trim($2) AND cdreference = trim($3) AND cdorganisme = $4
    AND coalesce(dtdebvalidite, '-infinity') <= $1 AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY dtdebvalidite DESC LIMIT 1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_all() RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article ORDER BY cdorganisme, cdcategorie, cdreference, dtdebvalidite $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_actif(dt date) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdorganisme, cdcategorie, cdreference $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_actifcategorie(dt date, cdcategorie text) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE cdcategorie = trim($2) AND coalesce(dtdebvalidite, '-infinity') <= $1
    AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdorganisme, cdreference $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_actifcategoriereference(dt date, cdcategorie text, cdreference text) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE cdcategorie = trim($2) AND cdreference = trim($3)
    AND coalesce(dtdebvalidite, '-infinity') <= $1 AND coalesce(dtfinvalidite, 'infinity') >= $1 ORDER BY cdorganisme $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_actiforganisme(dt date, cdorganisme bpchar, testestarticlecotisation boolean,
    estarticlecotisation boolean) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT t.* FROM dbo.fac_tarif_article t
    JOIN dbo.fac_reference_articles r ON r.cdorganisme = t.cdorganisme AND r.cdcategorie = t.cdcategorie AND r.idreference = t.cdreference
    WHERE t.cdorganisme = $2 AND coalesce(t.dtdebvalidite, '-infinity') <= $1 AND coalesce(t.dtfinvalidite, 'infinity') >= $1
      AND (NOT $3 OR r.estarticlecotisation = $4) ORDER BY t.cdcategorie, t.cdreference $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_categorieorganisme(cdcategorie text, cdorganisme bpchar) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE cdcategorie = trim($1) AND cdorganisme = $2 ORDER BY cdreference, dtdebvalidite $$;
CREATE FUNCTION dbo.sp_getcol_fac_tarif_article_categorieorganismereference(cdcategorie text, cdreference text, cdorganisme bpchar) RETURNS SETOF dbo.fac_tarif_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_tarif_article WHERE cdcategorie = trim($1) AND cdreference = trim($2) AND cdorganisme = $3 ORDER BY dtdebvalidite $$;

CREATE FUNCTION dbo.sp_getchevauchement_fac_tarif_article(idtarifarticle integer, dtdebvalidite date, dtfinvalidite date,
    cdorganisme bpchar, cdcategorie text, cdreference text) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_tarif_article t WHERE t.idtarifarticle <> coalesce($1, 0)
    AND t.cdorganisme = $4 AND t.cdcategorie = trim($5) AND t.cdreference = trim($6)
    AND coalesce(t.dtdebvalidite, '-infinity') <= coalesce($3, 'infinity') AND coalesce(t.dtfinvalidite, 'infinity') >= coalesce($2, '-infinity') $$;

-- ---------------------------------------------------------------- circulation documents
-- Stock movements entered directly (BaseMvtDocCirc): a positive number of documents added to (Sens 1) or taken
-- from (Sens 2) the stock, an operation type (REF_DIVERS 'TYPE_OPE_DOC_CIRC': A, D, E, L, R), its date and, for a
-- distribution or a return, the breeder. The orders' share of the inventory is in 80_reference_usage.sql.
CREATE TABLE dbo.mvt_doc_circ (
    idmvtdoccirc serial PRIMARY KEY,
    nbdocuments numeric(18,2) NOT NULL CHECK (nbdocuments > 0),
    sens integer NOT NULL CHECK (sens IN (1, 2)),
    typeoperation varchar(5) NOT NULL,
    dtoperation timestamp NOT NULL,
    typetiers integer NULL,
    numerotiers varchar(16) NULL,
    commentaire varchar(255) NULL);
CREATE FUNCTION dbo.action_mvt_doc_circ(mode text, idmvtdoccirc integer, nbdocuments numeric, sens integer, typeoperation text,
    dtoperation timestamp, typetiers integer, numerotiers text, commentaire text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.mvt_doc_circ AS x (nbdocuments, sens, typeoperation, dtoperation, typetiers, numerotiers, commentaire)
        VALUES ($3, $4, $5, $6, $7, $8, nullif($9, ''))
        RETURNING x.idmvtdoccirc INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.mvt_doc_circ AS x SET nbdocuments = $3, sens = $4, typeoperation = $5, dtoperation = $6, typetiers = $7,
            numerotiers = $8, commentaire = nullif($9, '')
         WHERE x.idmvtdoccirc = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.mvt_doc_circ AS x WHERE x.idmvtdoccirc = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_mvt_doc_circ(idmvtdoccirc integer) RETURNS SETOF dbo.mvt_doc_circ
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.mvt_doc_circ WHERE idmvtdoccirc = $1 $$;
CREATE FUNCTION dbo.sp_getcol_mvt_doc_circ() RETURNS SETOF dbo.mvt_doc_circ
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.mvt_doc_circ ORDER BY dtoperation, idmvtdoccirc $$;

-- ---------------------------------------------------------------- Action procedures of the entities above
-- CompteAnalytique (FAC_COMPTE_ANALYTIQUE)
CREATE FUNCTION dbo.action_fac_compte_analytique(mode text, idcompteanalytique integer, cdcomptabilite varchar(200), numcompte varchar(200), libelle varchar(200), dtdebvalidite date, dtfinvalidite date)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_compte_analytique AS x (cdcomptabilite, numcompte, libelle, dtdebvalidite, dtfinvalidite)
        VALUES ($3, $4, $5, $6, $7)
        RETURNING x.idcompteanalytique INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_compte_analytique AS x SET cdcomptabilite = $3, numcompte = $4, libelle = $5, dtdebvalidite = $6, dtfinvalidite = $7
         WHERE x.idcompteanalytique = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_compte_analytique AS x WHERE x.idcompteanalytique = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- CompteBudgetaire (FAC_COMPTE_BUDGETAIRE)
CREATE FUNCTION dbo.action_fac_compte_budgetaire(mode text, idcomptebudgetaire integer, cdcomptabilite varchar(200), numcompte varchar(200), libelle varchar(200), dtdebvalidite date, dtfinvalidite date)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_compte_budgetaire AS x (cdcomptabilite, numcompte, libelle, dtdebvalidite, dtfinvalidite)
        VALUES ($3, $4, $5, $6, $7)
        RETURNING x.idcomptebudgetaire INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_compte_budgetaire AS x SET cdcomptabilite = $3, numcompte = $4, libelle = $5, dtdebvalidite = $6, dtfinvalidite = $7
         WHERE x.idcomptebudgetaire = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_compte_budgetaire AS x WHERE x.idcomptebudgetaire = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- OffreService (FAC_OFFRE_SERVICE)
CREATE FUNCTION dbo.action_fac_offre_service(mode text, idoffreservice integer, cdorganisme bpchar, intitule varchar(200), detail varchar(200), typecontrat varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_offre_service AS x (cdorganisme, intitule, detail, typecontrat)
        VALUES ($3, $4, $5, $6)
        RETURNING x.idoffreservice INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_offre_service AS x SET cdorganisme = $3, intitule = $4, detail = $5, typecontrat = $6
         WHERE x.idoffreservice = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_offre_service AS x WHERE x.idoffreservice = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Prestation (FAC_PRESTATIONS)
CREATE FUNCTION dbo.action_fac_prestations(mode text, idprestation integer, codeprestation varchar(200), cdorganisme bpchar, cdcategorie varchar(200), libprestation varchar(200), libforprint varchar(200), dtdebvalidite timestamp, dtfinvalidite timestamp, typespecial varchar(200), tauxremiseprelauto numeric(18,4), groupe varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_prestations AS x (codeprestation, cdorganisme, cdcategorie, libprestation, libforprint, dtdebvalidite, dtfinvalidite, typespecial, tauxremiseprelauto, groupe)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, $11, $12)
        RETURNING x.idprestation INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_prestations AS x SET codeprestation = $3, cdorganisme = $4, cdcategorie = $5, libprestation = $6, libforprint = $7, dtdebvalidite = $8, dtfinvalidite = $9, typespecial = $10, tauxremiseprelauto = $11, groupe = $12
         WHERE x.idprestation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_prestations AS x WHERE x.idprestation = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- SecteurTva (FAC_SECTEUR_TVA)
CREATE FUNCTION dbo.action_fac_secteur_tva(mode text, idsecteurtva integer, cdcomptabilite varchar(200), codetva varchar(200), tauxtva numeric(18,4), libelle varchar(200), dtdebvalidite date, dtfinvalidite date, typesecteurtva varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_secteur_tva AS x (cdcomptabilite, codetva, tauxtva, libelle, dtdebvalidite, dtfinvalidite, typesecteurtva)
        VALUES ($3, $4, $5, $6, $7, $8, $9)
        RETURNING x.idsecteurtva INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_secteur_tva AS x SET cdcomptabilite = $3, codetva = $4, tauxtva = $5, libelle = $6, dtdebvalidite = $7, dtfinvalidite = $8, typesecteurtva = $9
         WHERE x.idsecteurtva = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_secteur_tva AS x WHERE x.idsecteurtva = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- TarifArticle (FAC_TARIF_ARTICLE)
CREATE FUNCTION dbo.action_fac_tarif_article(mode text, idtarifarticle integer, cdorganisme bpchar, libelle varchar(200), montantunitht numeric(18,4), dtdebvalidite date, dtfinvalidite date, cdcategorie varchar(200), cdreference varchar(200), remisable boolean, cdcomptebudgetaire integer, cdcompteanalytique integer, cdsecteurtva integer, identifianttechnique varchar(200), rythmefacturation varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_tarif_article AS x (cdorganisme, libelle, montantunitht, dtdebvalidite, dtfinvalidite, cdcategorie, cdreference, remisable, cdcomptebudgetaire, cdcompteanalytique, cdsecteurtva, identifianttechnique, rythmefacturation)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, nullif($11, 0), nullif($12, 0), $13, $14, $15)
        RETURNING x.idtarifarticle INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_tarif_article AS x SET cdorganisme = $3, libelle = $4, montantunitht = $5, dtdebvalidite = $6, dtfinvalidite = $7, cdcategorie = $8, cdreference = $9, remisable = $10, cdcomptebudgetaire = nullif($11, 0), cdcompteanalytique = nullif($12, 0), cdsecteurtva = $13, identifianttechnique = $14, rythmefacturation = $15
         WHERE x.idtarifarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_tarif_article AS x WHERE x.idtarifarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

