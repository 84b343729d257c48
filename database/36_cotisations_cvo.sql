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
