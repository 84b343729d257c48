-- Payment bordereaux, ATM reversal bordereaux and their yearly lines, payment and order lots, CVO debt transfers,
-- direct-debit memberships and due dates, Muse titles with their SEPA records and balance lines: tables, Action
-- procedures (rowsaffected, newid) and read procedures of the classes Bordereau, BordereauAtm(+Detail), LotPaiements,
-- LotCde, BordereauTransDetteAtm(+Envoi), AdhesionPrelAuto, EcheancePrelAuto, TitreMuse, SepaMuse and ResteMuse.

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
        -- A new slip numbered 0 takes the next number of its organisation and accounting year.
        INSERT INTO dbo.fac_transfert_dette_atm AS x (cdorganisme, anneecompta, dtcreation, dtvalidation, description, numordre, campagne)
        VALUES ($3, $4, $5, $6, $7, coalesce(nullif($8, 0), (SELECT coalesce(max(y.numordre), 0) + 1 FROM dbo.fac_transfert_dette_atm y
                                                            WHERE y.cdorganisme = $3 AND y.anneecompta = $4)), $9)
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

-- ===================================================================================================================
-- Payment bordereaux, ATM reversal bordereaux, payment lots and order lots (classes Bordereau, BordereauAtm,
-- LotPaiements, LotCde): a number 0 on an add takes the next number of the organisation and year.
-- ===================================================================================================================

-- Bordereau (FAC_BORDEREAU): the payments of a validation type for a contribution type; its invoices are those of its
-- payments (FAC_PAIEMENT.CdBordereau).
CREATE TABLE dbo.fac_bordereau (
    idbordereau serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    anneecompta varchar(2) NOT NULL,
    numordre smallint NOT NULL,
    dtemission date NULL,
    dtvalidation date NULL,
    cdtypevalidation varchar(4) NULL,
    cdtypecotisation integer NULL,
    modetri char(1) NULL,
    cdbordereauatm integer NULL);
CREATE FUNCTION dbo.action_fac_bordereau(mode text, idbordereau integer, cdorganisme text, anneecompta text, numordre smallint,
    dtemission timestamp, dtvalidation timestamp, cdtypevalidation text, cdtypecotisation integer, modetri text, cdbordereauatm integer)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_bordereau AS x (cdorganisme, anneecompta, numordre, dtemission, dtvalidation, cdtypevalidation,
            cdtypecotisation, modetri, cdbordereauatm)
        VALUES ($3, $4, coalesce(nullif($5, 0), (SELECT coalesce(max(y.numordre), 0) + 1 FROM dbo.fac_bordereau y
                                                 WHERE y.cdorganisme = $3 AND y.anneecompta = $4)),
                $6::date, $7::date, $8, $9, $10, $11)
        RETURNING x.idbordereau INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_bordereau AS x SET cdorganisme = $3, anneecompta = $4, numordre = $5, dtemission = $6::date,
            dtvalidation = $7::date, cdtypevalidation = $8, cdtypecotisation = $9, modetri = $10, cdbordereauatm = $11
         WHERE x.idbordereau = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_bordereau AS x WHERE x.idbordereau = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_bordereau_id(idbordereau integer) RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau x WHERE x.idbordereau = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_all() RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau x ORDER BY x.anneecompta DESC, x.cdorganisme, x.numordre DESC $$;
CREATE FUNCTION dbo.sp_getcol_fac_bordereau(cdorganisme text, anneecompta text) RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau x WHERE x.cdorganisme = $1 AND x.anneecompta = $2 ORDER BY x.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_bordereauatm(cdbordereauatm integer) RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau x WHERE x.cdbordereauatm = $1 ORDER BY x.anneecompta, x.numordre $$;
-- Bordereaux of an accounting set-up and year with at least one invoice, every invoice holding a Muse title (and with
-- @AvecNumFactRenseigne, every title holding its Muse invoice number).
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_titrescompletes(cdcomptabilite text, anneecompta text, avecnumfactrenseigne boolean)
    RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT b.* FROM dbo.fac_bordereau b JOIN interservices.organisme o ON o.cdorganisme = b.cdorganisme
     WHERE o.cdcomptabilite = $1 AND b.anneecompta = $2
       AND EXISTS (SELECT 1 FROM dbo.fac_paiement p WHERE p.cdbordereau = b.idbordereau)
       AND NOT EXISTS (SELECT 1 FROM dbo.fac_paiement p JOIN dbo.fac_facture f ON f.idfacture = p.cdfacture
                         LEFT JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
                        WHERE p.cdbordereau = b.idbordereau
                          AND (t.idmusetitre IS NULL OR (coalesce($3, false) AND coalesce(t.nufact, '') = '')))
     ORDER BY b.numordre $$;
-- Validated bordereaux of an organisation and year, up to a validation date, not reversed to the ATM yet, whose
-- contribution type bills a prestation of special type LIKE @TypeSpecial ('CVO%').
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_disponibleatm(cdorganisme text, dtmaxbordereau timestamp, typespecial text, anneecompta text)
    RETURNS SETOF dbo.fac_bordereau LANGUAGE sql STABLE AS $$
    SELECT b.* FROM dbo.fac_bordereau b
      JOIN dbo.fac_type_cotisation t ON t.idtypecotisation = b.cdtypecotisation
      JOIN dbo.fac_prestations p ON p.idprestation = t.cdprestation
     WHERE b.cdorganisme = $1 AND b.dtvalidation IS NOT NULL AND b.dtvalidation <= $2::date AND coalesce(p.typespecial, '') LIKE $3
       AND b.anneecompta = $4 AND b.cdbordereauatm IS NULL
     ORDER BY b.numordre $$;

-- BordereauAtm (FAC_BORDEREAU_ATM): the reversal of CVO titles and bordereaux to the ATM
CREATE TABLE dbo.fac_bordereau_atm (
    idbordereauatm serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    anneecompta varchar(2) NOT NULL,
    numordre smallint NOT NULL,
    dtcreation date NULL,
    dtcloturecompte date NULL,
    dtvalidation date NULL,
    description varchar(255) NULL);
CREATE FUNCTION dbo.action_fac_bordereau_atm(mode text, idbordereauatm integer, cdorganisme text, anneecompta text, numordre smallint,
    dtcreation timestamp, dtcloturecompte timestamp, dtvalidation timestamp, description text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_bordereau_atm AS x (cdorganisme, anneecompta, numordre, dtcreation, dtcloturecompte, dtvalidation, description)
        VALUES ($3, $4, coalesce(nullif($5, 0), (SELECT coalesce(max(y.numordre), 0) + 1 FROM dbo.fac_bordereau_atm y
                                                 WHERE y.cdorganisme = $3 AND y.anneecompta = $4)),
                $6::date, $7::date, $8::date, $9)
        RETURNING x.idbordereauatm INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_bordereau_atm AS x SET cdorganisme = $3, anneecompta = $4, numordre = $5, dtcreation = $6::date,
            dtcloturecompte = $7::date, dtvalidation = $8::date, description = $9
         WHERE x.idbordereauatm = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_bordereau_atm AS x WHERE x.idbordereauatm = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_bordereau_atm_id(idbordereauatm integer) RETURNS SETOF dbo.fac_bordereau_atm LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau_atm x WHERE x.idbordereauatm = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_atm(cdorganisme text, anneecompta text) RETURNS SETOF dbo.fac_bordereau_atm LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau_atm x WHERE x.cdorganisme = $1 AND x.anneecompta = $2 ORDER BY x.numordre $$;

-- BordereauAtmDetail: the yearly lines of an ATM bordereau (year on two digits)
CREATE FUNCTION dbo.sp_get_fac_bordereau_atm_detail(idbordereauatmdetail integer) RETURNS SETOF dbo.fac_bordereau_atm_detail
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau_atm_detail x WHERE x.idbordereauatmdetail = $1 $$;
CREATE FUNCTION dbo.sp_getexists_fac_bordereau_atm_detail(cdbordereauatm integer, cdannee text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_bordereau_atm_detail x WHERE x.cdbordereauatm = $1 AND x.cdannee = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_bordereau_atm_detail(cdbordereauatm integer) RETURNS SETOF dbo.fac_bordereau_atm_detail
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_bordereau_atm_detail x WHERE x.cdbordereauatm = $1 ORDER BY x.cdannee $$;

-- CVO balance of a bordereau (type 2): the sum of the balances of its invoices (those of its payments), species by
-- species ("K=ht;tva;ttc;ube;nb|..."), as Bordereau.BilanCvo sums them; the campaign is its contribution type's.
CREATE VIEW dbo.v_fac_bilan_cvo_bordereau AS
    WITH fb AS (SELECT DISTINCT p.cdbordereau, p.cdfacture FROM dbo.fac_paiement p WHERE p.cdbordereau IS NOT NULL),
    bil AS (SELECT fb.cdbordereau, v.* FROM fb JOIN dbo.v_fac_bilan_cvo v ON v.typepiece = 1 AND v.codeexterne = fb.cdfacture),
    esp AS (SELECT bil.cdbordereau, split_part(seg, '=', 1) AS k,
                   sum(split_part(split_part(seg, '=', 2), ';', 1)::numeric) AS ht, sum(split_part(split_part(seg, '=', 2), ';', 2)::numeric) AS tva,
                   sum(split_part(split_part(seg, '=', 2), ';', 3)::numeric) AS ttc, sum(split_part(split_part(seg, '=', 2), ';', 4)::numeric) AS ube,
                   sum(split_part(split_part(seg, '=', 2), ';', 5)::integer) AS nb
              FROM bil, regexp_split_to_table(nullif(bil.especes, ''), '\|') AS seg GROUP BY 1, 2),
    espagg AS (SELECT e.cdbordereau, string_agg(e.k || '=' || e.ht || ';' || e.tva || ';' || e.ttc || ';' || e.ube || ';' || e.nb, '|' ORDER BY e.k) AS especes
                 FROM esp e GROUP BY 1)
    SELECT 0 AS idbilancvo, 2 AS typepiece, x.idbordereau AS codeexterne, 'Bordereau'::varchar(100) AS libelletypepiece,
           x.dtemission AS datepiece, ('BO' || lpad(x.numordre::text, 3, '0') || '-' || o.cdcomptabilite || x.anneecompta)::varchar(100) AS libellepiece,
           coalesce(t.cdcampagne, x.anneecompta)::varchar(4) AS campagne,
           coalesce(sum(b.cvobovinht), 0) AS cvobovinht, coalesce(sum(b.cvobovintva), 0) AS cvobovintva, coalesce(sum(b.cvobovinttc), 0) AS cvobovinttc, coalesce(sum(b.cvobovinube), 0) AS cvobovinube, coalesce(sum(b.cvobovinnbpieces), 0)::integer AS cvobovinnbpieces,
           coalesce(sum(b.cvoforfaitbovinht), 0) AS cvoforfaitbovinht, coalesce(sum(b.cvoforfaitbovintva), 0) AS cvoforfaitbovintva, coalesce(sum(b.cvoforfaitbovinttc), 0) AS cvoforfaitbovinttc, coalesce(sum(b.cvoforfaitbovinube), 0) AS cvoforfaitbovinube, coalesce(sum(b.cvoforfaitbovinnbpieces), 0)::integer AS cvoforfaitbovinnbpieces,
           coalesce(sum(b.cvoovinht), 0) AS cvoovinht, coalesce(sum(b.cvoovintva), 0) AS cvoovintva, coalesce(sum(b.cvoovinttc), 0) AS cvoovinttc, coalesce(sum(b.cvoovinube), 0) AS cvoovinube, coalesce(sum(b.cvoovinnbpieces), 0)::integer AS cvoovinnbpieces,
           coalesce(sum(b.cvocaprinht), 0) AS cvocaprinht, coalesce(sum(b.cvocaprintva), 0) AS cvocaprintva, coalesce(sum(b.cvocaprinttc), 0) AS cvocaprinttc, coalesce(sum(b.cvocaprinube), 0) AS cvocaprinube, coalesce(sum(b.cvocaprinnbpieces), 0)::integer AS cvocaprinnbpieces,
           coalesce(sum(b.cvoovincaprinht), 0) AS cvoovincaprinht, coalesce(sum(b.cvoovincaprintva), 0) AS cvoovincaprintva, coalesce(sum(b.cvoovincaprinttc), 0) AS cvoovincaprinttc, coalesce(sum(b.cvoovincaprinube), 0) AS cvoovincaprinube, coalesce(sum(b.cvoovincaprinnbpieces), 0)::integer AS cvoovincaprinnbpieces,
           coalesce(sum(b.cvoforfaitocht), 0) AS cvoforfaitocht, coalesce(sum(b.cvoforfaitoctva), 0) AS cvoforfaitoctva, coalesce(sum(b.cvoforfaitocttc), 0) AS cvoforfaitocttc, coalesce(sum(b.cvoforfaitocube), 0) AS cvoforfaitocube, coalesce(sum(b.cvoforfaitocnbpieces), 0)::integer AS cvoforfaitocnbpieces,
           coalesce(sum(b.cvoequinht), 0) AS cvoequinht, coalesce(sum(b.cvoequintva), 0) AS cvoequintva, coalesce(sum(b.cvoequinttc), 0) AS cvoequinttc, coalesce(sum(b.cvoequinube), 0) AS cvoequinube, coalesce(sum(b.cvoequinnbpieces), 0)::integer AS cvoequinnbpieces,
           coalesce(sum(b.cvovolailleht), 0) AS cvovolailleht, coalesce(sum(b.cvovolailletva), 0) AS cvovolailletva, coalesce(sum(b.cvovolaillettc), 0) AS cvovolaillettc, coalesce(sum(b.cvovolailleube), 0) AS cvovolailleube, coalesce(sum(b.cvovolaillenbpieces), 0)::integer AS cvovolaillenbpieces,
           coalesce(sum(b.cvototalht), 0) AS cvototalht, coalesce(sum(b.cvototaltva), 0) AS cvototaltva, coalesce(sum(b.cvototalttc), 0) AS cvototalttc, coalesce(sum(b.cvototalube), 0) AS cvototalube, coalesce(sum(b.cvototalnbpieces), 0)::integer AS cvototalnbpieces,
           (SELECT a.especes FROM espagg a WHERE a.cdbordereau = x.idbordereau)::varchar(2000) AS especes,
           x.cdbordereauatm, x.cdorganisme, x.anneecompta, x.dtvalidation, x.numordre
      FROM dbo.fac_bordereau x
      JOIN interservices.organisme o ON o.cdorganisme = x.cdorganisme
      LEFT JOIN dbo.fac_type_cotisation t ON t.idtypecotisation = x.cdtypecotisation
      LEFT JOIN bil b ON b.cdbordereau = x.idbordereau
     GROUP BY x.idbordereau, o.cdcomptabilite, t.cdcampagne;
-- The CVO balances of the bordereaux of an ATM bordereau, and of those available for a reversal (validated up to a
-- date, of the year, not reversed yet, with CVO)
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_bordereau_bordereauatm(cdbordereauatm integer) RETURNS SETOF dbo.v_fac_bilan_cvo_bordereau
    LANGUAGE sql STABLE AS $$
    SELECT v.* FROM dbo.v_fac_bilan_cvo_bordereau v WHERE v.cdbordereauatm = $1 ORDER BY v.anneecompta, v.numordre $$;
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_bordereau_disponibleatm(cdorganisme text, dtmaxbordereau timestamp, anneecompta text)
    RETURNS SETOF dbo.v_fac_bilan_cvo_bordereau LANGUAGE sql STABLE AS $$
    SELECT v.* FROM dbo.v_fac_bilan_cvo_bordereau v
     WHERE v.cdorganisme = $1 AND v.dtvalidation IS NOT NULL AND v.dtvalidation <= $2::date AND v.anneecompta = $3
       AND v.cdbordereauatm IS NULL AND v.cvototalnbpieces > 0
     ORDER BY v.numordre $$;
-- CVO balances of the invoices (type 1) of an organisation whose title is of the year (two digits), not reversed to the
-- ATM yet, of a billing request or all (-1). Called by BilanCvoFactureCollection (@Exercice, @FilterCdDemFact).
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_facture_disponibleatm(cdorganisme text, exercice text,
    filtercddemfact integer DEFAULT -1)
    RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql STABLE AS $$
    SELECT v.* FROM dbo.v_fac_bilan_cvo v
      JOIN dbo.fac_facture f ON f.idfacture = v.codeexterne
      JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE v.typepiece = 1 AND f.cdorganisme = $1 AND right(t.exercice, 2) = $2 AND f.cdbordereauatm IS NULL
       AND coalesce(f.annule, false) = false AND (coalesce($3, -1) = -1 OR f.cddemandefact = $3) AND v.cvototalnbpieces > 0
     ORDER BY f.numerotiers, f.idfacture $$;

-- LotPaiements (FAC_LOT_PAIEMENTS): a lot of receipts
CREATE TABLE dbo.fac_lot_paiements (
    idlotpaiements serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    annee varchar(2) NOT NULL,
    numlot smallint NOT NULL,
    dtcreation date NULL,
    libelle varchar(100) NULL);
CREATE FUNCTION dbo.action_fac_lot_paiements(mode text, idlotpaiements integer, cdorganisme text, annee text, numlot smallint,
    dtcreation timestamp, libelle text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_lot_paiements AS x (cdorganisme, annee, numlot, dtcreation, libelle)
        VALUES ($3, $4, coalesce(nullif($5, 0), (SELECT coalesce(max(y.numlot), 0) + 1 FROM dbo.fac_lot_paiements y
                                                 WHERE y.cdorganisme = $3 AND y.annee = $4)), $6::date, $7)
        RETURNING x.idlotpaiements INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_lot_paiements AS x SET cdorganisme = $3, annee = $4, numlot = $5, dtcreation = $6::date, libelle = $7
         WHERE x.idlotpaiements = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_lot_paiements AS x WHERE x.idlotpaiements = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_lot_paiements(idlotpaiements integer) RETURNS SETOF dbo.fac_lot_paiements LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_lot_paiements x WHERE x.idlotpaiements = $1 $$;

-- LotCde (FAC_LOTC_LOT_COMMANDES): a lot of orders
CREATE TABLE dbo.fac_lotc_lot_commandes (
    idlotcommandes serial PRIMARY KEY,
    cdorganisme char(5) NOT NULL,
    cdannee varchar(2) NOT NULL,
    numlot smallint NOT NULL,
    dtcreation date NULL,
    referenceexterne varchar(50) NULL,
    libelle varchar(100) NULL);
CREATE FUNCTION dbo.action_fac_lotc_lot_commandes(mode text, idlotcommandes integer, cdorganisme text, cdannee text, numlot smallint,
    dtcreation timestamp, referenceexterne text, libelle text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_lotc_lot_commandes AS x (cdorganisme, cdannee, numlot, dtcreation, referenceexterne, libelle)
        VALUES ($3, $4, coalesce(nullif($5, 0), (SELECT coalesce(max(y.numlot), 0) + 1 FROM dbo.fac_lotc_lot_commandes y
                                                 WHERE y.cdorganisme = $3 AND y.cdannee = $4)), $6::date, $7, $8)
        RETURNING x.idlotcommandes INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_lotc_lot_commandes AS x SET cdorganisme = $3, cdannee = $4, numlot = $5, dtcreation = $6::date,
            referenceexterne = $7, libelle = $8
         WHERE x.idlotcommandes = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_lotc_lot_commandes AS x WHERE x.idlotcommandes = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_lotc_lot_commandes(idlotcommandes integer) RETURNS SETOF dbo.fac_lotc_lot_commandes LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_lotc_lot_commandes x WHERE x.idlotcommandes = $1 $$;

-- ===================================================================================================================
-- CVO debt transfers to the ATM (BordereauTransDetteAtm and its sendings)
-- ===================================================================================================================
CREATE FUNCTION dbo.sp_get_fac_transfert_dette_atm_id(idtransfertdetteatm integer) RETURNS SETOF dbo.fac_transfert_dette_atm
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_transfert_dette_atm x WHERE x.idtransfertdetteatm = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_transfert_dette_atm(cdorganisme text) RETURNS SETOF dbo.fac_transfert_dette_atm
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_transfert_dette_atm x WHERE x.cdorganisme = $1 ORDER BY x.anneecompta, x.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_transfert_dette_atm_organismeannee(cdorganisme text, anneecompta text)
    RETURNS SETOF dbo.fac_transfert_dette_atm LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_transfert_dette_atm x WHERE x.cdorganisme = $1 AND x.anneecompta = $2 ORDER BY x.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_transfert_dette_atm_comptaannee(cdcomptabilite text, anneecompta text)
    RETURNS SETOF dbo.fac_transfert_dette_atm LANGUAGE sql STABLE AS $$
    SELECT x.* FROM dbo.fac_transfert_dette_atm x JOIN interservices.organisme o ON o.cdorganisme = x.cdorganisme
     WHERE o.cdcomptabilite = $1 AND x.anneecompta = $2 ORDER BY x.cdorganisme, x.numordre $$;
-- A slip is used while contributions are attached to it.
CREATE FUNCTION dbo.sp_getused_fac_transfert_dette_atm(cdtransfertdetteatm integer) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_compl_cotisation c WHERE c.cdtransfertdetteatm = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_transfert_dette_atm_envoi(idbordtransdetteatmenvoi integer) RETURNS SETOF dbo.fac_transfert_dette_atm_envoi
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_transfert_dette_atm_envoi x WHERE x.idbordtransdetteatmenvoi = $1 $$;
CREATE FUNCTION dbo.sp_getexists_fac_transfert_dette_atm_envoi(cdtransfertdetteatm integer, dtenvoi timestamp) RETURNS integer
    LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_transfert_dette_atm_envoi x WHERE x.cdtransfertdetteatm = $1 AND x.dtenvoi = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_transfert_dette_atm_envoi(cdtransfertdetteatm integer) RETURNS SETOF dbo.fac_transfert_dette_atm_envoi
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_transfert_dette_atm_envoi x WHERE x.cdtransfertdetteatm = $1 ORDER BY x.dtenvoi $$;
-- CVO balances (type 6 = contribution) of the contributions of a type that can be transferred (not transferred yet,
-- no ATM twin, with CVO and an invoice still to be paid); @TestTitre: filter on the invoice having a Muse title (@EstTitre).
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_complementcotisation_encoursfortransfertdetteatm(cdtypecotisation integer,
    testtitre boolean, esttitre boolean) RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql STABLE AS $$
    SELECT v.* FROM dbo.v_fac_bilan_cvo v JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = v.codeexterne
     WHERE v.typepiece = 6 AND c.cdtypecotisation = $1 AND c.cdtransfertdetteatm IS NULL AND c.cdcomplcotistrfatm IS NULL
       AND v.cvototalnbpieces > 0
       AND EXISTS (SELECT 1 FROM dbo.fac_facture f WHERE f.cdcomplcotisation = c.idcomplcotisation AND f.resteapayer > 0)
       AND (NOT coalesce($2, false) OR EXISTS (SELECT 1 FROM dbo.fac_facture f WHERE f.cdcomplcotisation = c.idcomplcotisation
                                                  AND f.cdmusetitre IS NOT NULL) = coalesce($3, false))
     ORDER BY c.numerotiers, c.idcomplcotisation $$;
-- The contributions available for reversal to the ATM: as the invoices above, the CVO summaries (type 6) of the
-- contributions whose invoice has a Muse title of the year (@AnneeTitre) and is neither reversed nor cancelled.
CREATE FUNCTION dbo.sp_getcol_v_fac_bilan_cvo_complementcotisation_disponibleatm(cdorganisme text, anneetitre text)
    RETURNS SETOF dbo.v_fac_bilan_cvo LANGUAGE sql STABLE AS $$
    SELECT v.* FROM dbo.v_fac_bilan_cvo v
      JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = v.codeexterne
      JOIN dbo.fac_facture f ON f.cdcomplcotisation = c.idcomplcotisation
      JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE v.typepiece = 6 AND f.cdorganisme = $1 AND right(t.exercice, 2) = $2 AND f.cdbordereauatm IS NULL
       AND coalesce(f.annule, false) = false AND v.cvototalnbpieces > 0
     ORDER BY c.numerotiers, c.idcomplcotisation $$;

-- ===================================================================================================================
-- Direct-debit memberships (AdhesionPrelAuto) and the due-date calendar (EcheancePrelAuto)
-- ===================================================================================================================
CREATE FUNCTION dbo.sp_get_fac_adh_prel_auto_id(idadhesion integer) RETURNS SETOF dbo.fac_adh_prel_auto LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_adh_prel_auto x WHERE x.idadhesion = $1 $$;
-- The membership of a tiers (holder number only for a herd, type 2) for an organisation's category, valid on a date.
CREATE FUNCTION dbo.sp_get_fac_adh_prel_auto_tiersorgacatdt(typetiers integer, numerotiers text, numdetenteur text, cdorganisme text,
    cdcatprest text, dtrecherche date) RETURNS SETOF dbo.fac_adh_prel_auto LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_adh_prel_auto x
     WHERE x.typetiers = $1 AND x.numerotiers = $2 AND ($3 IS NULL OR x.numdetenteur = $3) AND x.cdorganisme = $4
       AND x.cdcatprest = $5 AND x.dtdebutautorisation <= $6 AND (x.dtfinautorisation IS NULL OR x.dtfinautorisation >= $6)
     ORDER BY x.dtdebutautorisation DESC LIMIT 1 $$;
-- The same count; @IncludeSpecial_ALL also counts the memberships of the organisation's category of all prestations.
CREATE FUNCTION dbo.sp_getcount_fac_adh_prel_auto_tiersorgacatdt(typetiers integer, numerotiers text, numdetenteur text, cdorganisme text,
    cdcatprest text, dtrecherche date, includespecial_all boolean) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_adh_prel_auto x
     WHERE x.typetiers = $1 AND x.numerotiers = $2 AND ($3 IS NULL OR x.numdetenteur = $3) AND x.cdorganisme = $4
       AND (x.cdcatprest = $5 OR (coalesce($7, false) AND EXISTS (SELECT 1 FROM dbo.fac_categorie_prestations c
                                   WHERE c.idcategorie = x.cdcatprest AND c.cdorganisme = x.cdorganisme AND c.esttypespecial)))
       AND x.dtdebutautorisation <= $6 AND (x.dtfinautorisation IS NULL OR x.dtfinautorisation >= $6) $$;
-- Other memberships of the same tiers, organisation and category whose period meets [@DtDebAutorisation, @DtFinAutorisation]
-- (an open end runs for ever).
CREATE FUNCTION dbo.sp_getchevauchement_fac_adh_prel_auto(idadhesion integer, typetiers integer, numerotiers text, cdorganisme text,
    cdcatprest text, dtdebautorisation timestamp, dtfinautorisation timestamp) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_adh_prel_auto x
     WHERE x.idadhesion <> coalesce($1, 0) AND x.typetiers = $2 AND x.numerotiers = $3 AND x.cdorganisme = $4 AND x.cdcatprest = $5
       AND x.dtdebutautorisation <= coalesce($7::date, 'infinity'::date)
       AND coalesce(x.dtfinautorisation, 'infinity'::date) >= $6::date $$;

-- EcheancePrelAuto (FAC_PREL_AUTO_ECHEANCE): keyed by the exchange date
CREATE TABLE dbo.fac_prel_auto_echeance (
    dtechange date PRIMARY KEY,
    dtreglement date NOT NULL);
CREATE FUNCTION dbo.action_fac_prel_auto_echeance(mode text, dtechange timestamp, dtreglement timestamp)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_prel_auto_echeance AS x (dtechange, dtreglement) VALUES ($2::date, $3::date);
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_prel_auto_echeance AS x SET dtreglement = $3::date WHERE x.dtechange = $2::date;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_prel_auto_echeance AS x WHERE x.dtechange = $2::date;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, NULL::integer;
END $$;
CREATE FUNCTION dbo.sp_get_fac_prel_auto_echeance(dtechange date) RETURNS SETOF dbo.fac_prel_auto_echeance LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_prel_auto_echeance x WHERE x.dtechange = $1 $$;
-- The first due date on or after the searched date.
CREATE FUNCTION dbo.sp_get_fac_prel_auto_echeance_next(dtrech timestamp) RETURNS SETOF dbo.fac_prel_auto_echeance LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_prel_auto_echeance x WHERE x.dtechange >= $1::date ORDER BY x.dtechange LIMIT 1 $$;
CREATE FUNCTION dbo.sp_getexists_fac_prel_auto_echeance(dtechange date) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_prel_auto_echeance x WHERE x.dtechange = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_prel_auto_echeance_all() RETURNS SETOF dbo.fac_prel_auto_echeance LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_prel_auto_echeance x ORDER BY x.dtechange $$;
CREATE FUNCTION dbo.sp_getcol_fac_prel_auto_echeance_periode(dtdeb date, dtfin date) RETURNS SETOF dbo.fac_prel_auto_echeance
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_prel_auto_echeance x WHERE x.dtechange BETWEEN $1 AND $2 ORDER BY x.dtechange $$;

-- ===================================================================================================================
-- Muse titles, their SEPA records and their outstanding balances (TitreMuse, SepaMuse, ResteMuse)
-- ===================================================================================================================
-- The title with what the module computes from it: TitreRecent (an F title for one month, a P title for two, as
-- TitreMuse.CheckIfTitreRecent) and PaiementValideService (a payment of origin SERV on one of its invoices).
CREATE VIEW dbo.v_fac_muse_titre AS
    SELECT t.*,
           CASE t.typefacture WHEN 'F' THEN t.dttitre >= (current_date - interval '1 month')::date
                              WHEN 'P' THEN t.dttitre >= (current_date - interval '2 months')::date
                              ELSE false END AS titrerecent,
           EXISTS (SELECT 1 FROM dbo.fac_facture f JOIN dbo.fac_paiement p ON p.cdfacture = f.idfacture
                    WHERE f.cdmusetitre = t.idmusetitre AND p.origine = 'SERV') AS paiementvalideservice
      FROM dbo.fac_muse_titre t;
CREATE FUNCTION dbo.sp_get_fac_muse_titre_id(idmusetitre integer) RETURNS SETOF dbo.v_fac_muse_titre LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_muse_titre x WHERE x.idmusetitre = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_muse_titre_numtitre(cdcomptabilite text, exercice text, numtitre integer) RETURNS SETOF dbo.v_fac_muse_titre
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_muse_titre x WHERE x.cdcomptabilite = $1 AND x.exercice = $2 AND x.numtitre = $3
     ORDER BY x.idmusetitre LIMIT 1 $$;
-- The title of a Muse balance line: same accounting, Muse keys and mandate number
CREATE FUNCTION dbo.sp_get_fac_muse_titre_musereste(cdcomptabilite text, coetab text, cocomp text, tyliqu text, exerci integer, numand text)
    RETURNS SETOF dbo.v_fac_muse_titre LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_muse_titre x WHERE x.cdcomptabilite = $1 AND x.coetab = $2 AND x.cocomp = $3 AND x.tyliqu = $4
       AND x.exerci = $5 AND x.numand = $6 ORDER BY x.idmusetitre LIMIT 1 $$;
-- The title of a Muse liquidation key
CREATE FUNCTION dbo.sp_get_fac_muse_titre_musepk(cdcomptabilite text, coetab text, cocomp text, tyliqu text, exerci integer, joliqu text,
    nuliqu text) RETURNS SETOF dbo.v_fac_muse_titre LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_muse_titre x WHERE x.cdcomptabilite = $1 AND x.coetab = $2 AND x.cocomp = $3 AND x.tyliqu = $4
       AND x.exerci = $5 AND x.joliqu = $6 AND x.nuliqu = $7 ORDER BY x.idmusetitre LIMIT 1 $$;
-- A title is used while invoices are attached to it.
CREATE FUNCTION dbo.sp_getused_fac_muse_titre(cdmusetitre integer) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_facture f WHERE f.cdmusetitre = $1 $$;
-- Another title of the same accounting, year (4 digits) and number
CREATE FUNCTION dbo.sp_getexists_fac_muse_titre(cdcomptabilite text, exercice text, numtitre integer, idmusetitre integer) RETURNS integer
    LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_muse_titre x WHERE x.cdcomptabilite = $1 AND x.exercice = $2 AND x.numtitre = $3
       AND x.idmusetitre <> coalesce($4, 0) $$;
-- The payments of a given origin on the invoices of a title
CREATE FUNCTION dbo.sp_getcount_fac_muse_titre_paiements(idmusetitre integer, originepaiement text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_paiement p JOIN dbo.fac_facture f ON f.idfacture = p.cdfacture
     WHERE f.cdmusetitre = $1 AND p.origine = $2 $$;

-- SepaMuse: one record a title
CREATE FUNCTION dbo.sp_get_fac_muse_sepa(cdmusetitre integer) RETURNS SETOF dbo.fac_muse_sepa LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_muse_sepa x WHERE x.cdmusetitre = $1 $$;
CREATE FUNCTION dbo.sp_getfirst_fac_muse_sepa_rum(refuniquemandat text) RETURNS SETOF dbo.fac_muse_sepa LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_muse_sepa x WHERE x.refuniquemandat = $1 ORDER BY x.cdmusetitre LIMIT 1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_muse_sepa_rum(refuniquemandat text) RETURNS SETOF dbo.fac_muse_sepa LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_muse_sepa x WHERE x.refuniquemandat = $1 ORDER BY x.cdmusetitre $$;

-- ResteMuse (FAC_MUSE_RESTE): the lines of the Muse outstanding-balance export kept for a title
CREATE TABLE dbo.fac_muse_reste (
    idmusereste serial PRIMARY KEY,
    cdmusetitre integer NULL,
    cdcomptabilite varchar(3) NULL,
    etablissement varchar(10) NULL,
    comptabilite varchar(10) NULL,
    exercice varchar(4) NULL,
    codejournal varchar(10) NULL,
    numbrouillard varchar(20) NULL,
    moiscomptable varchar(10) NULL,
    libelleecriture varchar(50) NULL,
    compteimpute varchar(20) NULL,
    libellecompte varchar(50) NULL,
    lettrage varchar(30) NULL,
    naturetiers varchar(10) NULL,
    codetiers varchar(20) NULL,
    raisonsociale varchar(100) NULL,
    dtecriture timestamp NULL,
    debit numeric(18,4) NOT NULL DEFAULT 0,
    credit numeric(18,4) NOT NULL DEFAULT 0,
    niveaurelance integer NOT NULL DEFAULT 0,
    dtderniererelance timestamp NULL,
    commentairerelance varchar(255) NULL,
    observations varchar(255) NULL);
CREATE FUNCTION dbo.action_fac_muse_reste(mode text, idmusereste integer, cdmusetitre integer, cdcomptabilite text, etablissement text,
    comptabilite text, exercice text, codejournal text, numbrouillard text, moiscomptable text, libelleecriture text, compteimpute text,
    libellecompte text, lettrage text, naturetiers text, codetiers text, raisonsociale text, dtecriture timestamp, debit numeric,
    credit numeric, niveaurelance integer, dtderniererelance timestamp, commentairerelance text, observations text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_muse_reste AS x (cdmusetitre, cdcomptabilite, etablissement, comptabilite, exercice, codejournal, numbrouillard,
            moiscomptable, libelleecriture, compteimpute, libellecompte, lettrage, naturetiers, codetiers, raisonsociale, dtecriture,
            debit, credit, niveaurelance, dtderniererelance, commentairerelance, observations)
        VALUES ($3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, coalesce($19, 0), coalesce($20, 0),
            coalesce($21, 0), $22, $23, $24)
        RETURNING x.idmusereste INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_muse_reste AS x SET cdmusetitre = $3, cdcomptabilite = $4, etablissement = $5, comptabilite = $6, exercice = $7,
            codejournal = $8, numbrouillard = $9, moiscomptable = $10, libelleecriture = $11, compteimpute = $12, libellecompte = $13,
            lettrage = $14, naturetiers = $15, codetiers = $16, raisonsociale = $17, dtecriture = $18, debit = coalesce($19, 0),
            credit = coalesce($20, 0), niveaurelance = coalesce($21, 0), dtderniererelance = $22, commentairerelance = $23, observations = $24
         WHERE x.idmusereste = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_muse_reste AS x WHERE x.idmusereste = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;
CREATE FUNCTION dbo.sp_get_fac_muse_reste(idrestemuse integer) RETURNS SETOF dbo.fac_muse_reste LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_muse_reste x WHERE x.idmusereste = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_muse_reste_titre(cdmusetitre integer) RETURNS SETOF dbo.fac_muse_reste LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_muse_reste x WHERE x.cdmusetitre = $1 ORDER BY x.dtecriture, x.idmusereste $$;
