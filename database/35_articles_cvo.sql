-- Articles, contribution-type articles and CVO balances: tables and functions the module's own classes
-- Article/ArticleCollection, BaseArticle (CdeArticle), TypeCotisationArticle(+Collection) and BaseBilanCvo call.
-- Same style as database/20_factures.sql: Action functions return (rowsaffected, newid).

-- Article (FAC_ARTICLE): invoice lines
CREATE TABLE dbo.fac_article (
    idarticle serial PRIMARY KEY,
    cdfacture integer NOT NULL,
    cdtarifarticle integer NOT NULL,
    nbelement numeric(18,4) NOT NULL DEFAULT 0,
    tauxremise numeric(18,6) NOT NULL DEFAULT 0,
    observations varchar(150) NULL,
    octagriclerdo varchar(100) NULL);
CREATE FUNCTION dbo.action_fac_article(mode text, idarticle integer, cdfacture integer, cdtarifarticle integer, nbelement numeric, tauxremise numeric, observations varchar, octagriclerdo varchar)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_article AS x (cdfacture, cdtarifarticle, nbelement, tauxremise, observations, octagriclerdo)
        VALUES ($3, $4, $5, $6, $7, $8)
        RETURNING x.idarticle INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_article AS x SET cdfacture = $3, cdtarifarticle = $4, nbelement = $5, tauxremise = $6, observations = $7, octagriclerdo = $8
         WHERE x.idarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_article AS x WHERE x.idarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_article(idarticle integer) RETURNS SETOF dbo.fac_article LANGUAGE sql AS $$
    SELECT * FROM dbo.fac_article x WHERE x.idarticle = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_article_facture(cdfacture integer) RETURNS SETOF dbo.fac_article LANGUAGE sql AS $$
    SELECT * FROM dbo.fac_article x WHERE x.cdfacture = $1 ORDER BY x.idarticle $$;

-- CdeArticle (FAC_CDE_ARTICLE): order lines; the article columns are those BaseArticle reads
-- (skip this table if database/ already defines it, but keep these column names).
CREATE TABLE IF NOT EXISTS dbo.fac_cde_article (
    idarticlecommande serial PRIMARY KEY,
    cdcommande integer NOT NULL,
    cdtarifarticle integer NOT NULL,
    nbelement numeric(18,4) NOT NULL DEFAULT 0,
    tauxremise numeric(18,6) NOT NULL DEFAULT 0,
    observations varchar(150) NULL);
CREATE FUNCTION dbo.action_fac_cde_article(mode text, idarticlecommande integer, cdcommande integer, cdtarifarticle integer, nbelement numeric, tauxremise numeric, observations varchar)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_cde_article AS x (cdcommande, cdtarifarticle, nbelement, tauxremise, observations)
        VALUES ($3, $4, $5, $6, $7)
        RETURNING x.idarticlecommande INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_cde_article AS x SET cdcommande = $3, cdtarifarticle = $4, nbelement = $5, tauxremise = $6, observations = $7
         WHERE x.idarticlecommande = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_cde_article AS x WHERE x.idarticlecommande = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- TypeCotisationArticle (FAC_TYPE_COTISATION_ARTICLE): the articles a contribution type bills
CREATE TABLE dbo.fac_type_cotisation_article (
    idtypecotisationarticle serial PRIMARY KEY,
    cdtypecotisation integer NOT NULL,
    cdorganisme varchar(5) NULL,
    modedecompte varchar(4) NOT NULL,
    cdtarifarticle integer NOT NULL,
    quantitefixe numeric(18,4) NOT NULL DEFAULT 0,
    facultatif boolean NOT NULL DEFAULT false,
    facultatifactivedefaut boolean NOT NULL DEFAULT false);
CREATE FUNCTION dbo.action_fac_type_cotisation_article(mode text, idtypecotisationarticle integer, cdtypecotisation integer, cdorganisme varchar, modedecompte varchar, cdtarifarticle integer, quantitefixe numeric, facultatif boolean, facultatifactivedefaut boolean)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_type_cotisation_article AS x (cdtypecotisation, cdorganisme, modedecompte, cdtarifarticle, quantitefixe, facultatif, facultatifactivedefaut)
        VALUES ($3, $4, $5, $6, $7, $8, $9)
        RETURNING x.idtypecotisationarticle INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_type_cotisation_article AS x SET cdtypecotisation = $3, cdorganisme = $4, modedecompte = $5, cdtarifarticle = $6, quantitefixe = $7, facultatif = $8, facultatifactivedefaut = $9
         WHERE x.idtypecotisationarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_type_cotisation_article AS x WHERE x.idtypecotisationarticle = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_type_cotisation_article(idtypecotisationarticle integer) RETURNS SETOF dbo.fac_type_cotisation_article LANGUAGE sql AS $$
    SELECT * FROM dbo.fac_type_cotisation_article x WHERE x.idtypecotisationarticle = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_type_cotisation_article(cdtypecotisation integer) RETURNS SETOF dbo.fac_type_cotisation_article LANGUAGE sql AS $$
    SELECT * FROM dbo.fac_type_cotisation_article x WHERE x.cdtypecotisation = $1 ORDER BY x.idtypecotisationarticle $$;

-- CVO balances (storage behind V_FAC_BILAN_CVO): one row per piece, key (typepiece, codeexterne);
-- typepiece = Objets.TypeBilanCvo (1 Facture, 2 Bordereau, 3 BordereauAtm, 4 BordereauAtmDetail,
-- 5 BordereauTransfertDetteAtm, 6 Cotisation); especes = "B=ht;tva;ttc;ube;nb|O=..." (invariant culture).
CREATE TABLE dbo.fac_bilan_cvo (
    idbilancvo serial PRIMARY KEY,
    typepiece integer NOT NULL,
    codeexterne integer NOT NULL,
    libelletypepiece varchar(100) NULL,
    datepiece date NULL,
    libellepiece varchar(100) NULL,
    campagne varchar(4) NULL,
    cvobovinht numeric(18,4) NOT NULL DEFAULT 0,
    cvobovintva numeric(18,4) NOT NULL DEFAULT 0,
    cvobovinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvobovinube numeric(18,4) NOT NULL DEFAULT 0,
    cvobovinnbpieces integer NOT NULL DEFAULT 0,
    cvoforfaitbovinht numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitbovintva numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitbovinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitbovinube numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitbovinnbpieces integer NOT NULL DEFAULT 0,
    cvoovinht numeric(18,4) NOT NULL DEFAULT 0,
    cvoovintva numeric(18,4) NOT NULL DEFAULT 0,
    cvoovinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvoovinube numeric(18,4) NOT NULL DEFAULT 0,
    cvoovinnbpieces integer NOT NULL DEFAULT 0,
    cvocaprinht numeric(18,4) NOT NULL DEFAULT 0,
    cvocaprintva numeric(18,4) NOT NULL DEFAULT 0,
    cvocaprinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvocaprinube numeric(18,4) NOT NULL DEFAULT 0,
    cvocaprinnbpieces integer NOT NULL DEFAULT 0,
    cvoovincaprinht numeric(18,4) NOT NULL DEFAULT 0,
    cvoovincaprintva numeric(18,4) NOT NULL DEFAULT 0,
    cvoovincaprinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvoovincaprinube numeric(18,4) NOT NULL DEFAULT 0,
    cvoovincaprinnbpieces integer NOT NULL DEFAULT 0,
    cvoforfaitocht numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitoctva numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitocttc numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitocube numeric(18,4) NOT NULL DEFAULT 0,
    cvoforfaitocnbpieces integer NOT NULL DEFAULT 0,
    cvoequinht numeric(18,4) NOT NULL DEFAULT 0,
    cvoequintva numeric(18,4) NOT NULL DEFAULT 0,
    cvoequinttc numeric(18,4) NOT NULL DEFAULT 0,
    cvoequinube numeric(18,4) NOT NULL DEFAULT 0,
    cvoequinnbpieces integer NOT NULL DEFAULT 0,
    cvovolailleht numeric(18,4) NOT NULL DEFAULT 0,
    cvovolailletva numeric(18,4) NOT NULL DEFAULT 0,
    cvovolaillettc numeric(18,4) NOT NULL DEFAULT 0,
    cvovolailleube numeric(18,4) NOT NULL DEFAULT 0,
    cvovolaillenbpieces integer NOT NULL DEFAULT 0,
    cvototalht numeric(18,4) NOT NULL DEFAULT 0,
    cvototaltva numeric(18,4) NOT NULL DEFAULT 0,
    cvototalttc numeric(18,4) NOT NULL DEFAULT 0,
    cvototalube numeric(18,4) NOT NULL DEFAULT 0,
    cvototalnbpieces integer NOT NULL DEFAULT 0,
    especes varchar(2000) NULL,
    UNIQUE (typepiece, codeexterne));
CREATE VIEW dbo.v_fac_bilan_cvo AS SELECT * FROM dbo.fac_bilan_cvo;
CREATE FUNCTION dbo.action_fac_bilan_cvo(mode text, idbilancvo integer, typepiece integer, codeexterne integer, libelletypepiece varchar, datepiece date, libellepiece varchar, campagne varchar, cvobovinht numeric, cvobovintva numeric, cvobovinttc numeric, cvobovinube numeric, cvobovinnbpieces integer, cvoforfaitbovinht numeric, cvoforfaitbovintva numeric, cvoforfaitbovinttc numeric, cvoforfaitbovinube numeric, cvoforfaitbovinnbpieces integer, cvoovinht numeric, cvoovintva numeric, cvoovinttc numeric, cvoovinube numeric, cvoovinnbpieces integer, cvocaprinht numeric, cvocaprintva numeric, cvocaprinttc numeric, cvocaprinube numeric, cvocaprinnbpieces integer, cvoovincaprinht numeric, cvoovincaprintva numeric, cvoovincaprinttc numeric, cvoovincaprinube numeric, cvoovincaprinnbpieces integer, cvoforfaitocht numeric, cvoforfaitoctva numeric, cvoforfaitocttc numeric, cvoforfaitocube numeric, cvoforfaitocnbpieces integer, cvoequinht numeric, cvoequintva numeric, cvoequinttc numeric, cvoequinube numeric, cvoequinnbpieces integer, cvovolailleht numeric, cvovolailletva numeric, cvovolaillettc numeric, cvovolailleube numeric, cvovolaillenbpieces integer, cvototalht numeric, cvototaltva numeric, cvototalttc numeric, cvototalube numeric, cvototalnbpieces integer, especes varchar)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_bilan_cvo AS x (typepiece, codeexterne, libelletypepiece, datepiece, libellepiece, campagne, cvobovinht, cvobovintva, cvobovinttc, cvobovinube, cvobovinnbpieces, cvoforfaitbovinht, cvoforfaitbovintva, cvoforfaitbovinttc, cvoforfaitbovinube, cvoforfaitbovinnbpieces, cvoovinht, cvoovintva, cvoovinttc, cvoovinube, cvoovinnbpieces, cvocaprinht, cvocaprintva, cvocaprinttc, cvocaprinube, cvocaprinnbpieces, cvoovincaprinht, cvoovincaprintva, cvoovincaprinttc, cvoovincaprinube, cvoovincaprinnbpieces, cvoforfaitocht, cvoforfaitoctva, cvoforfaitocttc, cvoforfaitocube, cvoforfaitocnbpieces, cvoequinht, cvoequintva, cvoequinttc, cvoequinube, cvoequinnbpieces, cvovolailleht, cvovolailletva, cvovolaillettc, cvovolailleube, cvovolaillenbpieces, cvototalht, cvototaltva, cvototalttc, cvototalube, cvototalnbpieces, especes)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41, $42, $43, $44, $45, $46, $47, $48, $49, $50, $51, $52, $53, $54)
        RETURNING x.idbilancvo INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_bilan_cvo AS x SET typepiece = $3, codeexterne = $4, libelletypepiece = $5, datepiece = $6, libellepiece = $7, campagne = $8, cvobovinht = $9, cvobovintva = $10, cvobovinttc = $11, cvobovinube = $12, cvobovinnbpieces = $13, cvoforfaitbovinht = $14, cvoforfaitbovintva = $15, cvoforfaitbovinttc = $16, cvoforfaitbovinube = $17, cvoforfaitbovinnbpieces = $18, cvoovinht = $19, cvoovintva = $20, cvoovinttc = $21, cvoovinube = $22, cvoovinnbpieces = $23, cvocaprinht = $24, cvocaprintva = $25, cvocaprinttc = $26, cvocaprinube = $27, cvocaprinnbpieces = $28, cvoovincaprinht = $29, cvoovincaprintva = $30, cvoovincaprinttc = $31, cvoovincaprinube = $32, cvoovincaprinnbpieces = $33, cvoforfaitocht = $34, cvoforfaitoctva = $35, cvoforfaitocttc = $36, cvoforfaitocube = $37, cvoforfaitocnbpieces = $38, cvoequinht = $39, cvoequintva = $40, cvoequinttc = $41, cvoequinube = $42, cvoequinnbpieces = $43, cvovolailleht = $44, cvovolailletva = $45, cvovolaillettc = $46, cvovolailleube = $47, cvovolaillenbpieces = $48, cvototalht = $49, cvototaltva = $50, cvototalttc = $51, cvototalube = $52, cvototalnbpieces = $53, especes = $54
         WHERE x.idbilancvo = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_bilan_cvo AS x WHERE x.idbilancvo = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_v_fac_bilan_cvo_facture(cdfacture integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT * FROM dbo.v_fac_bilan_cvo x WHERE x.typepiece = 1 AND x.codeexterne = $1 $$;
CREATE FUNCTION dbo.sp_get_v_fac_bilan_cvo_complementcotisation(cdcomplcotisation integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT * FROM dbo.v_fac_bilan_cvo x WHERE x.typepiece = 6 AND x.codeexterne = $1 $$;
CREATE FUNCTION dbo.sp_get_v_fac_bilan_cvo_transfertdetteatm(cdtransfertdetteatm integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT * FROM dbo.v_fac_bilan_cvo x WHERE x.typepiece = 5 AND x.codeexterne = $1 $$;
CREATE FUNCTION dbo.sp_get_v_fac_bilan_cvo_bordereau(cdbordereau integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT * FROM dbo.v_fac_bilan_cvo x WHERE x.typepiece = 2 AND x.codeexterne = $1 $$;
CREATE FUNCTION dbo.sp_get_v_fac_bilan_cvo_bordereauatmdetail(cdbordereauatmdetail integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT * FROM dbo.v_fac_bilan_cvo x WHERE x.typepiece = 4 AND x.codeexterne = $1 $$;
-- Collections of balances of the pieces of a slip (BilanCvoFactureCollection, BilanCvoCotisationCollection).
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_facture_bordereauatm(cdbordereauatm integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT b.* FROM dbo.v_fac_bilan_cvo b JOIN dbo.fac_facture f ON f.idfacture = b.codeexterne
     WHERE b.typepiece = 1 AND f.cdbordereauatm = $1 ORDER BY b.datepiece, b.codeexterne $$;
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_cotisation_bordereautransfertdetteatm(cdtransfertdetteatm integer) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql AS $$
    SELECT b.* FROM dbo.v_fac_bilan_cvo b JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = b.codeexterne
     WHERE b.typepiece = 6 AND c.cdtransfertdetteatm = $1 ORDER BY b.datepiece, b.codeexterne $$;
