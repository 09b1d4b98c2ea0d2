USE dratavia;

-- Restore of a process from a restore point, the parts that 59_workflow_ui_jobs.sql leaves out: an activity's
-- attachment and a step condenser (Domain.Restore.ForceIdentityInsert), and a step item with its editors
-- (Domain.Restore.RestoreStepItem). As there, a row that the file holds and the database no longer has is put
-- back under its saved id and keys (its other fields are written by the Update that follows); one that still
-- stands is left as it is. Editors carry no saved id: one row per step item and user, added when missing.
DROP PROCEDURE IF EXISTS wrest_RestoreActivityAtt;
DROP PROCEDURE IF EXISTS wrest_RestoreCondenser;
DROP PROCEDURE IF EXISTS wrest_RestoreStepItem;
DROP PROCEDURE IF EXISTS wrest_RestoreStepItemEditor;

DELIMITER //

CREATE PROCEDURE wrest_RestoreActivityAtt(IN IN_ID INT, IN IN_ACTIVITYID INT)
BEGIN
    INSERT IGNORE INTO WATX_ATIVIDADE_ANEXO (ATX_N_CODIGO, ATX_ATV_N_CODIGO) VALUES (IN_ID, IN_ACTIVITYID);
END //

CREATE PROCEDURE wrest_RestoreCondenser(IN IN_ID INT, IN IN_STEPID INT, IN IN_NODEID INT)
BEGIN
    INSERT IGNORE INTO WETC_ETAPA_CONDENSADOR (ETC_N_ID, ETC_N_ETA_N_CODIGO, ETC_N_NOD_N_ID) VALUES (IN_ID, IN_STEPID, IN_NODEID);
END //

CREATE PROCEDURE wrest_RestoreStepItem(IN IN_ID INT, IN IN_STEPID INT, IN IN_SLAID INT, IN IN_ITEMPROCESSID INT, IN IN_SUBPROCESSID INT)
BEGIN
    INSERT IGNORE INTO WETI_ETAPA_ITEM (ETI_N_CODIGO, ETI_N_ETA_N_CODIGO, ETI_N_ETS_N_CODIGO, ETI_N_IPR_N_CODIGO, ETI_ISP_N_ID)
        VALUES (IN_ID, IN_STEPID, IN_SLAID, IN_ITEMPROCESSID, IN_SUBPROCESSID);
END //

CREATE PROCEDURE wrest_RestoreStepItemEditor(IN IN_STEPITEMID INT, IN IN_USERID INT)
BEGIN
    INSERT INTO WETE_ETAPA_ITEM_EDITORS (ETE_N_ETI_N_CODIGO, ETE_N_USR_N_ID)
        SELECT IN_STEPITEMID, IN_USERID FROM DUAL
        WHERE NOT EXISTS (SELECT 1 FROM WETE_ETAPA_ITEM_EDITORS WHERE ETE_N_ETI_N_CODIGO = IN_STEPITEMID AND ETE_N_USR_N_ID = IN_USERID);
END //

DELIMITER ;
