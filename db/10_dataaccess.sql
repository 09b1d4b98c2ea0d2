-- Data access (045 DAContext): a table and two stored procedures with input and output
-- parameters, run through DAContext.ExecuteNonQuery / ExecuteDataTable and ControlTransaction.
USE dratavia;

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
