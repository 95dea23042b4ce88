-- Stand-in for the Trends database on SQL Server: the tables that Trends.exe reads, with no rows.
-- .ci/test loads it into PostgreSQL (database TrendsSQL, role sa); tests and tries insert their own rows.
CREATE TABLE sys_info (
    sysi_id_num integer,
    sysi_database_path varchar(255),
    sysi_server_name varchar(128)
);

CREATE TABLE diskout_config (
    dcfg_ddep_path varchar(255),
    dcfg_newtr_path varchar(255),
    dcfg_warrfle_path varchar(255)
);
