-- The tests' own tables and procedures (not the program's): loaded after db/load.sh by .ci/run.
USE dratavia;

-- Data access (DrataVia.DataAccess's DAContext): a table and two stored procedures with input and output
-- parameters, run through DAContext.ExecuteNonQuery / ExecuteDataTable and ControlTransaction.

CREATE TABLE IF NOT EXISTS WFDAC_CHECKITEM (
    DAC_N_ID   INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    DAC_C_NAME VARCHAR(100) NOT NULL
) ENGINE=InnoDB;

DROP PROCEDURE IF EXISTS wfr_DACheckAdd;
DROP PROCEDURE IF EXISTS wfr_DACheckList;

DELIMITER //

-- Adds one item and returns its new id.
CREATE PROCEDURE wfr_DACheckAdd(IN DAC_C_NAME VARCHAR(100), OUT DAC_N_ID INT)
BEGIN
    INSERT INTO WFDAC_CHECKITEM (DAC_C_NAME) VALUES (DAC_C_NAME);
    SET DAC_N_ID = LAST_INSERT_ID();
END //

-- Lists the items whose name starts with the prefix and returns how many there are.
CREATE PROCEDURE wfr_DACheckList(IN NAME_PREFIX VARCHAR(100), OUT TOTAL INT)
BEGIN
    SELECT COUNT(*) INTO TOTAL FROM WFDAC_CHECKITEM WHERE DAC_C_NAME LIKE CONCAT(NAME_PREFIX, '%');
    SELECT DAC_N_ID, DAC_C_NAME FROM WFDAC_CHECKITEM WHERE DAC_C_NAME LIKE CONCAT(NAME_PREFIX, '%') ORDER BY DAC_N_ID;
END //

DELIMITER ;

-- from db/56_workflow_jobs.sql
DELIMITER //
-- Called by the Procedure step module of the jobs' tests: the item's name and id.
CREATE OR REPLACE PROCEDURE wfj_ItemResumo(IN ITEMID INT)
BEGIN
    SELECT IWF_N_CODIGO AS ItemId, IWF_C_NOME AS Nome FROM WIWF_ITEM_WORKFLOW WHERE IWF_N_CODIGO = ITEMID;
END //
DELIMITER ;

-- Forms jobs (tests/Forms/FormsJobsTests): a procedure that a form's PROCEDURE data source calls through
-- Lorvavex.Forms.Management's DataTools.ExecuteProcedure (a list of the forms of an area, for a drop-down of a form).

DROP PROCEDURE IF EXISTS frm_ListFormsByArea;

DELIMITER //

-- The forms of an area (alias and title), by title.
CREATE PROCEDURE frm_ListFormsByArea(IN IN_N_AREAID INT)
BEGIN
    SELECT FOR_C_APELIDO AS Apelido, FOR_C_TITULO AS Titulo
      FROM FFOR_FORMULARIO
     WHERE FOR_N_ARE_N_CODIGO = IN_N_AREAID
     ORDER BY FOR_C_TITULO;
END //

DELIMITER ;

-- Mobile form jobs (tests/Alvitix/AlvitixJobsTests.vb): a small procedure that a procedure data source
-- of a mobile form reads, giving the name of a city from its code.

DROP PROCEDURE IF EXISTS alv_GetCity;
DELIMITER //
CREATE PROCEDURE alv_GetCity(IN in_code VARCHAR(10))
BEGIN
    SELECT in_code AS CODE, CONCAT('City ', in_code) AS NAME;
END //
DELIMITER ;
