-- Invoices, payments, reductions and billing requests (tables, Action procedures, read procedures).

-- Facture (FAC_FACTURE)
CREATE TABLE dbo.fac_facture (
    idfacture serial PRIMARY KEY,
    typetiers integer NULL,
    numerotiers varchar(200) NULL,
    numdetenteur varchar(200) NULL,
    typefacture varchar(200) NULL,
    cdprestation integer NULL,
    annee varchar(200) NULL,
    numordre smallint NULL,
    cdorganisme varchar(200) NULL,
    dtcreation date NULL,
    usercreation varchar(200) NULL,
    originecreation varchar(200) NULL,
    dtmiseenfact date NULL,
    cddemandefact integer NULL,
    dtlimitepaiement date NULL,
    annule boolean NULL,
    dtannulation timestamp NULL,
    motifannulation varchar(200) NULL,
    userannulation varchar(200) NULL,
    sectcl varchar(200) NULL,
    cdcommande integer NULL,
    cdlotpaiements integer NULL,
    ordrelotpaiements smallint NULL,
    moiscl varchar(200) NULL,
    observations varchar(200) NULL,
    cdcomplcotisation integer NULL,
    dtvaleur date NULL,
    dtrealisationprestation timestamp NULL,
    cdbordereauatm integer NULL,
    cdmusetitre integer NULL,
    tauxremise numeric(18,4) NULL,
    octagriusercreation varchar(200) NULL,
    destinataire1 varchar(200) NULL,
    destinataire2 varchar(200) NULL,
    compladresse varchar(200) NULL,
    adressevoie varchar(200) NULL,
    distribspeciale varchar(200) NULL,
    cpostal varchar(200) NULL,
    commune varchar(200) NULL,
    pays varchar(200) NULL,
    statut varchar(2) NOT NULL DEFAULT 'ND',
    brutht numeric(18,4) NOT NULL DEFAULT 0,
    bruttva numeric(18,4) NOT NULL DEFAULT 0,
    brutttc numeric(18,4) NOT NULL DEFAULT 0,
    remiseht numeric(18,4) NOT NULL DEFAULT 0,
    remisetva numeric(18,4) NOT NULL DEFAULT 0,
    remisettc numeric(18,4) NOT NULL DEFAULT 0,
    netht numeric(18,4) NOT NULL DEFAULT 0,
    nettva numeric(18,4) NOT NULL DEFAULT 0,
    netttc numeric(18,4) NOT NULL DEFAULT 0,
    ajustementsuitetitre numeric(18,4) NULL,
    totalpaye numeric(18,4) NOT NULL DEFAULT 0,
    resteapayer numeric(18,4) NOT NULL DEFAULT 0,
    nbarticles integer NOT NULL DEFAULT 0,
    nbpaiements integer NOT NULL DEFAULT 0,
    dernieredatepaiement date NULL,
    diminutionht numeric(18,4) NOT NULL DEFAULT 0,
    diminutiontva numeric(18,4) NOT NULL DEFAULT 0,
    diminutionttc numeric(18,4) NOT NULL DEFAULT 0,
    totalht numeric(18,4) NOT NULL DEFAULT 0,
    totaltva numeric(18,4) NOT NULL DEFAULT 0,
    totalttc numeric(18,4) NOT NULL DEFAULT 0);
CREATE FUNCTION dbo.action_fac_facture(mode text, idfacture integer, typetiers integer, numerotiers varchar(200), numdetenteur varchar(200), typefacture varchar(200), cdprestation integer, annee varchar(200), numordre smallint, cdorganisme varchar(200), dtcreation date, usercreation varchar(200), originecreation varchar(200), dtmiseenfact date, cddemandefact integer, dtlimitepaiement date, annule boolean, dtannulation timestamp, motifannulation varchar(200), userannulation varchar(200), sectcl varchar(200), cdcommande integer, cdlotpaiements integer, ordrelotpaiements smallint, moiscl varchar(200), observations varchar(200), cdcomplcotisation integer, dtvaleur date, dtrealisationprestation timestamp, cdbordereauatm integer, cdmusetitre integer, tauxremise numeric(18,4), octagriusercreation varchar(200), destinataire1 varchar(200), destinataire2 varchar(200), compladresse varchar(200), adressevoie varchar(200), distribspeciale varchar(200), cpostal varchar(200), commune varchar(200), pays varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_facture AS x (typetiers, numerotiers, numdetenteur, typefacture, cdprestation, annee, numordre, cdorganisme, dtcreation, usercreation, originecreation, dtmiseenfact, cddemandefact, dtlimitepaiement, annule, dtannulation, motifannulation, userannulation, sectcl, cdcommande, cdlotpaiements, ordrelotpaiements, moiscl, observations, cdcomplcotisation, dtvaleur, dtrealisationprestation, cdbordereauatm, cdmusetitre, tauxremise, octagriusercreation, destinataire1, destinataire2, compladresse, adressevoie, distribspeciale, cpostal, commune, pays)
        VALUES ($3, $4, $5, $6, $7, $8, coalesce(nullif($9, 0), (SELECT coalesce(max(f.numordre), 0) + 1 FROM dbo.fac_facture f WHERE f.cdorganisme = $10 AND f.annee = $8)), $10, $11, $12, $13, $14, nullif($15, 0), $16, $17, $18, $19, $20, $21, nullif($22, 0), nullif($23, 0), nullif($24, 0), $25, $26, nullif($27, 0), $28, $29, nullif($30, 0), nullif($31, 0), $32, $33, $34, $35, $36, $37, $38, $39, $40, $41)
        RETURNING x.idfacture INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_facture AS x SET typetiers = $3, numerotiers = $4, numdetenteur = $5, typefacture = $6, cdprestation = $7, annee = $8, numordre = coalesce(nullif($9, 0), x.numordre), cdorganisme = $10, dtcreation = $11, usercreation = $12, originecreation = $13, dtmiseenfact = $14, cddemandefact = nullif($15, 0), dtlimitepaiement = $16, annule = $17, dtannulation = $18, motifannulation = $19, userannulation = $20, sectcl = $21, cdcommande = nullif($22, 0), cdlotpaiements = nullif($23, 0), ordrelotpaiements = nullif($24, 0), moiscl = $25, observations = $26, cdcomplcotisation = nullif($27, 0), dtvaleur = $28, dtrealisationprestation = $29, cdbordereauatm = nullif($30, 0), cdmusetitre = nullif($31, 0), tauxremise = $32, octagriusercreation = $33, destinataire1 = $34, destinataire2 = $35, compladresse = $36, adressevoie = $37, distribspeciale = $38, cpostal = $39, commune = $40, pays = $41
         WHERE x.idfacture = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_facture AS x WHERE x.idfacture = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Paiement (FAC_PAIEMENT)
CREATE TABLE dbo.fac_paiement (
    idpaiement serial PRIMARY KEY,
    cdfacture integer NULL,
    dtpaiement date NULL,
    montantpaye numeric(18,4) NULL,
    cdtypepaiement varchar(200) NULL,
    dtvalidation timestamp NULL,
    cdtypevalidation varchar(200) NULL,
    cdbordereau integer NULL,
    detail varchar(200) NULL,
    estautomatique boolean NULL,
    origine varchar(200) NULL,
    dtconstatincidentpaiement date NULL);
CREATE FUNCTION dbo.action_fac_paiement(mode text, idpaiement integer, cdfacture integer, dtpaiement date, montantpaye numeric(18,4), cdtypepaiement varchar(200), dtvalidation timestamp, cdtypevalidation varchar(200), cdbordereau integer, detail varchar(200), estautomatique boolean, origine varchar(200), dtconstatincidentpaiement date)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_paiement AS x (cdfacture, dtpaiement, montantpaye, cdtypepaiement, dtvalidation, cdtypevalidation, cdbordereau, detail, estautomatique, origine, dtconstatincidentpaiement)
        VALUES ($3, $4, $5, $6, $7, $8, nullif($9, 0), $10, $11, $12, $13)
        RETURNING x.idpaiement INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_paiement AS x SET cdfacture = $3, dtpaiement = $4, montantpaye = $5, cdtypepaiement = $6, dtvalidation = $7, cdtypevalidation = $8, cdbordereau = nullif($9, 0), detail = $10, estautomatique = $11, origine = $12, dtconstatincidentpaiement = $13
         WHERE x.idpaiement = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_paiement AS x WHERE x.idpaiement = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Diminution (FAC_DIMINUTION)
CREATE TABLE dbo.fac_diminution (
    iddiminution serial PRIMARY KEY,
    cdfacture integer NULL,
    montantht numeric(18,4) NULL,
    montanttva numeric(18,4) NULL,
    montantttc numeric(18,4) NULL,
    nbube numeric(18,4) NULL,
    espececvo varchar(200) NULL,
    commentaire varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_diminution(mode text, iddiminution integer, cdfacture integer, montantht numeric(18,4), montanttva numeric(18,4), montantttc numeric(18,4), nbube numeric(18,4), espececvo varchar(200), commentaire varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_diminution AS x (cdfacture, montantht, montanttva, montantttc, nbube, espececvo, commentaire)
        VALUES ($3, $4, $5, $6, $7, $8, $9)
        RETURNING x.iddiminution INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_diminution AS x SET cdfacture = $3, montantht = $4, montanttva = $5, montantttc = $6, nbube = $7, espececvo = $8, commentaire = $9
         WHERE x.iddiminution = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_diminution AS x WHERE x.iddiminution = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- DemandeFacturation (FAC_DEMANDE_FACTURATION)
CREATE TABLE dbo.fac_demande_facturation (
    iddemfact serial PRIMARY KEY,
    cdorganisme varchar(200) NULL,
    annee varchar(200) NULL,
    numdemande smallint NULL,
    dtcreation date NULL,
    dtvalidation date NULL,
    typefacture varchar(200) NULL,
    dtecheance date NULL,
    dtreglement date NULL,
    libelleobjet varchar(200) NULL,
    observations varchar(200) NULL,
    dttransmission timestamp NULL,
    modetransmission varchar(200) NULL,
    usertransmission varchar(200) NULL,
    moderegroupementfact varchar(200) NULL);
CREATE FUNCTION dbo.action_fac_demande_facturation(mode text, iddemfact integer, cdorganisme varchar(200), annee varchar(200), numdemande smallint, dtcreation date, dtvalidation date, typefacture varchar(200), dtecheance date, dtreglement date, libelleobjet varchar(200), observations varchar(200), dttransmission timestamp, modetransmission varchar(200), usertransmission varchar(200), moderegroupementfact varchar(200))
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_demande_facturation AS x (cdorganisme, annee, numdemande, dtcreation, dtvalidation, typefacture, dtecheance, dtreglement, libelleobjet, observations, dttransmission, modetransmission, usertransmission, moderegroupementfact)
        VALUES ($3, $4, coalesce(nullif($5, 0), (SELECT coalesce(max(d.numdemande), 0) + 1 FROM dbo.fac_demande_facturation d WHERE d.cdorganisme = $3 AND d.annee = $4)), $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16)
        RETURNING x.iddemfact INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_demande_facturation AS x SET cdorganisme = $3, annee = $4, numdemande = coalesce(nullif($5, 0), x.numdemande), dtcreation = $6, dtvalidation = $7, typefacture = $8, dtecheance = $9, dtreglement = $10, libelleobjet = $11, observations = $12, dttransmission = $13, modetransmission = $14, usertransmission = $15, moderegroupementfact = $16
         WHERE x.iddemfact = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_demande_facturation AS x WHERE x.iddemfact = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;


-- ---------------------------------------------------------------------------------------------------------------
-- Statistics of an invoice (Facture.SaveOnlyStatistiqueToDatabase)
CREATE FUNCTION dbo.action_fac_facture_majstatistiques(idfacture integer, statut text, brutht numeric, bruttva numeric, brutttc numeric,
    remiseht numeric, remisetva numeric, remisettc numeric, netht numeric, nettva numeric, netttc numeric, totalpaye numeric,
    resteapayer numeric, nbarticles integer, nbpaiements integer, dernieredatepaiement timestamp, diminutionht numeric,
    diminutiontva numeric, diminutionttc numeric, totalht numeric, totaltva numeric, totalttc numeric)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    UPDATE dbo.fac_facture AS x SET statut = coalesce($2, ''), brutht = coalesce($3, 0), bruttva = coalesce($4, 0), brutttc = coalesce($5, 0),
        remiseht = coalesce($6, 0), remisetva = coalesce($7, 0), remisettc = coalesce($8, 0), netht = coalesce($9, 0), nettva = coalesce($10, 0),
        netttc = coalesce($11, 0), totalpaye = coalesce($12, 0), resteapayer = coalesce($13, 0), nbarticles = coalesce($14, 0),
        nbpaiements = coalesce($15, 0), dernieredatepaiement = $16::date, diminutionht = coalesce($17, 0), diminutiontva = coalesce($18, 0),
        diminutionttc = coalesce($19, 0), totalht = coalesce($20, 0), totaltva = coalesce($21, 0), totalttc = coalesce($22, 0)
     WHERE x.idfacture = $1;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT n, NULL::integer;
END $$;

-- One invoice (R:Facture: every column of FAC_FACTURE)
CREATE FUNCTION dbo.sp_get_fac_facture_id(idfacture integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.idfacture = $1 $$;
CREATE FUNCTION dbo.sp_get_fac_facture_cde(cdcommande integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdcommande = $1 ORDER BY f.idfacture LIMIT 1 $$;
CREATE FUNCTION dbo.sp_get_fac_facture_complcotisation(cdcomplcotisation integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdcomplcotisation = $1 ORDER BY f.idfacture LIMIT 1 $$;
-- The number comes as a text (Facture.Load(sNumFact, cdAnnee, orga))
CREATE FUNCTION dbo.sp_get_fac_facture_numanneeorganisme(numordre text, annee text, cdorganisme text) RETURNS SETOF dbo.fac_facture
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.numordre = $1::smallint AND f.annee = $2 AND f.cdorganisme = $3 $$;

-- Invoice collections
CREATE FUNCTION dbo.sp_getcol_fac_facture_all() RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f ORDER BY f.annee, f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_annee(annee text) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.annee = $1 ORDER BY f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_anneeorganisme(annee text, cdorganisme text) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.annee = $1 AND f.cdorganisme = $2 ORDER BY f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_anneeprest(annee text, cdprestation integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.annee = $1 AND f.cdprestation = $2 ORDER BY f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_prest(cdprestation integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdprestation = $1 ORDER BY f.annee, f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_organisme(cdorganisme text) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdorganisme = $1 ORDER BY f.annee, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_tiers(typetiers integer, numerotiers text) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.typetiers = $1 AND f.numerotiers = $2 ORDER BY f.annee, f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_tiersanneeprest(typetiers integer, numerotiers text, annee text, cdprestation integer)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.typetiers = $1 AND f.numerotiers = $2 AND f.annee = $3 AND f.cdprestation = $4
     ORDER BY f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_demfact(cddemandefact integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cddemandefact = $1 ORDER BY f.cdorganisme, f.numordre $$;
-- Invoices having a payment on the bordereau
CREATE FUNCTION dbo.sp_getcol_fac_facture_bordereau(cdbordereau integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE EXISTS (SELECT 1 FROM dbo.fac_paiement p WHERE p.cdfacture = f.idfacture AND p.cdbordereau = $1)
     ORDER BY f.annee, f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_bordereauatm(cdbordereauatm integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdbordereauatm = $1 ORDER BY f.annee, f.cdorganisme, f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_lotpaiements(cdlotpaiements integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdlotpaiements = $1 ORDER BY f.ordrelotpaiements $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_musetitre(cdmusetitre integer) RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdmusetitre = $1 ORDER BY f.annee, f.cdorganisme, f.numordre $$;
-- Receipts (type R) of a campaign not cancelled and not yet in a payment lot
CREATE FUNCTION dbo.sp_getcol_fac_facture_encoursforlotpaiements_prest(cdprestation integer, cdorganisme text, cdcampagne text)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.cdprestation = $1 AND f.cdorganisme = $2 AND f.annee = $3 AND f.typefacture = 'R'
       AND coalesce(f.annule, false) = false AND f.cdlotpaiements IS NULL ORDER BY f.numordre $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_encoursforlotpaiements_catprest(cdcategorie text, cdorganisme text, cdcampagne text)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_prestations p ON p.idprestation = f.cdprestation
     WHERE p.cdcategorie = $1 AND f.cdorganisme = $2 AND f.annee = $3 AND f.typefacture = 'R'
       AND coalesce(f.annule, false) = false AND f.cdlotpaiements IS NULL ORDER BY f.numordre $$;
-- Invoices of a prestation and year, of a type, waiting to be put into billing (not cancelled)
CREATE FUNCTION dbo.sp_getcol_fac_facture_afacturerprestationannee(typefacture text, annee text, cdorganismefact text, idprestation integer)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_facture f WHERE f.typefacture = $1 AND f.annee = $2 AND f.cdorganisme = $3 AND f.cdprestation = $4
       AND f.dtmiseenfact IS NULL AND coalesce(f.annule, false) = false ORDER BY f.numordre $$;
-- Invoices of the Octagri billing requests transmitted in a year (paid or not, of a prestation or all: -1)
CREATE FUNCTION dbo.sp_getcol_fac_facture_transmisoctagri(exercicedemfact text, cdorganisme text, testpaye boolean, estpaye boolean, cdprest integer)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_demande_facturation d ON d.iddemfact = f.cddemandefact
     WHERE d.annee = $1 AND d.cdorganisme = $2 AND d.typefacture = 'O' AND d.dttransmission IS NOT NULL
       AND ($5 = -1 OR f.cdprestation = $5)
       AND (NOT $3 OR (f.resteapayer <= 0) = $4) ORDER BY f.numordre $$;

-- Another invoice of the same payment lot with the same order
CREATE FUNCTION dbo.sp_getexists_fac_facture_ordrepourlotpaiements(cdlotpaiements integer, ordrelotpaiements integer, idfacture integer)
    RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_facture f WHERE f.cdlotpaiements = $1 AND f.ordrelotpaiements = $2 AND f.idfacture <> coalesce($3, 0) $$;

-- Payments
CREATE FUNCTION dbo.sp_get_fac_paiement(idpaiement integer) RETURNS SETOF dbo.fac_paiement LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_paiement p WHERE p.idpaiement = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_paiement_facture(cdfacture integer) RETURNS SETOF dbo.fac_paiement LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_paiement p WHERE p.cdfacture = $1 ORDER BY p.dtpaiement, p.idpaiement $$;
CREATE FUNCTION dbo.sp_getcol_fac_paiement_bordereau(cdbordereau integer) RETURNS SETOF dbo.fac_paiement LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_paiement p WHERE p.cdbordereau = $1 ORDER BY p.dtpaiement, p.idpaiement $$;

-- Reductions
CREATE FUNCTION dbo.sp_get_fac_diminution(iddiminution integer) RETURNS SETOF dbo.fac_diminution LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_diminution d WHERE d.iddiminution = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_diminution(cdfacture integer) RETURNS SETOF dbo.fac_diminution LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_diminution d WHERE d.cdfacture = $1 ORDER BY d.iddiminution $$;

-- Billing requests (R:DemandeFacturation: the row and three counters of its invoices)
CREATE VIEW dbo.v_fac_demande_facturation AS
    SELECT d.*,
        (SELECT count(*) FROM dbo.fac_facture f WHERE f.cddemandefact = d.iddemfact)::integer AS nbfactures,
        (SELECT count(*) FROM dbo.fac_facture f WHERE f.cddemandefact = d.iddemfact AND f.cdmusetitre IS NOT NULL)::integer AS nbtitresrenseignes,
        (SELECT count(*) FROM dbo.fac_facture f WHERE f.cddemandefact = d.iddemfact
            AND EXISTS (SELECT 1 FROM octagri.commande c WHERE c.idfacture = f.idfacture
                         AND coalesce(upper(c.statut), '') NOT LIKE 'ANNUL%'))::integer AS nbcdeoctagrivalides
    FROM dbo.fac_demande_facturation d;
CREATE FUNCTION dbo.sp_get_fac_demande_facturation(iddemfact integer) RETURNS SETOF dbo.v_fac_demande_facturation LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_demande_facturation d WHERE d.iddemfact = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_demande_facturation(cdorganisme text, annee text) RETURNS SETOF dbo.v_fac_demande_facturation
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_demande_facturation d WHERE d.cdorganisme = $1 AND d.annee = $2 ORDER BY d.numdemande $$;
