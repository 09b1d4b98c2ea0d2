-- The texts that the setup's scripts (emptycontent.sql, basiccontent.sql, DemoData.sql, the containers) keep in the
-- database in one language, in the language that the setup console switches to (Configurator.ChangeLanguage runs language-<xx>.sql).
UPDATE WFROL_ROLE SET ROL_C_NAME = 'Administradores' WHERE ROL_N_ID = -1;
UPDATE WFROL_ROLE SET ROL_C_NAME = 'Usuários registrados' WHERE ROL_N_ID = -2;
UPDATE WPCNT_CONTAINER SET CNT_C_TITLE = 'Simples' WHERE CNT_C_FILENAME = 'plain.ascx';
UPDATE WPCNT_CONTAINER SET CNT_C_TITLE = 'Com título' WHERE CNT_C_FILENAME = 'titled.ascx';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Notícias', f.CCF_C_TITLE = 'Notícias' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'noticias';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Eventos', f.CCF_C_TITLE = 'Eventos' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'eventos';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Enquete', f.CCF_C_TITLE = 'Enquete' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'enquete';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Galeria', f.CCF_C_TITLE = 'Galeria' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'galeria';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Classificados', f.CCF_C_TITLE = 'Classificados' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'classificados';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Arquivos', f.CCF_C_TITLE = 'Arquivos' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'arquivos';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Aniversariantes', f.CCF_C_TITLE = 'Aniversariantes' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'aniversariantes';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Lista telefônica', f.CCF_C_TITLE = 'Lista telefônica' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'listatelefonica';
UPDATE WPPAG_PAGE g LEFT JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID LEFT JOIN WPCCF_CONTENT_CONFIG f ON f.CCF_N_CTT_N_ID = c.CTT_N_ID
    SET g.PAG_C_TITLE = 'Demonstração', f.CCF_C_TITLE = 'Demonstração' WHERE g.PAG_N_ARE_N_ID = 1 AND g.PAG_C_ALIAS = 'demonstracao';
GO
-- The administration's menu (emptycontent.sql): its items' names, in the menu's language.
UPDATE WFMEN_MENU SET MEN_C_LANGUAGES = 'pt' WHERE MEN_C_ALIAS = 'admin';
UPDATE WFMEI_MENUITEM i JOIN WFMEN_MENU m ON m.MEN_N_ID = i.MEI_N_MEN_N_ID AND m.MEN_C_ALIAS = 'admin' JOIN (
    SELECT '001' AS HIERARCHY, 'Cadastros' AS NAME
    UNION ALL SELECT '001001', 'Usuários'
    UNION ALL SELECT '001002', 'Grupos'
    UNION ALL SELECT '001003', 'Perfis'
    UNION ALL SELECT '001004', 'Localidades'
    UNION ALL SELECT '001005', 'Subportais'
    UNION ALL SELECT '001006', 'Áreas'
    UNION ALL SELECT '002', 'Portal'
    UNION ALL SELECT '002001', 'Páginas'
    UNION ALL SELECT '002002', 'Cabeçalho e rodapé'
    UNION ALL SELECT '002003', 'Tema'
    UNION ALL SELECT '002004', 'Menus'
    UNION ALL SELECT '002005', 'Configurações'
    UNION ALL SELECT '003', 'Módulos'
    UNION ALL SELECT '003001', 'Editorias'
    UNION ALL SELECT '003002', 'Notícias'
    UNION ALL SELECT '003003', 'Enquetes'
    UNION ALL SELECT '003004', 'Galerias'
    UNION ALL SELECT '004', 'Workflow'
    UNION ALL SELECT '004001', 'Processos'
    UNION ALL SELECT '004002', 'Processo padrão'
    UNION ALL SELECT '004003', 'Níveis de SLA'
    UNION ALL SELECT '004004', 'Prioridades'
    UNION ALL SELECT '004005', 'Feriados'
    UNION ALL SELECT '004006', 'Marcadores'
    UNION ALL SELECT '004007', 'Janelas'
    UNION ALL SELECT '005', 'Formulários'
    UNION ALL SELECT '005001', 'Formulários'
    UNION ALL SELECT '005002', 'Formulários (SelbeRa)'
    UNION ALL SELECT '005003', 'Formulários móveis'
    UNION ALL SELECT '006', 'Relatórios'
    UNION ALL SELECT '006001', 'Erros'
    UNION ALL SELECT '006002', 'Mensagens'
    UNION ALL SELECT '006003', 'RSS'
) t ON t.HIERARCHY = i.MEI_C_HIERARCHY
    SET i.MEI_C_NAME = t.NAME, i.MEI_C_LANGUAGE = 'pt';
GO
