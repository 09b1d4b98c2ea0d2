-- Mobile forms (Alvitix: 048 objects, 063 management): the tables of the design-time entities, as
-- their DMP attributes map them (connection alias "AlvitixMobile"). A generated key is an
-- AUTO_INCREMENT column; a Boolean is TINYINT(1); an enum is INT; a string without size is TEXT,
-- the configuration and generated source LONGTEXT. The data tables of the forms themselves are
-- made when a form is published (065 DatabaseCreation).
USE dratavia;

-- Form: one mobile form.
CREATE TABLE IF NOT EXISTS NFOR_FORM (
    FOR_N_ID           INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FOR_C_IDENTIFIER   VARCHAR(36) NULL,
    FOR_ARE_N_ID       INT NOT NULL DEFAULT 0,
    FOR_C_RELEASEID    TEXT NULL,
    FOR_N_RELEASENUM   INT NOT NULL DEFAULT 0,
    FOR_C_TITLE        TEXT NULL,
    FOR_C_TABLENAME    TEXT NULL,
    FOR_C_SOURCE       LONGTEXT NULL,
    FOR_C_METADATA     LONGTEXT NULL,
    FOR_C_TEMPLATEFILE TEXT NULL,
    FOR_D_CREATEDATE   DATETIME NULL,
    FOR_N_CREATOR      INT NOT NULL DEFAULT 0,
    FOR_D_PUBLISHDATE  DATETIME NULL,
    FOR_N_PUBLISHER    INT NOT NULL DEFAULT 0,
    FOR_B_ISEDITING    TINYINT(1) NOT NULL DEFAULT 0,
    FOR_N_EDITORID     INT NOT NULL DEFAULT 0,
    KEY IX_NFOR_IDENTIFIER (FOR_C_IDENTIFIER)
) ENGINE=InnoDB;

-- FormField: one field of a form (its kind in CFG_C_CONTROLCLASS, its settings in the metadata).
CREATE TABLE IF NOT EXISTS NCFG_FIELD_CONFIG (
    CFG_N_ID           INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CFG_FOR_N_ID       INT NOT NULL DEFAULT 0,
    CFG_C_NAME         TEXT NULL,
    CFG_C_IDENTIFIER   VARCHAR(36) NULL,
    CFG_C_CONTROLCLASS TEXT NULL,
    CFG_D_PUBLISHDATE  DATETIME NULL,
    CFG_N_DELETE       TINYINT(1) NOT NULL DEFAULT 0,
    CFG_N_ORDER        INT NOT NULL DEFAULT 0,
    CFG_C_COLUMNNAME   TEXT NULL,
    CFG_C_METADATA     LONGTEXT NULL,
    KEY IX_NCFG_FORM (CFG_FOR_N_ID)
) ENGINE=InnoDB;

-- FieldDataConfig: one column of a field (FormField.DataFields, many-to-one on FDC_CFG_N_ID).
CREATE TABLE IF NOT EXISTS NFDC_FIELD_DATACONFIG (
    FDC_N_ID         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FDC_CFG_N_ID     INT NULL,
    FDC_C_NAMEKEY    TEXT NULL,
    FDC_N_FIELDTYPE  INT NOT NULL DEFAULT 0,
    FDC_C_METADATA   LONGTEXT NULL,
    KEY IX_NFDC_FIELD (FDC_CFG_N_ID)
) ENGINE=InnoDB;

-- DataSource: one data source of a form (procedure, web service, XML file, ...).
CREATE TABLE IF NOT EXISTS NDTS_DATASOURCE (
    DTS_N_ID           INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DTS_FOR_N_ID       INT NOT NULL DEFAULT 0,
    DTS_C_TITLE        TEXT NULL,
    DTS_C_IDENTIFIER   VARCHAR(36) NULL,
    DTS_C_CONTROLCLASS TEXT NULL,
    DTS_C_METADATA     LONGTEXT NULL,
    KEY IX_NDTS_FORM (DTS_FOR_N_ID)
) ENGINE=InnoDB;

-- PublishedForm: one publication of a form, with its configuration as JSON and the generated
-- source.
CREATE TABLE IF NOT EXISTS NPFM_PUBLISHEDFORM (
    PFM_N_ID            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PFM_FOR_N_ID        INT NOT NULL DEFAULT 0,
    PFM_C_CONFIGURATION LONGTEXT NULL,
    PFM_C_SOURCE        LONGTEXT NULL,
    PFM_D_PUBLISHDATE   DATETIME NULL,
    PFM_N_PUBLISHER     INT NOT NULL DEFAULT 0,
    KEY IX_NPFM_FORM (PFM_FOR_N_ID)
) ENGINE=InnoDB;

-- FormContent: a form linked to a content item (both columns assigned, together the key).
CREATE TABLE IF NOT EXISTS NFXC_FORM_CONTENT (
    FXM_FOR_N_ID INT NOT NULL,
    FXM_CTT_N_ID INT NOT NULL,
    PRIMARY KEY (FXM_FOR_N_ID, FXM_CTT_N_ID)
) ENGINE=InnoDB;
