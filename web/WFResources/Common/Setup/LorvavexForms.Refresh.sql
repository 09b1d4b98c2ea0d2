-- Refreshes the procedures of the new forms (run before the forms are migrated, Lorvavex.Forms.Engine/Compatibility/FormsMigration).
-- Statements are separated by GO lines. MariaDB.
DROP PROCEDURE IF EXISTS frm_ExisteTabela;
GO
DROP PROCEDURE IF EXISTS frm_ListCampos;
GO
DROP PROCEDURE IF EXISTS frm_GetCodigoByUser;
GO
DROP PROCEDURE IF EXISTS frm_ListAllAreas;
GO


-- Counts the tables named as the form's alias (the form's data table).
CREATE PROCEDURE frm_ExisteTabela(IN IN_C_APELIDO VARCHAR(100))
BEGIN
    SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = IN_C_APELIDO;
END;
GO

-- The columns of the form's data table: name, type, size and decimal places.
CREATE PROCEDURE frm_ListCampos(IN IN_C_APELIDO VARCHAR(100))
BEGIN
    SELECT COLUMN_NAME AS COLUMNNAME, DATA_TYPE AS DBTYPE, CHARACTER_MAXIMUM_LENGTH AS SIZE, NUMERIC_SCALE AS `PRECISION`
      FROM information_schema.COLUMNS
     WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = IN_C_APELIDO
     ORDER BY ORDINAL_POSITION;
END;
GO

-- The records (Id as CodigoAutomatico, and GUID) that a user saved in the form's data table (its hidden fields Id, ZUserId, GUID).
CREATE PROCEDURE frm_GetCodigoByUser(IN IN_C_FORM_APELIDO VARCHAR(100), IN IN_N_USU_N_CODIGO INT)
BEGIN
    SET @frm_sql = CONCAT('SELECT Id AS CodigoAutomatico, GUID FROM `', REPLACE(IN_C_FORM_APELIDO, '`', ''), '` WHERE ZUserId = ?');
    SET @frm_user = IN_N_USU_N_CODIGO;
    PREPARE frm_stmt FROM @frm_sql;
    EXECUTE frm_stmt USING @frm_user;
    DEALLOCATE PREPARE frm_stmt;
END;
GO

-- The areas of a portal (all areas when the portal is 0).
CREATE PROCEDURE frm_ListAllAreas(IN IN_N_PORTALID INT)
BEGIN
    SELECT ARE_N_ID FROM WPARE_AREA WHERE IN_N_PORTALID = 0 OR ARE_N_POR_N_ID = IN_N_PORTALID;
END;
GO
