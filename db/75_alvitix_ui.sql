-- Mobile forms in the workflow (Alvitix with Lorvavex, 004): the forms an activity shows or hands out
-- offline, as their DMP attributes map them (connection alias "AlvitixMobile"). A generated key is an
-- AUTO_INCREMENT column; an activity key is assigned; the settings stand in the metadata as JSON.
USE dratavia;

-- FormProcessConfig: the form an activity shows (key: the activity).
CREATE TABLE IF NOT EXISTS NFPC_FORM_PROCESS_CONFIG (
    FPC_ATV_N_ID         INT NOT NULL PRIMARY KEY,
    FPC_FOR_C_IDENTIFIER VARCHAR(36) NULL,
    FPC_FOR_N_ID         INT NOT NULL DEFAULT 0,
    FPC_C_METADATA       LONGTEXT NULL
) ENGINE=InnoDB;

-- FormItemWorkflow: one saved form row of a workflow item.
CREATE TABLE IF NOT EXISTS NFIW_FORM_ITEM_WORKFLOW (
    FIW_N_ID         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FIW_IWF_N_ID     INT NOT NULL DEFAULT 0,
    FIW_N_FORM_PK_ID INT NOT NULL DEFAULT 0,
    FIW_C_FORM_ALIAS VARCHAR(200) NULL,
    FIW_C_FORM_GUID  VARCHAR(36) NULL,
    KEY IX_NFIW_ITEM (FIW_IWF_N_ID)
) ENGINE=InnoDB;

-- OfflineFormConfig: the form an offline-form activity hands out (key: the activity).
CREATE TABLE IF NOT EXISTS NOFC_OFFLINE_FORM_CONFIG (
    OFC_ATV_N_ID         INT NOT NULL PRIMARY KEY,
    OFC_FOR_C_IDENTIFIER VARCHAR(36) NULL,
    OFC_FOR_N_ID         INT NOT NULL DEFAULT 0,
    OFC_C_METADATA       LONGTEXT NULL
) ENGINE=InnoDB;

-- OfflineForm: one form handed out for a workflow item, waiting to be filled on a device.
CREATE TABLE IF NOT EXISTS NOFF_OFFLINE_FORM (
    OFF_N_ID         INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    OFF_OFC_ATV_N_ID INT NOT NULL DEFAULT 0,
    OFF_IWF_N_ID     INT NOT NULL DEFAULT 0,
    OFF_N_FORM_ID    INT NOT NULL DEFAULT 0,
    OFF_C_FORM_ALIAS VARCHAR(200) NULL,
    OFF_C_METADATA   LONGTEXT NULL,
    KEY IX_NOFF_ITEM (OFF_IWF_N_ID)
) ENGINE=InnoDB;

-- OfflineFormUser: a user an offline form is handed to.
CREATE TABLE IF NOT EXISTS NOFU_OFFLINE_FORM_USER (
    OFU_N_ID     INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    OFU_OFF_N_ID INT NOT NULL DEFAULT 0,
    OFU_USR_N_ID INT NOT NULL DEFAULT 0,
    KEY IX_NOFU_FORM (OFU_OFF_N_ID),
    KEY IX_NOFU_USER (OFU_USR_N_ID)
) ENGINE=InnoDB;
