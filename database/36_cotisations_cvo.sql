-- What the contribution and order classes read beside their own tables (30_cotisations.sql): the read procedures
-- of the order lines (FAC_CDE_ARTICLE, table in 35_articles_cvo.sql) and the CVO/CIE billing settings that
-- Objets.ParamCvo reads from the miscellaneous parameters of InterServices.

-- ---------------------------------------------------------------- order lines (CdeArticle, CdeArticleCollection)
CREATE FUNCTION dbo.sp_get_fac_cde_article(idarticlecommande integer DEFAULT NULL) RETURNS SETOF dbo.fac_cde_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_article x WHERE x.idarticlecommande = $1 $$;
CREATE FUNCTION dbo.sp_getcol_fac_cde_article(cdcommande integer DEFAULT NULL) RETURNS SETOF dbo.fac_cde_article
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_cde_article x WHERE x.cdcommande = $1 ORDER BY x.idarticlecommande $$;

-- ---------------------------------------------------------------- CVO/CIE billing settings (ParamCvo.NewInstance)
-- SUFFIXE_FACT_CIE: suffix of the CIE billing year; USER_FACT_CIE: the user the CIE billing is made under;
-- MENTION_ATM_PLACE: where the compulsory ATM mention goes in the Octagri export (CE head, CP foot);
-- DT_QUALIAC_DEMARRAGE: start of the billing in Qualiac mode; MENTION_ATM_NB_LIG lines MENTION_ATM_L1.. (50 characters at most).
INSERT INTO interservices.ref_param_divers (cdparam, texte, nombre, dateparam) VALUES
    ('SUFFIXE_FACT_CIE', 'CIE', NULL, NULL),
    ('USER_FACT_CIE', 'FACTCIE', NULL, NULL),
    ('MENTION_ATM_PLACE', 'CP', NULL, NULL),
    ('DT_QUALIAC_DEMARRAGE', NULL, NULL, '2030-01-01'),
    ('MENTION_ATM_NB_LIG', NULL, 2, NULL),
    ('MENTION_ATM_L1', 'CIE collectée pour le compte de l''ATM Ruminants', NULL, NULL),
    ('MENTION_ATM_L2', 'Accord interprofessionnel étendu', NULL, NULL)
ON CONFLICT (cdparam) DO NOTHING;

-- ---------------------------------------------------------------- ATM poultry categories (read by DetailCotisationVolaille
-- through Objets.CategorieAtmVolaille(+Collection)): a poultry type's CVO category over a validity period and the
-- article reference (organisation, category, reference) it is billed with.
CREATE TABLE IF NOT EXISTS dbo.fac_categorie_atm_volaille (
    idcategorieatmvolaille serial PRIMARY KEY,
    typevolaille varchar(4) NOT NULL,
    libcategorie varchar(100) NULL,
    dtdebvalidite timestamp NOT NULL,
    dtfinvalidite timestamp NULL,
    cdorganisme char(5) NOT NULL,
    cdcategorie varchar(5) NOT NULL,
    cdreference varchar(10) NOT NULL);
CREATE FUNCTION dbo.sp_get_fac_categorie_atm_volaille(idcategorieatmvolaille integer DEFAULT NULL) RETURNS SETOF dbo.fac_categorie_atm_volaille
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_atm_volaille x WHERE x.idcategorieatmvolaille = $1 $$;
-- The categories of a poultry type whose validity overlaps the period.
CREATE FUNCTION dbo.sp_getcol_fac_categorie_atm_volaille_periode(dtdebperiode timestamp DEFAULT NULL, dtfinperiode timestamp DEFAULT NULL,
    typevolaille text DEFAULT NULL) RETURNS SETOF dbo.fac_categorie_atm_volaille
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.fac_categorie_atm_volaille x
     WHERE trim(x.typevolaille) = trim($3) AND x.dtdebvalidite <= coalesce($2, $1) AND (x.dtfinvalidite IS NULL OR x.dtfinvalidite >= $1)
     ORDER BY x.dtdebvalidite $$;
