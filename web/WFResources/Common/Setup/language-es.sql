-- The texts that the setup's scripts (emptycontent.sql, basiccontent.sql, DemoData.sql, the containers) keep in the
-- database in one language, in the language that the setup console switches to (Configurator.ChangeLanguage runs language-<xx>.sql).
UPDATE WFROL_ROLE SET ROL_C_NAME = 'Administradores' WHERE ROL_N_ID = -1;
UPDATE WFROL_ROLE SET ROL_C_NAME = 'Usuarios registrados' WHERE ROL_N_ID = -2;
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
-- The administration's menu (emptycontent.sql): its items' names, in the menu's language.
UPDATE WFMEN_MENU SET MEN_C_LANGUAGES = 'es' WHERE MEN_C_ALIAS = 'admin';
UPDATE WFMEI_MENUITEM i JOIN WFMEN_MENU m ON m.MEN_N_ID = i.MEI_N_MEN_N_ID AND m.MEN_C_ALIAS = 'admin' JOIN (
    SELECT '001' AS HIERARCHY, 'Registros' AS NAME
    UNION ALL SELECT '001001', 'Usuarios'
    UNION ALL SELECT '001002', 'Grupos'
    UNION ALL SELECT '001003', 'Perfiles'
    UNION ALL SELECT '001004', 'Ubicaciones'
    UNION ALL SELECT '001005', 'Subportales'
    UNION ALL SELECT '001006', 'Áreas'
    UNION ALL SELECT '002', 'Portal'
    UNION ALL SELECT '002001', 'Páginas'
    UNION ALL SELECT '002002', 'Encabezado y pie de página'
    UNION ALL SELECT '002003', 'Tema'
    UNION ALL SELECT '002004', 'Menús'
    UNION ALL SELECT '002005', 'Configuración'
    UNION ALL SELECT '003', 'Módulos'
    UNION ALL SELECT '003001', 'Secciones'
    UNION ALL SELECT '003002', 'Noticias'
    UNION ALL SELECT '003003', 'Encuestas'
    UNION ALL SELECT '003004', 'Galerías'
    UNION ALL SELECT '004', 'Workflow'
    UNION ALL SELECT '004001', 'Procesos'
    UNION ALL SELECT '004002', 'Proceso estándar'
    UNION ALL SELECT '004003', 'Niveles de SLA'
    UNION ALL SELECT '004004', 'Prioridades'
    UNION ALL SELECT '004005', 'Feriados'
    UNION ALL SELECT '004006', 'Marcadores'
    UNION ALL SELECT '004007', 'Ventanas'
    UNION ALL SELECT '005', 'Formularios'
    UNION ALL SELECT '005001', 'Formularios'
    UNION ALL SELECT '005002', 'Formularios (SelbeRa)'
    UNION ALL SELECT '005003', 'Formularios móviles'
    UNION ALL SELECT '006', 'Informes'
    UNION ALL SELECT '006001', 'Errores'
    UNION ALL SELECT '006002', 'Mensajes'
    UNION ALL SELECT '006003', 'RSS'
) t ON t.HIERARCHY = i.MEI_C_HIERARCHY
    SET i.MEI_C_NAME = t.NAME, i.MEI_C_LANGUAGE = 'es';
GO
