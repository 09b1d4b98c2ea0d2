-- Mobile form jobs (tests/Alvitix/AlvitixJobsTests.vb): a small procedure that a procedure data source
-- of a mobile form reads, giving the name of a city from its code.
USE dratavia;

DROP PROCEDURE IF EXISTS alv_GetCity;
DELIMITER //
CREATE PROCEDURE alv_GetCity(IN in_code VARCHAR(10))
BEGIN
    SELECT in_code AS CODE, CONCAT('City ', in_code) AS NAME;
END //
DELIMITER ;
