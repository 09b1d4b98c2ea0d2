-- After the processes were migrated to the new forms (Lorvavex.Forms.Engine/Compatibility/FormsWorkflowMigration), the activities of the
-- old forms (select, fill, execute, export, attach, details) leave the process designer. GO separates statements. MariaDB.
UPDATE WMOD_MODULO SET MOD_N_USODESENHO = 0 WHERE MOD_C_ITEMID IN ('A3A3FE21-4268-4814-B2B1-AFEB23FC4B61', 'CCD110AE-A4B9-4974-B4EC-F446A296BE28', '3AAA48DC-9426-4270-9B3B-407C8C094769', '35E01B6F-B88C-4499-A320-A8FA2D72992F', '3CB57AE4-1FF2-458C-BE50-D53F720FB9D3', 'E3DFBF27-FD95-48E1-869B-5221974E70A8');
GO
