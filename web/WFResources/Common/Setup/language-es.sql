-- The texts that the setup's scripts (emptycontent.sql, basiccontent.sql, DemoData.sql, the containers) keep in the
-- database in one language, in the language that the setup console switches to (Configurator.ChangeLanguage runs language-<xx>.sql).
UPDATE WFROL_ROLE SET ROL_C_NAME = 'Administradores' WHERE ROL_N_ID = -1;
UPDATE WPCNT_CONTAINER SET CNT_C_TITLE = 'Simple' WHERE CNT_C_FILENAME = 'plain.ascx';
UPDATE WPCNT_CONTAINER SET CNT_C_TITLE = 'Con título' WHERE CNT_C_FILENAME = 'titled.ascx';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Noticias', f.CCF_C_TITLE = 'Noticias' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'noticias';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Eventos', f.CCF_C_TITLE = 'Eventos' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'eventos';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Encuesta', f.CCF_C_TITLE = 'Encuesta' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'enquete';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Galería', f.CCF_C_TITLE = 'Galería' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'galeria';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Clasificados', f.CCF_C_TITLE = 'Clasificados' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'classificados';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Archivos', f.CCF_C_TITLE = 'Archivos' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'arquivos';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Cumpleaños', f.CCF_C_TITLE = 'Cumpleaños' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'aniversariantes';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Guía telefónica', f.CCF_C_TITLE = 'Guía telefónica' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'listatelefonica';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Demostración', f.CCF_C_TITLE = 'Demostración' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'demonstracao';
GO
