-- Poultry ATM categories (CategorieAtmVolaille): the ATM levy category, and its article reference, of a poultry type
-- over a period.
CREATE TABLE dbo.fac_categorie_atm_volaille (
    idcategorieatmvolaille serial PRIMARY KEY,
    typevolaille varchar(4) NOT NULL,        -- key of ATMVOL
    libcategorie varchar(60) NULL,
    dtdebvalidite timestamp NOT NULL,
    dtfinvalidite timestamp NULL,            -- NULL: no end
    cdorganisme char(5) NOT NULL,
    cdcategorie varchar(5) NOT NULL,
    cdreference varchar(10) NOT NULL);
CREATE FUNCTION dbo.sp_get_fac_categorie_atm_volaille(idcategorieatmvolaille integer) RETURNS SETOF dbo.fac_categorie_atm_volaille
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_atm_volaille WHERE idcategorieatmvolaille = $1 $$;
-- Categories of the type valid over the whole period.
CREATE FUNCTION dbo.sp_getcol_fac_categorie_atm_volaille_periode(dtdebperiode timestamp, dtfinperiode timestamp, typevolaille text)
RETURNS SETOF dbo.fac_categorie_atm_volaille
LANGUAGE sql STABLE AS $$ SELECT * FROM dbo.fac_categorie_atm_volaille WHERE typevolaille = $3 AND dtdebvalidite <= $1
    AND (dtfinvalidite IS NULL OR dtfinvalidite >= $2) ORDER BY idcategorieatmvolaille $$;
