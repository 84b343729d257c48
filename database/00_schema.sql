-- Schema of the module on PostgreSQL, which stands in for SQL Server (see README).
-- Loaded first by .ci/run; the scripts of database/ are loaded in name order.
CREATE SCHEMA IF NOT EXISTS dbo;
-- The given SQL writes its dates month first, as SQL Server reads them.
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET datestyle TO %L', current_database(), 'ISO, MDY'); END $$;
SET datestyle TO 'ISO, MDY';
