-- Forms engine (067) and its UI (068): the tables of a form's workflow links (066's FormularioItemWorkflow,
-- FormWorkflow, FormularioWorkflowConfig and FormChildControl, connection alias "SelbeRa") and the frm_*
-- procedures that 061's FormItems and FormManagement call for the new forms. The same statements make up
-- web/WFResources/Common/Setup/LorvavexForms.Setup.sql, which the forms' setup page runs.
USE dratavia;

CREATE TABLE IF NOT EXISTS FFXI_FORM_ITEMWORKFLOW (
    FXI_N_ID             INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FXI_IWF_N_ID         INT NOT NULL DEFAULT 0,
    FXI_ISP_N_ID         INT NOT NULL DEFAULT 0,
    FXI_FRM_N_ITEMID     INT NOT NULL DEFAULT 0,
    FXI_PFR_C_APELIDO    VARCHAR(100) NULL,
    FXI_PFR_N_VERSION    INT NOT NULL DEFAULT 0,
    FXI_D_GRAVACAO       DATETIME NULL,
    FXI_N_USERID         INT NOT NULL DEFAULT 0,
    KEY IX_FXI_ITEM (FXI_IWF_N_ID, FXI_PFR_C_APELIDO)
) ENGINE=InnoDB;

CREATE TABLE IF NOT EXISTS FFWF_FORMWORKFLOW (
    FWF_ATV_N_CODIGO       INT NOT NULL PRIMARY KEY,
    FWF_FOR_N_ID           INT NOT NULL DEFAULT 0,
    FWF_C_FORMALIAS        VARCHAR(100) NULL,
    FWF_C_MODULEIDENTIFIER VARCHAR(50) NULL
) ENGINE=InnoDB;

CREATE TABLE IF NOT EXISTS FFXW_FORMULARIO_WORKFLOW (
    FXW_N_ID             INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FXW_N_NODE_ID        INT NOT NULL DEFAULT 0,
    FXW_C_FOR_C_APELIDO  VARCHAR(100) NULL,
    FXW_N_MULTIPLO       INT NOT NULL DEFAULT 0,
    FXW_C_ACESSO_ANEXO   LONGTEXT NULL,
    FXW_C_DADOS          LONGTEXT NULL,
    FXW_C_DIV            LONGTEXT NULL,
    FXW_C_DIVEDIT        LONGTEXT NULL
) ENGINE=InnoDB;

CREATE TABLE IF NOT EXISTS FFCW_FORMCHILDWORKFLOW (
    FCW_ATV_N_CODIGO       INT NOT NULL PRIMARY KEY,
    FCW_C_CHILDALIAS       VARCHAR(100) NULL,
    FCW_C_PARENTALIAS      VARCHAR(100) NULL,
    FCW_N_PARENTACTIVITYID INT NOT NULL DEFAULT 0,
    FCW_B_ISPARENTMULTIPLE TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB;

DROP PROCEDURE IF EXISTS frm_ExisteTabela;
DROP PROCEDURE IF EXISTS frm_ListCampos;
DROP PROCEDURE IF EXISTS frm_GetCodigoByUser;
DROP PROCEDURE IF EXISTS frm_ListAllAreas;

DELIMITER //

-- Counts the tables named as the form's alias (the form's data table).
CREATE PROCEDURE frm_ExisteTabela(IN IN_C_APELIDO VARCHAR(100))
BEGIN
    SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = IN_C_APELIDO;
END //

-- The columns of the form's data table: name, type, size and decimal places.
CREATE PROCEDURE frm_ListCampos(IN IN_C_APELIDO VARCHAR(100))
BEGIN
    SELECT COLUMN_NAME AS COLUMNNAME, DATA_TYPE AS DBTYPE, CHARACTER_MAXIMUM_LENGTH AS SIZE, NUMERIC_SCALE AS `PRECISION`
      FROM information_schema.COLUMNS
     WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = IN_C_APELIDO
     ORDER BY ORDINAL_POSITION;
END //

-- The records (Id as CodigoAutomatico, and GUID) that a user saved in the form's data table (its hidden fields Id, ZUserId, GUID).
CREATE PROCEDURE frm_GetCodigoByUser(IN IN_C_FORM_APELIDO VARCHAR(100), IN IN_N_USU_N_CODIGO INT)
BEGIN
    SET @frm_sql = CONCAT('SELECT Id AS CodigoAutomatico, GUID FROM `', REPLACE(IN_C_FORM_APELIDO, '`', ''), '` WHERE ZUserId = ?');
    SET @frm_user = IN_N_USU_N_CODIGO;
    PREPARE frm_stmt FROM @frm_sql;
    EXECUTE frm_stmt USING @frm_user;
    DEALLOCATE PREPARE frm_stmt;
END //

-- The areas of a portal (all areas when the portal is 0).
CREATE PROCEDURE frm_ListAllAreas(IN IN_N_PORTALID INT)
BEGIN
    SELECT ARE_N_ID FROM WPARE_AREA WHERE IN_N_PORTALID = 0 OR ARE_N_POR_N_ID = IN_N_PORTALID;
END //

DELIMITER ;
