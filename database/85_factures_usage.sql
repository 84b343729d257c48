-- Invoice procedures that read the tables of later files: contributions (30), Muse titles (40), organisations (05).

-- The invoice of the contribution whose ATM twin is the given contribution
CREATE FUNCTION dbo.sp_get_fac_facture_complcotisationatm(cdcomplcotistrfatm integer)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
     WHERE c.cdcomplcotistrfatm = $1 ORDER BY f.idfacture LIMIT 1 $$;

-- Contribution invoices of a campaign (type -1: all), department pattern on the tiers number, tri-state filters
-- (@TestX: apply, @EstX: value wanted). The membership flags (@AdhHCP...) have no data in this database: not applied.
CREATE FUNCTION dbo.sp_getcol_fac_facture_cotisation(annee text, cdtypecotisation integer, departement text,
    testmiseenfact boolean, estmiseenfact boolean, testdemandefact boolean, estdemandefact boolean, testannule boolean, estannule boolean,
    testpaye boolean, estpaye boolean, adhhcp boolean, adhcpl boolean, adhcpv boolean, adhcplv boolean)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
     WHERE c.cdannee = $1 AND ($2 = -1 OR c.cdtypecotisation = $2) AND f.numerotiers LIKE $3
       AND (NOT $4 OR (f.dtmiseenfact IS NOT NULL) = $5)
       AND (NOT $6 OR (f.cddemandefact IS NOT NULL) = $7)
       AND (NOT $8 OR coalesce(f.annule, false) = $9)
       AND (NOT $10 OR (f.resteapayer <= 0 AND f.totalttc > 0) = $11)
     ORDER BY f.numerotiers, f.idfacture $$;

-- Invoices of the contributions of an ATM debt-transfer bordereau
CREATE FUNCTION dbo.sp_getcol_fac_facture_bordereautransdetteatm(cdtransfertdetteatm integer) RETURNS SETOF dbo.fac_facture
    LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
     WHERE c.cdtransfertdetteatm = $1 ORDER BY f.numerotiers, f.idfacture $$;

-- Contribution invoices of an organisation, campaign and species (LIKE patterns) paid through a bordereau over a period
CREATE FUNCTION dbo.sp_getcol_fac_facture_bordereauanneeespeceperiode(cdorganisme text, campagne text, espece text, dtdebut timestamp, dtfin timestamp)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f
      JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
      JOIN dbo.fac_type_cotisation t ON t.idtypecotisation = c.cdtypecotisation
     WHERE f.cdorganisme = $1 AND c.cdannee LIKE $2 AND t.espece LIKE $3
       AND EXISTS (SELECT 1 FROM dbo.fac_paiement p WHERE p.cdfacture = f.idfacture AND p.cdbordereau IS NOT NULL
                    AND p.dtpaiement BETWEEN $4::date AND $5::date)
     ORDER BY f.numerotiers, f.idfacture $$;

-- CVO invoices (prestation of special type LIKE @TypeSpecial) of an organisation whose title is of the year, not yet
-- reversed to the ATM, of a billing request or all (-1)
CREATE FUNCTION dbo.sp_getcol_fac_facture_disponibleatm(cdorganisme text, typespecial text, anneetitre text, filtercddemfact integer)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f
      JOIN dbo.fac_prestations p ON p.idprestation = f.cdprestation
      JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE f.cdorganisme = $1 AND p.typespecial LIKE $2 AND right(t.exercice, 2) = $3 AND f.cdbordereauatm IS NULL
       AND coalesce(f.annule, false) = false AND ($4 = -1 OR f.cddemandefact = $4)
     ORDER BY f.numerotiers, f.idfacture $$;

-- Invoices with an issued title: of a title year (4 digits) and organisation, or of an accounting set-up
CREATE FUNCTION dbo.sp_getcol_fac_facture_titreemis(exercice text, cdorganisme text, testpaye boolean, estpaye boolean)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE t.exercice = $1 AND f.cdorganisme = $2 AND (NOT $3 OR (f.resteapayer <= 0) = $4)
     ORDER BY t.numtitre, f.idfacture $$;
CREATE FUNCTION dbo.sp_getcol_fac_facture_titreemis_all(cdcomptabilite text, testpaye boolean, estpaye boolean)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE t.cdcomptabilite = $1 AND (NOT $2 OR (f.resteapayer <= 0) = $3)
     ORDER BY t.exercice, t.numtitre, f.idfacture $$;

-- Invoices of the transmitted Octagri billing requests of an accounting set-up's organisations
CREATE FUNCTION dbo.sp_getcol_fac_facture_transmisoctagri_all(cdcomptabilite text, testpaye boolean, estpaye boolean)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT f.* FROM dbo.fac_facture f
      JOIN dbo.fac_demande_facturation d ON d.iddemfact = f.cddemandefact
      JOIN interservices.organisme o ON o.cdorganisme = f.cdorganisme
     WHERE o.cdcomptabilite = $1 AND d.typefacture = 'O' AND d.dttransmission IS NOT NULL
       AND (NOT $2 OR (f.resteapayer <= 0) = $3)
     ORDER BY d.annee, f.numordre $$;

-- Another invoice holding the same title (year in two digits, number)
CREATE FUNCTION dbo.sp_getexists_fac_facture_numtitre(cdanneetitre text, numtitre integer, idfacture integer) RETURNS integer
    LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM dbo.fac_facture f JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre
     WHERE right(t.exercice, 2) = $1 AND t.numtitre = $2 AND f.idfacture <> coalesce($3, 0) $$;

-- Validated payments of a contribution type's invoices not on a bordereau yet
CREATE FUNCTION dbo.sp_getcol_fac_paiement_valideforbordereau(cdtypevalidation text, cdtypecotisation integer)
    RETURNS SETOF dbo.fac_paiement LANGUAGE sql STABLE AS $$
    SELECT p.* FROM dbo.fac_paiement p
      JOIN dbo.fac_facture f ON f.idfacture = p.cdfacture
      JOIN dbo.fac_compl_cotisation c ON c.idcomplcotisation = f.cdcomplcotisation
     WHERE p.cdtypevalidation = $1 AND c.cdtypecotisation = $2 AND p.dtvalidation IS NOT NULL AND p.cdbordereau IS NULL
     ORDER BY p.dtpaiement, p.idpaiement $$;

-- Receipts (type R) of a year and prestation not cancelled and not yet printed with the model @idEdit (edition history of
-- 50_editions.sql), to print in mass for at most @MaxTiers tiers (0: all)
CREATE FUNCTION dbo.sp_cherche_edit_masse_recu(maxtiers integer, idedit integer, cdannee text, typeprest text)
    RETURNS SETOF dbo.fac_facture LANGUAGE sql STABLE AS $$
    SELECT (x.f).* FROM (
        SELECT f, dense_rank() OVER (ORDER BY f.typetiers, f.numerotiers) AS rang
          FROM dbo.fac_facture f
         WHERE f.annee = $3 AND f.cdprestation = trim($4)::integer AND f.typefacture = 'R' AND coalesce(f.annule, false) = false
           AND NOT EXISTS (SELECT 1 FROM dbo.fac_edi_histo h WHERE h.extlinktype = 1 AND h.extlinkid = f.idfacture AND h.cdmodele = $2)) x
     WHERE $1 <= 0 OR x.rang <= $1
     ORDER BY (x.f).numerotiers, (x.f).idfacture $$;

-- Invoice cards (VisuFacture): the invoice, its statistics and its title
CREATE VIEW dbo.v_fac_visu_facture AS
    SELECT f.idfacture, f.dtcreation, f.dtvaleur, f.cdcommande, f.cdcomplcotisation, f.typetiers, f.numdetenteur, f.numerotiers,
           f.cdorganisme, f.typefacture, f.numordre, f.annee, f.cdprestation, f.statut, f.totalttc, f.totalpaye, f.resteapayer,
           f.cddemandefact, f.dtmiseenfact, f.dtlimitepaiement, coalesce(f.annule, false) AS annule, f.moiscl, t.numtitre, t.dttitre
      FROM dbo.fac_facture f LEFT JOIN dbo.fac_muse_titre t ON t.idmusetitre = f.cdmusetitre;
CREATE FUNCTION dbo.sp_get_v_fac_visu_facture(idfacture integer) RETURNS SETOF dbo.v_fac_visu_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_visu_facture v WHERE v.idfacture = $1 $$;
CREATE FUNCTION dbo.sp_get_v_fac_visu_facture_numanneeorganisme(numordre integer, annee text, cdorganisme text)
    RETURNS SETOF dbo.v_fac_visu_facture LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_visu_facture v WHERE v.numordre = $1 AND v.annee = $2 AND v.cdorganisme = $3 $$;
CREATE FUNCTION dbo.sp_getcol_v_fac_visu_facture_tiers(typetiers integer, numerotiers text) RETURNS SETOF dbo.v_fac_visu_facture
    LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.v_fac_visu_facture v WHERE v.typetiers = $1 AND v.numerotiers = $2 ORDER BY v.annee, v.cdorganisme, v.numordre $$;
