-- Edit history of the letters the module prints (EditHistoFact, EditHistoSuiviFact, EditHistoViewFact): tables, the
-- view of one row per rank, Action procedures and the searches of the editions awaiting an answer or a reminder.

-- Modèles d'édition (FAC_EDI_MODELE): the letter models of the application, read once by FacturationModeleEdition.
CREATE TABLE dbo.fac_edi_modele (
    idmodele integer PRIMARY KEY,
    typedocument integer NOT NULL DEFAULT 0,
    libmodele varchar(100) NULL);
CREATE FUNCTION dbo.sp_getcol_fac_edi_modele() RETURNS SETOF dbo.fac_edi_modele LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_modele m ORDER BY m.idmodele $$;

-- Edition historisée (FAC_EDI_HISTO): one letter of a model sent to a tiers, linked to an invoice, an order or nothing
-- (ExtLinkType = Editions.LinkedObject: 0 none, 1 invoice, 2 order); CdAnnee holds the year on two digits.
CREATE TABLE dbo.fac_edi_histo (
    idedithisto serial PRIMARY KEY,
    cdmodele integer NOT NULL DEFAULT 0,
    typeedition integer NOT NULL DEFAULT 0,
    extlinkid integer NOT NULL DEFAULT 0,
    extlinktype integer NOT NULL DEFAULT 0,
    typetiers integer NULL,
    numerotiers varchar(16) NULL,
    numdetenteur varchar(16) NULL,
    cdannee char(2) NULL,
    cdorganisme char(5) NULL);
CREATE INDEX ix_fac_edi_histo_extlink ON dbo.fac_edi_histo (extlinktype, extlinkid);
CREATE INDEX ix_fac_edi_histo_tiers ON dbo.fac_edi_histo (typetiers, numerotiers);

-- Suivi d'une édition (FAC_EDI_HISTO_SUIVI): rank 0 is the first letter, each reminder adds a rank; the answer (code,
-- date) is recorded on the rank answered ('RE': answered by the reminder that follows).
CREATE TABLE dbo.fac_edi_histo_suivi (
    cdedithisto integer NOT NULL REFERENCES dbo.fac_edi_histo (idedithisto) ON DELETE CASCADE,
    rang smallint NOT NULL,
    dtheedition timestamp NOT NULL,
    suivireponse boolean NOT NULL DEFAULT false,
    cdreponse varchar(2) NULL,
    dtreponse timestamp NULL,
    PRIMARY KEY (cdedithisto, rang));

-- One row per rank of an edition (the history and its follow-up step).
CREATE VIEW dbo.v_fac_edi_histo AS
    SELECT h.idedithisto, s.rang, h.cdmodele, h.typeedition, h.extlinkid, h.extlinktype, h.typetiers, h.numerotiers,
           h.numdetenteur, h.cdannee, h.cdorganisme, s.dtheedition, s.suivireponse, s.cdreponse, s.dtreponse
      FROM dbo.fac_edi_histo h JOIN dbo.fac_edi_histo_suivi s ON s.cdedithisto = h.idedithisto;

-- Writes an edition (@MODE A/U/D); an insert gives the new IdEditHisto. Its follow-up steps are saved by their own
-- Action; deleting the edition deletes the steps left.
CREATE FUNCTION dbo.action_fac_edi_histo(mode text, idedithisto integer, cdmodele integer, typeedition integer, extlinkid integer,
    extlinktype integer, typetiers integer, numerotiers text, numdetenteur text, cdannee text, cdorganisme text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer; nid integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_edi_histo AS x (cdmodele, typeedition, extlinkid, extlinktype, typetiers, numerotiers, numdetenteur, cdannee, cdorganisme)
        VALUES (coalesce($3, 0), coalesce($4, 0), coalesce($5, 0), coalesce($6, 0), $7, nullif(trim($8), ''), nullif(trim($9), ''), nullif(trim($10), ''), nullif($11, ''))
        RETURNING x.idedithisto INTO nid;
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_edi_histo AS x SET cdmodele = coalesce($3, 0), typeedition = coalesce($4, 0), extlinkid = coalesce($5, 0),
               extlinktype = coalesce($6, 0), typetiers = $7, numerotiers = nullif(trim($8), ''), numdetenteur = nullif(trim($9), ''),
               cdannee = nullif(trim($10), ''), cdorganisme = nullif($11, '')
         WHERE x.idedithisto = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_edi_histo AS x WHERE x.idedithisto = $2;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, nid;
END $$;

-- Writes a follow-up step (@MODE A/U/D), keyed by (CdEditHisto, Rang). An empty answer code is stored as NULL.
CREATE FUNCTION dbo.action_fac_edi_histo_suivi(mode text, cdedithisto integer, rang smallint, dtheedition timestamp,
    suivireponse boolean, dtreponse timestamp, cdreponse text)
RETURNS TABLE(rowsaffected integer, newid integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n integer;
BEGIN
    IF $1 = 'A' THEN
        INSERT INTO dbo.fac_edi_histo_suivi AS x (cdedithisto, rang, dtheedition, suivireponse, dtreponse, cdreponse)
        VALUES ($2, $3, coalesce($4, now()::timestamp), coalesce($5, false), $6, nullif(trim($7), ''));
        n := 1;
    ELSIF $1 = 'U' THEN
        UPDATE dbo.fac_edi_histo_suivi AS x SET dtheedition = coalesce($4, x.dtheedition), suivireponse = coalesce($5, false),
               dtreponse = $6, cdreponse = nullif(trim($7), '')
         WHERE x.cdedithisto = $2 AND x.rang = $3;
        GET DIAGNOSTICS n = ROW_COUNT;
    ELSE
        DELETE FROM dbo.fac_edi_histo_suivi AS x WHERE x.cdedithisto = $2 AND x.rang = $3;
        GET DIAGNOSTICS n = ROW_COUNT;
    END IF;
    RETURN QUERY SELECT n, NULL::integer;
END $$;

-- Reading the editions
CREATE FUNCTION dbo.sp_get_fac_edi_histo(idedithisto integer) RETURNS SETOF dbo.fac_edi_histo LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo h WHERE h.idedithisto = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_edi_histo_extlink(extlinkid integer, extlinktype integer) RETURNS SETOF dbo.fac_edi_histo
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo h WHERE h.extlinkid = $1 AND h.extlinktype = $2 ORDER BY h.idedithisto $$;
CREATE FUNCTION dbo.sp_getcol_fac_edi_histo_tiers(typetiers integer, numerotiers text) RETURNS SETOF dbo.fac_edi_histo
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo h WHERE h.typetiers = $1 AND h.numerotiers = trim($2) ORDER BY h.idedithisto $$;
-- Called by the code as "dbo.sp_getcol_FAC_EDI_HISTO_TiersOrganisme " (trailing space, trimmed by the data worker).
CREATE FUNCTION dbo.sp_getcol_fac_edi_histo_tiersorganisme(typetiers integer, numerotiers text, cdorganisme text)
    RETURNS SETOF dbo.fac_edi_histo LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo h
     WHERE h.typetiers = $1 AND h.numerotiers = trim($2) AND trim(h.cdorganisme) = trim($3) ORDER BY h.idedithisto $$;

-- Reading the follow-up steps
CREATE FUNCTION dbo.sp_get_fac_edi_histo_suivi(cdedithisto integer, rang smallint) RETURNS SETOF dbo.fac_edi_histo_suivi
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo_suivi s WHERE s.cdedithisto = $1 AND s.rang = $2 $$;
CREATE FUNCTION dbo.sp_getcol_fac_edi_histo_suivi(cdedithisto integer) RETURNS SETOF dbo.fac_edi_histo_suivi
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_edi_histo_suivi s WHERE s.cdedithisto = $1 ORDER BY s.rang $$;
-- Highest rank of an edition (0 when it has no step).
CREATE FUNCTION dbo.sp_getmax_fac_edi_histo_suivi(cdedithisto integer) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(s.rang), 0)::integer FROM dbo.fac_edi_histo_suivi s WHERE s.cdedithisto = $1 $$;

-- The view, one rank or every rank of the editions of a linked object
CREATE FUNCTION dbo.sp_get_v_fac_edi_histo(idedithisto integer, rang smallint) RETURNS SETOF dbo.v_fac_edi_histo
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_edi_histo v WHERE v.idedithisto = $1 AND v.rang = $2 $$;
CREATE FUNCTION dbo.sp_getcol_v_fac_edi_histo_extlink(extlinkid integer, extlinktype integer) RETURNS SETOF dbo.v_fac_edi_histo
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_edi_histo v WHERE v.extlinkid = $1 AND v.extlinktype = $2 ORDER BY v.dtheedition DESC, v.idedithisto, v.rang $$;

-- Editions of a model and a year still waiting for an answer: their last rank expects one, has none, and was printed
-- on or before @DtLimite. One row per edition: its id and that rank.
CREATE FUNCTION dbo.sp_cherche_edit_fact_non_reponse(dtlimite timestamp, idedit integer, cdannee text)
    RETURNS TABLE(idedithisto integer, rang smallint) LANGUAGE sql STABLE AS $$
    SELECT h.idedithisto, s.rang
      FROM dbo.fac_edi_histo h
      JOIN dbo.fac_edi_histo_suivi s ON s.cdedithisto = h.idedithisto
     WHERE h.cdmodele = $2 AND trim(h.cdannee) = trim($3)
       AND s.rang = (SELECT max(s2.rang) FROM dbo.fac_edi_histo_suivi s2 WHERE s2.cdedithisto = h.idedithisto)
       AND s.suivireponse AND coalesce(trim(s.cdreponse), '') = '' AND s.dtheedition <= $1
     ORDER BY s.dtheedition, h.idedithisto $$;

-- Invoice letters of a model and a year to remind: the invoice is neither cancelled nor paid off, the last rank of its
-- letter expects an answer, has none and was printed on or before @DtLimite. The membership flags filter on the
-- category of the contribution the invoice bills (invoices that bill no contribution are kept); at most @MaxTiers
-- tiers (0: no limit).
CREATE FUNCTION dbo.sp_cherche_facture_a_relancer(maxtiers integer, idedit integer, cdannee text, adhcpl boolean, adhcpv boolean,
    adhhcp boolean, adhcplv boolean, dtlimite timestamp) RETURNS SETOF dbo.fac_edi_histo LANGUAGE sql STABLE AS $$
    SELECT (x.h).* FROM (
        SELECT h, dense_rank() OVER (ORDER BY h.typetiers, h.numerotiers) AS rgtiers
          FROM dbo.fac_edi_histo h
          JOIN dbo.fac_facture f ON f.idfacture = h.extlinkid
          JOIN dbo.fac_edi_histo_suivi s ON s.cdedithisto = h.idedithisto
          LEFT JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
         WHERE h.extlinktype = 1 AND h.cdmodele = $2 AND trim(h.cdannee) = trim($3)
           AND NOT coalesce(f.annule, false) AND f.resteapayer > 0
           AND s.rang = (SELECT max(s2.rang) FROM dbo.fac_edi_histo_suivi s2 WHERE s2.cdedithisto = h.idedithisto)
           AND s.suivireponse AND coalesce(trim(s.cdreponse), '') = '' AND s.dtheedition <= $8
           AND CASE upper(trim(coalesce(c.categorie, '')))
                 WHEN 'CPL' THEN $4 WHEN 'CPV' THEN $5 WHEN 'HCP' THEN $6 WHEN 'CPLV' THEN $7 ELSE true END) x
     WHERE coalesce($1, 0) <= 0 OR x.rgtiers <= $1
     ORDER BY (x.h).numerotiers, (x.h).idedithisto $$;
