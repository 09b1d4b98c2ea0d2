-- Forms jobs (tests/Forms/FormsJobsTests): a procedure that a form's PROCEDURE data source calls through
-- 061's DataTools.ExecuteProcedure (a list of the forms of an area, for a drop-down of a form).
USE dratavia;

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
