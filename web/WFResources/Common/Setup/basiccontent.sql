-- The basic site, as the setup console loads it after the empty one (Configurator.CreateBasic): a page of the root
-- area Home for each base module, holding the module (its content in the template's main zone, DZMain, in the
-- container with a title). The modules and containers stand registered by then (CreateEmpty, InstallContainers).
-- Runs again on a database that holds them.
CREATE TEMPORARY TABLE SETUP_BASIC_PAGES (TITLE VARCHAR(255), ALIAS VARCHAR(255), COMPONENT VARCHAR(500));
INSERT INTO SETUP_BASIC_PAGES (TITLE, ALIAS, COMPONENT) VALUES
    ('Notícias', 'noticias', 'CentralNoticias/NewsList.ascx'),
    ('Eventos', 'eventos', 'Events/List.ascx'),
    ('Enquete', 'enquete', 'Poll/Poll.ascx'),
    ('Galeria', 'galeria', 'Gallery/SlideShow.ascx'),
    ('Classificados', 'classificados', 'Classifieds/Classifieds.ascx'),
    ('Arquivos', 'arquivos', 'Files/FilesTiles.ascx'),
    ('Aniversariantes', 'aniversariantes', 'Birthdates/Aniversariantes.ascx'),
    ('Lista telefônica', 'listatelefonica', 'UserBook/UserBook.ascx');
INSERT INTO WPPAG_PAGE (PAG_C_TITLE, PAG_C_ALIAS, PAG_N_STATUS, PAG_C_READERS, PAG_C_EDITORS, PAG_D_CREATION, PAG_C_CREATOR, PAG_N_PUBLISHED, PAG_N_LOCALONLY, PAG_N_SYSTEMPAGE, PAG_N_ARE_N_ID)
    SELECT p.TITLE, p.ALIAS, 5, '', '-1', NOW(), 'admin', 1, 0, 0, 1 FROM SETUP_BASIC_PAGES p
    WHERE NOT EXISTS (SELECT 1 FROM WPPAG_PAGE g WHERE g.PAG_C_ALIAS = p.ALIAS AND g.PAG_N_ARE_N_ID = 1);
INSERT INTO WPCTT_CONTENT (CTT_N_MOD_N_ID, CTT_N_PAG_N_ID, CTT_N_PUBLISHED)
    SELECT MIN(m.MOD_N_ID), g.PAG_N_ID, 0 FROM SETUP_BASIC_PAGES p
    JOIN WPPAG_PAGE g ON g.PAG_C_ALIAS = p.ALIAS AND g.PAG_N_ARE_N_ID = 1
    JOIN WPMOD_MODULE m ON m.MOD_C_COMPONENT = p.COMPONENT
    WHERE NOT EXISTS (SELECT 1 FROM WPCTT_CONTENT c WHERE c.CTT_N_PAG_N_ID = g.PAG_N_ID)
    GROUP BY g.PAG_N_ID;
INSERT INTO WPCCF_CONTENT_CONFIG (CCF_N_CTT_N_ID, CCF_N_CNT_N_ID, CCF_C_PAGEAREA, CCF_C_PARENTAREA, CCF_N_ORDER, CCF_C_TITLE, CCF_C_READERS, CCF_C_EDITORS, CCF_C_BORDERCOLOR, CCF_C_BGCOLOR, CCF_N_BYPASSAPPROVAL, CCF_N_SHOWINPRINTMODE, CCF_C_WIDTH, CCF_C_HEIGHT, CCF_C_INDEX)
    SELECT c.CTT_N_ID, (SELECT MIN(CNT_N_ID) FROM WPCNT_CONTAINER WHERE CNT_C_FILENAME = 'titled.ascx'), 'DZMain', '', 1, p.TITLE, '', '', '', '', 1, 1, '100%', 'auto', ''
    FROM SETUP_BASIC_PAGES p
    JOIN WPPAG_PAGE g ON g.PAG_C_ALIAS = p.ALIAS AND g.PAG_N_ARE_N_ID = 1
    JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID
    WHERE NOT EXISTS (SELECT 1 FROM WPCCF_CONTENT_CONFIG f WHERE f.CCF_N_CTT_N_ID = c.CTT_N_ID);
DROP TEMPORARY TABLE SETUP_BASIC_PAGES;
GO
