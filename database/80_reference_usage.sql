-- Uses of the reference data by the other areas: the checks of 10_reference.sql that read invoices
-- (dbo.fac_facture, 20_factures.sql), invoice lines (dbo.fac_article, 35_articles_cvo.sql), contribution types and
-- orders (dbo.fac_type_cotisation, dbo.fac_cde_commande, 30_cotisations.sql) and order lines (dbo.fac_cde_article),
-- and the inventory of circulation documents, which gathers the movements entered (dbo.mvt_doc_circ) and the
-- documents handed out with the orders. Loaded after the files of those tables.

-- ---------------------------------------------------------------- prestations
-- A prestation is in use when an invoice, an order or a contribution type bills it.
CREATE FUNCTION dbo.sp_getused_fac_prestations(cdprestation integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT ((SELECT count(*) FROM dbo.fac_facture f WHERE f.cdprestation = $1)
    + (SELECT count(*) FROM dbo.fac_cde_commande c WHERE c.cdprestation = $1)
    + (SELECT count(*) FROM dbo.fac_type_cotisation t WHERE t.cdprestation = $1))::integer $$;

-- The invoices and orders of the prestation whose value date falls outside the validity period given.
CREATE FUNCTION dbo.sp_getincoherent_fac_prestation(cdprestation integer, dtdebvalidite date, dtfinvalidite date) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT ((SELECT count(*) FROM dbo.fac_facture f WHERE f.cdprestation = $1
        AND (coalesce(f.dtvaleur, f.dtcreation) < coalesce($2, '-infinity') OR coalesce(f.dtvaleur, f.dtcreation) > coalesce($3, 'infinity')))
    + (SELECT count(*) FROM dbo.fac_cde_commande c WHERE c.cdprestation = $1
        AND (coalesce(c.dtvaleur, c.dtcreation) < coalesce($2, '-infinity') OR coalesce(c.dtvaleur, c.dtcreation) > coalesce($3, 'infinity'))))::integer $$;

-- ---------------------------------------------------------------- tariffs
-- A tariff is in use when an invoice line bills it (other uses do not prevent its deletion).
CREATE FUNCTION dbo.sp_getused_fac_tarif_article(cdtarifarticle integer) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_article a WHERE a.cdtarifarticle = $1 $$;

-- The invoice lines billed at the tariff whose invoice value date falls outside the validity period given.
CREATE FUNCTION dbo.sp_getincoherentdtfact_fac_tarif_article(cdtarifarticle integer, dtdebvalidite date, dtfinvalidite date) RETURNS integer
LANGUAGE sql STABLE AS $$ SELECT count(*)::integer FROM dbo.fac_article a JOIN dbo.fac_facture f ON f.idfacture = a.cdfacture
    WHERE a.cdtarifarticle = $1
      AND (coalesce(f.dtvaleur, f.dtcreation) < coalesce($2, '-infinity') OR coalesce(f.dtvaleur, f.dtcreation) > coalesce($3, 'infinity')) $$;

-- ---------------------------------------------------------------- inventory of circulation documents
-- SourceMvt 1: the movements entered (dbo.mvt_doc_circ); SourceMvt 2: each order that hands out circulation documents
-- (its lines billed at a tariff of a reference of special type 'DOOC') takes them out of the stock, as a
-- distribution ('D') to the order's breeder.
CREATE VIEW dbo.v_inventaire_doc_circ AS
    SELECT 1 AS sourcemvt, m.idmvtdoccirc AS uniqueid, NULL::varchar(2) AS cdannee, NULL::char(5) AS cdorganisme,
           NULL::smallint AS numcommande, m.nbdocuments, m.sens, m.typeoperation::varchar(5) AS typeoperation, m.dtoperation,
           m.typetiers, m.numerotiers::varchar(16) AS numerotiers, m.commentaire::varchar(255) AS commentaire
      FROM dbo.mvt_doc_circ m
    UNION ALL
    SELECT 2, c.idcommande, c.cdannee::varchar(2), c.cdorganisme::char(5), c.numcommande, sum(a.nbelement)::numeric(18,2), 2,
           'D'::varchar(5), c.dtcreation::timestamp, nullif(trim(c.typetiers), '')::integer, c.numerotiers::varchar(16),
           NULL::varchar(255)
      FROM dbo.fac_cde_commande c
      JOIN dbo.fac_cde_article a ON a.cdcommande = c.idcommande
      JOIN dbo.fac_tarif_article t ON t.idtarifarticle = a.cdtarifarticle
      JOIN dbo.fac_reference_articles r ON r.cdorganisme = t.cdorganisme AND r.cdcategorie = t.cdcategorie AND r.idreference = t.cdreference
     WHERE r.typespecial = 'DOOC'
     GROUP BY c.idcommande, c.cdannee, c.cdorganisme, c.numcommande, c.dtcreation, c.typetiers, c.numerotiers
    HAVING sum(a.nbelement) <> 0;

CREATE FUNCTION dbo.sp_get_v_inventaire_doc_circ(sourcemvt integer, uniqueid integer) RETURNS SETOF dbo.v_inventaire_doc_circ
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.v_inventaire_doc_circ v WHERE v.sourcemvt = $1 AND v.uniqueid = $2 $$;
CREATE FUNCTION dbo.sp_getcol_v_inventaire_doc_circ() RETURNS SETOF dbo.v_inventaire_doc_circ
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.v_inventaire_doc_circ v ORDER BY v.dtoperation, v.sourcemvt, v.uniqueid $$;
-- The stock left: the documents added less those taken out (0 when there is no movement).
CREATE FUNCTION dbo.sp_give_stockrestant_v_inventaire_doc_circ() RETURNS numeric
LANGUAGE sql STABLE AS $$ SELECT coalesce(sum(CASE WHEN v.sens = 2 THEN -v.nbdocuments ELSE v.nbdocuments END), 0)::numeric
    FROM dbo.v_inventaire_doc_circ v $$;
