-- The asset table the MX ortho job (frmUtils BuildMXProjectJFL) reads: one feature a row, its
-- geometry with its SRID, its other fields as json.
CREATE SCHEMA IF NOT EXISTS kglobal;
CREATE TABLE IF NOT EXISTS kglobal.tblAsset (
    foid bigint PRIMARY KEY,
    company text,
    jobname text,
    featclass text,
    geom geometry,
    json json
);
