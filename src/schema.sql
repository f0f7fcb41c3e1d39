-- Tables that SynchroCIP reads and writes, for a new database. The columns that
-- DbUpdateDDL adds (x_sachet_poudre, x_chrono, x_update, x_last_user, x_stup,
-- x_risque, x_t2a) are left out: the program adds them on its first run.
CREATE TABLE IF NOT EXISTS f_ucd_cip (
    x_pk INT AUTO_INCREMENT PRIMARY KEY,
    x_ucd VARCHAR(13) NOT NULL DEFAULT '',
    x_cip VARCHAR(13) NOT NULL DEFAULT '',
    x_qt_blister INT NOT NULL DEFAULT 0,
    x_qt_boite INT NOT NULL DEFAULT 0,
    x_qt_pass INT NOT NULL DEFAULT 0,
    x_index_dossier VARCHAR(10) NOT NULL DEFAULT '',
    x_date_der_coupe DATETIME DEFAULT '0000-00-00 00:00:00'
);

CREATE TABLE IF NOT EXISTS f_ref (
    x_ref VARCHAR(20) PRIMARY KEY,
    x_desig VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS f_ref_ucd (
    x_ref VARCHAR(20) NOT NULL DEFAULT '',
    x_ucd VARCHAR(13) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS f_stock (
    x_ref VARCHAR(20) NOT NULL DEFAULT '',
    x_qte INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS f_config (
    x_pk INT AUTO_INCREMENT PRIMARY KEY,
    x_poste VARCHAR(35) NOT NULL DEFAULT '',
    x_cle VARCHAR(35) NOT NULL DEFAULT '',
    x_prop VARCHAR(100) NOT NULL DEFAULT '',
    x_type VARCHAR(5) NOT NULL DEFAULT '',
    x_val VARCHAR(255) NOT NULL DEFAULT '',
    x_lib_tree VARCHAR(255) NOT NULL DEFAULT '',
    x_chp_type VARCHAR(10) NOT NULL DEFAULT '',
    x_chp_info VARCHAR(10) NOT NULL DEFAULT '',
    x_ordre INT NOT NULL DEFAULT 0
);
