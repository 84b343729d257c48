-- ATM batches, debt transfers, direct-debit memberships and SEPA records (tables, Action procedures, read procedures).

-- BordereauAtmDetail (FAC_BORDEREAU_ATM_DETAIL)
CREATE TABLE dbo.fac_bordereau_atm_detail (
    idbordereauatmdetail serial PRIMARY KEY,
    cdbordereauatm integer NULL,
    cdannee varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_bordereau_atm_detail(mode text, idbordereauatmdetail integer, cdbordereauatm integer, cdannee varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_bordereau_atm_detail AS x (cdbordereauatm, cdannee)
        VALUES ($3, $4)
        RETURNING x.idbordereauatmdetail INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_bordereau_atm_detail AS x SET cdbordereauatm = $3, cdannee = $4
         WHERE x.idbordereauatmdetail = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_bordereau_atm_detail AS x WHERE x.idbordereauatmdetail = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- BordereauTransDetteAtm (FAC_TRANSFERT_DETTE_ATM)
CREATE TABLE dbo.fac_transfert_dette_atm (
    idtransfertdetteatm serial PRIMARY KEY,
    cdorganisme varchar(200) NULL,
    anneecompta varchar(200) NULL,
    dtcreation date NULL,
    dtvalidation timestamp NULL,
    description varchar(200) NULL,
    numordre smallint NULL,
    campagne varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_transfert_dette_atm(mode text, idtransfertdetteatm integer, cdorganisme varchar(200), anneecompta varchar(200), dtcreation date, dtvalidation timestamp, description varchar(200), numordre smallint, campagne varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_transfert_dette_atm AS x (cdorganisme, anneecompta, dtcreation, dtvalidation, description, numordre, campagne)
        VALUES ($3, $4, $5, $6, $7, $8, $9)
        RETURNING x.idtransfertdetteatm INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_transfert_dette_atm AS x SET cdorganisme = $3, anneecompta = $4, dtcreation = $5, dtvalidation = $6, description = $7, numordre = $8, campagne = $9
         WHERE x.idtransfertdetteatm = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_transfert_dette_atm AS x WHERE x.idtransfertdetteatm = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- BordereauTransDetteAtmEnvoi (FAC_TRANSFERT_DETTE_ATM_ENVOI)
CREATE TABLE dbo.fac_transfert_dette_atm_envoi (
    idbordtransdetteatmenvoi serial PRIMARY KEY,
    cdtransfertdetteatm integer NULL,
    dtenvoi timestamp NULL,
    userenvoi varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_transfert_dette_atm_envoi(mode text, idbordtransdetteatmenvoi integer, cdtransfertdetteatm integer, dtenvoi timestamp, userenvoi varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_transfert_dette_atm_envoi AS x (cdtransfertdetteatm, dtenvoi, userenvoi)
        VALUES ($3, $4, $5)
        RETURNING x.idbordtransdetteatmenvoi INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_transfert_dette_atm_envoi AS x SET cdtransfertdetteatm = $3, dtenvoi = $4, userenvoi = $5
         WHERE x.idbordtransdetteatmenvoi = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_transfert_dette_atm_envoi AS x WHERE x.idbordtransdetteatmenvoi = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- AdhesionPrelAuto (FAC_ADH_PREL_AUTO)
CREATE TABLE dbo.fac_adh_prel_auto (
    idadhesion serial PRIMARY KEY,
    typetiers integer NULL,
    numerotiers varchar(200) NULL,
    numdetenteur varchar(200) NULL,
    cdorganisme varchar(200) NULL,
    cdcatprest varchar(200) NULL,
    dtdebutautorisation date NULL,
    dtfinautorisation date NULL,
    codebanque varchar(200) NULL,
    codeguichet varchar(200) NULL,
    numcompte varchar(200) NULL,
    clerib varchar(200) NULL,
    nombanque varchar(200) NULL,
    observations varchar(200) NULL,
    iban varchar(200) NULL,
    bic varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_adh_prel_auto(mode text, idadhesion integer, typetiers integer, numerotiers varchar(200), numdetenteur varchar(200), cdorganisme varchar(200), cdcatprest varchar(200), dtdebutautorisation date, dtfinautorisation date, codebanque varchar(200), codeguichet varchar(200), numcompte varchar(200), clerib varchar(200), nombanque varchar(200), observations varchar(200), iban varchar(200), bic varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_adh_prel_auto AS x (typetiers, numerotiers, numdetenteur, cdorganisme, cdcatprest, dtdebutautorisation, dtfinautorisation, codebanque, codeguichet, numcompte, clerib, nombanque, observations, iban, bic)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17)
        RETURNING x.idadhesion INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_adh_prel_auto AS x SET typetiers = $3, numerotiers = $4, numdetenteur = $5, cdorganisme = $6, cdcatprest = $7, dtdebutautorisation = $8, dtfinautorisation = $9, codebanque = $10, codeguichet = $11, numcompte = $12, clerib = $13, nombanque = $14, observations = $15, iban = $16, bic = $17
         WHERE x.idadhesion = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_adh_prel_auto AS x WHERE x.idadhesion = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- SepaMuse (FAC_MUSE_SEPA)
CREATE TABLE dbo.fac_muse_sepa (
    cdmusetitre integer PRIMARY KEY,
    iban varchar(200) NULL,
    bic varchar(200) NULL,
    nombanque varchar(200) NULL,
    refuniquemandat varchar(200) NULL,
    numribmuse integer NULL);
CREATE FUNCTION dbo.action_fac_muse_sepa(mode text, cdmusetitre integer, iban varchar(200), bic varchar(200), nombanque varchar(200), refuniquemandat varchar(200), numribmuse integer)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_muse_sepa AS x (cdmusetitre, iban, bic, nombanque, refuniquemandat, numribmuse)
        VALUES ($2, $3, $4, $5, $6, $7)
        RETURNING x.cdmusetitre INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_muse_sepa AS x SET iban = $3, bic = $4, nombanque = $5, refuniquemandat = $6, numribmuse = $7
         WHERE x.cdmusetitre = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_muse_sepa AS x WHERE x.cdmusetitre = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- TitreMuse (FAC_MUSE_TITRE): the title and the key of its Muse liquidation
CREATE TABLE dbo.fac_muse_titre (
    idmusetitre serial PRIMARY KEY,
    cdcomptabilite varchar(3) NULL,
    typefacture varchar(1) NULL,
    exercice varchar(4) NULL,
    numtitre integer NULL,
    dttitre date NULL,
    totalht numeric(18,4) NOT NULL DEFAULT 0,
    totalttc numeric(18,4) NOT NULL DEFAULT 0,
    resteapayer numeric(18,4) NOT NULL DEFAULT 0,
    niveaurelance varchar(10) NULL,
    dtdernierereLance timestamp NULL,
    indicateursynchromuse integer NOT NULL DEFAULT 0,
    diffmontantmuse numeric(18,4) NOT NULL DEFAULT 0,
    dtmaj timestamp NOT NULL DEFAULT now(),
    coetab varchar(10) NULL, cocomp varchar(10) NULL, tyliqu varchar(10) NULL, exerci integer NULL, joliqu varchar(10) NULL,
    nuliqu varchar(20) NULL, numand varchar(20) NULL, natier varchar(10) NULL, cotier varchar(20) NULL, nufact varchar(30) NULL,
    mtht numeric(18,4) NULL, mtttc numeric(18,4) NULL, lettra varchar(30) NULL, lettcara varchar(30) NULL, lettcaia varchar(30) NULL,
    nupiec integer NULL);
CREATE FUNCTION dbo.action_fac_muse_titre(mode text, idmusetitre integer, cdcomptabilite text, typefacture text, exercice text,
    numtitre integer, dttitre date, totalht numeric, totalttc numeric, resteapayer numeric, niveaurelance text, dtdernierereLance timestamp,
    indicateursynchromuse integer, diffmontantmuse numeric, dtmaj timestamp, coetab text, cocomp text, tyliqu text, exerci integer,
    joliqu text, nuliqu text, numand text, natier text, cotier text, nufact text, mtht numeric, mtttc numeric, lettra text,
    lettcara text, lettcaia text, nupiec integer)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_muse_titre AS x (cdcomptabilite, typefacture, exercice, numtitre, dttitre, totalht, totalttc, resteapayer,
            niveaurelance, dtdernierereLance, indicateursynchromuse, diffmontantmuse, dtmaj, coetab, cocomp, tyliqu, exerci, joliqu, nuliqu,
            numand, natier, cotier, nufact, mtht, mtttc, lettra, lettcara, lettcaia, nupiec)
        VALUES ($3, $4, $5, $6, $7, coalesce($8, 0), coalesce($9, 0), coalesce($10, 0), $11, $12, coalesce($13, 0), coalesce($14, 0),
            coalesce($15, now()), $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31)
        RETURNING x.idmusetitre INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_muse_titre AS x SET cdcomptabilite = $3, typefacture = $4, exercice = $5, numtitre = $6, dttitre = $7,
            totalht = coalesce($8, 0), totalttc = coalesce($9, 0), resteapayer = coalesce($10, 0), niveaurelance = $11,
            dtdernierereLance = $12, indicateursynchromuse = coalesce($13, 0), diffmontantmuse = coalesce($14, 0), dtmaj = coalesce($15, now()),
            coetab = $16, cocomp = $17, tyliqu = $18, exerci = $19, joliqu = $20, nuliqu = $21, numand = $22, natier = $23, cotier = $24,
            nufact = $25, mtht = $26, mtttc = $27, lettra = $28, lettcara = $29, lettcaia = $30, nupiec = $31
         WHERE x.idmusetitre = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_muse_titre AS x WHERE x.idmusetitre = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
