-- The demo content (Configurator.CreateDemoContent, after DemoTables.sql): a page "Demonstração" of the root area
-- Home holding the news list, with a news item whose picture democontent.zip brings, named as the news dialog saves
-- one: the file's name, in the item's folder (AppData/CentralNoticias/ITEM_001/, the first item of a new install), and
-- the demo SelbeRa form "Contato", published, with two records. Runs again on a database that holds them.
INSERT INTO WPPAG_PAGE (PAG_C_TITLE, PAG_C_ALIAS, PAG_N_STATUS, PAG_C_READERS, PAG_C_EDITORS, PAG_D_CREATION, PAG_C_CREATOR, PAG_N_PUBLISHED, PAG_N_LOCALONLY, PAG_N_SYSTEMPAGE, PAG_N_ARE_N_ID)
    SELECT 'Demonstração', 'demonstracao', 5, '', '-1', NOW(), 'admin', 1, 0, 0, 1 FROM DUAL
    WHERE NOT EXISTS (SELECT 1 FROM WPPAG_PAGE WHERE PAG_C_ALIAS = 'demonstracao' AND PAG_N_ARE_N_ID = 1);
INSERT INTO WPCTT_CONTENT (CTT_N_MOD_N_ID, CTT_N_PAG_N_ID, CTT_N_PUBLISHED)
    SELECT MIN(m.MOD_N_ID), g.PAG_N_ID, 0 FROM WPPAG_PAGE g JOIN WPMOD_MODULE m ON m.MOD_C_COMPONENT = 'CentralNoticias/NewsList.ascx'
    WHERE g.PAG_C_ALIAS = 'demonstracao' AND g.PAG_N_ARE_N_ID = 1
      AND NOT EXISTS (SELECT 1 FROM WPCTT_CONTENT c WHERE c.CTT_N_PAG_N_ID = g.PAG_N_ID)
    GROUP BY g.PAG_N_ID;
INSERT INTO WPCCF_CONTENT_CONFIG (CCF_N_CTT_N_ID, CCF_N_CNT_N_ID, CCF_C_PAGEAREA, CCF_C_PARENTAREA, CCF_N_ORDER, CCF_C_TITLE, CCF_C_READERS, CCF_C_EDITORS, CCF_C_BORDERCOLOR, CCF_C_BGCOLOR, CCF_N_BYPASSAPPROVAL, CCF_N_SHOWINPRINTMODE, CCF_C_WIDTH, CCF_C_HEIGHT, CCF_C_INDEX)
    SELECT c.CTT_N_ID, (SELECT MIN(CNT_N_ID) FROM WPCNT_CONTAINER WHERE CNT_C_FILENAME = 'titled.ascx'), 'DZMain', '', 1, 'Demonstração', '', '', '', '', 1, 1, '100%', 'auto', ''
    FROM WPPAG_PAGE g JOIN WPCTT_CONTENT c ON c.CTT_N_PAG_N_ID = g.PAG_N_ID
    WHERE g.PAG_C_ALIAS = 'demonstracao' AND g.PAG_N_ARE_N_ID = 1
      AND NOT EXISTS (SELECT 1 FROM WPCCF_CONTENT_CONFIG f WHERE f.CCF_N_CTT_N_ID = c.CTT_N_ID);
INSERT INTO WCEDT_EDITORIA (EDT_C_NOME, EDT_C_READERS, EDT_C_EDITORS)
    SELECT 'Geral', '', '' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM WCEDT_EDITORIA WHERE EDT_C_NOME = 'Geral');
INSERT INTO WCNOT_NOTICIA (NOT_C_TITULO, NOT_C_SUBTITULO, NOT_C_OLHO, NOT_C_FONTE, NOT_C_CONTEUDO, NOT_C_IMGOLHO, NOT_C_IMGBANNER, NOT_D_CRIACAO, NOT_N_CRIADOR, NOT_D_INICIO, NOT_N_DESTAQUE, NOT_N_PAG_N_ID, NOT_C_READERS)
    SELECT 'Bem-vindo ao portal', 'Conteúdo de demonstração', 'O portal está no ar.', 'Setup', '<p>Esta notícia vem com o conteúdo de demonstração.</p>',
           'noticia.png', 'noticia.png', NOW(), 1, NOW(), 1, g.PAG_N_ID, ''
    FROM WPPAG_PAGE g WHERE g.PAG_C_ALIAS = 'demonstracao' AND g.PAG_N_ARE_N_ID = 1
      AND NOT EXISTS (SELECT 1 FROM WCNOT_NOTICIA WHERE NOT_C_TITULO = 'Bem-vindo ao portal');
INSERT IGNORE INTO WCNED_NOTICIA_EDITORIA (NED_N_NOT_N_ID, NED_N_EDT_N_ID)
    SELECT n.NOT_N_ID, e.EDT_N_ID FROM WCNOT_NOTICIA n JOIN WCEDT_EDITORIA e ON e.EDT_C_NOME = 'Geral' WHERE n.NOT_C_TITULO = 'Bem-vindo ao portal';
INSERT INTO FFOR_FORMULARIO (FOR_N_POR_N_CODIGO, FOR_N_ARE_N_CODIGO, FOR_C_TITULO, FOR_C_APELIDO, FOR_B_SYSTEMFORM, FOR_D_PUBLICACAO, FOR_N_USU_PUBLICADOR, FOR_N_USU_EDITOR, FOR_D_EDICAO, FOR_B_USEWORKFLOW)
    SELECT -1, 1, 'Contato', 'contato', 0, NOW(), 1, 1, NOW(), 0 FROM DUAL
    WHERE NOT EXISTS (SELECT 1 FROM FFOR_FORMULARIO WHERE FOR_C_APELIDO = 'contato');
INSERT INTO contato (CodigoUsuario, GUID, Nome, Email, Mensagem)
    SELECT 1, UUID(), 'Maria Silva', 'maria@example.com', 'Gostaria de saber mais sobre o portal.' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM contato);
INSERT INTO contato (CodigoUsuario, GUID, Nome, Email, Mensagem)
    SELECT 1, UUID(), 'João Souza', 'joao@example.com', 'Quando sai a próxima versão?' FROM DUAL WHERE (SELECT COUNT(*) FROM contato) = 1;
GO
