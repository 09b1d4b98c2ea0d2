-- The empty site, as the setup console loads it after the schema (Configurator.CreateEmpty): the schema
-- (MySqlConnector.sql) already holds the site's portal -1, its root area Home and the area's home page; this adds
-- the site's administrator, user and membership 1, whom the pages' republication signs in as (RepublishPagesProvider
-- reads membership 1 and decrypts its password: the membership provider's "ENC" form of admin123), in the role of
-- the site's administrators (SpecialRoles.SuperUser, -1), and the registered users' role (SpecialRoles.Authenticated, -2:
-- every signed-in user, the default access of a process's start), which an access list names as it names the others,
-- and the site's first location, which the users' pages (DrataVia.ValdaRex.UI's UserEdit, Registration) choose a user's from.
-- Runs again on a database that holds them.
INSERT IGNORE INTO WFROL_ROLE (ROL_N_ID, ROL_C_GUID, ROL_C_NAME, ROL_B_ENABLED, ROL_B_SYSTEMROLE, ROL_B_WINROLE, ROL_N_OWNER)
    VALUES (-1, UUID(), 'Administradores', 1, 1, 0, -1), (-2, UUID(), 'Usuários registrados', 1, 1, 0, -1);
INSERT IGNORE INTO WFUSR_USER (USR_N_ID, USR_C_GUID, USR_C_EMAIL, USR_C_FULLNAME, USR_C_LOGIN, USR_N_OWNER, USR_N_LOCATION, USR_B_SYSTEMUSER, USR_B_WINUSER)
    VALUES (1, UUID(), 'admin@localhost', 'Administrador', 'admin', 0, 0, 0, 0);
INSERT IGNORE INTO WFMBR_MEMBERSHIP (MBR_N_USR_N_ID, MBR_C_PASSWORD, MBR_C_PWDQUESTION, MBR_C_PWDANSWER, MBR_B_ISAPPROVED, MBR_B_ISLOCKEDOUT, MBR_D_CREATEDATE, MBR_D_LASTPWDCHANGE, MBR_C_PWDTYPE)
    VALUES (1, '!@7!I7RsBbcfSAkqNrGORZmXwg==', 'NOQUESTIONSET', '', 1, 0, NOW(), NOW(), 'ENC');
INSERT INTO WFRUS_ROLE_USERS (RUS_N_ROL_N_ID, RUS_N_USR_N_ID)
    SELECT -1, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM WFRUS_ROLE_USERS WHERE RUS_N_ROL_N_ID = -1 AND RUS_N_USR_N_ID = 1);
INSERT INTO WFLOC_LOCATION (LOC_C_NAME) SELECT 'Sede' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM WFLOC_LOCATION);
GO
-- The administration's menu (alias admin), readable by the site's administrators (-1): DrataVia.ValdaRex.PortalCore's User.HasAdminAccess
-- reads its readers, and User.CheckAdminItemAccess(path) admits the readers of its item whose URL is the page's path,
-- one item for each administration page that the code checks, under a heading for each part of the Studio (each
-- level of the hierarchy three characters); the admin master's navigation lists it. The names are the pages' titles,
-- their keys the glossary's keys that the pages' code titles them with, where it has one.
INSERT INTO WFMEN_MENU (MEN_C_ALIAS, MEN_C_EDITORS, MEN_C_READERS, MEN_C_LANGUAGES, MEN_N_SYSTEMMENU, MEN_N_OWNER)
    SELECT 'admin', '-1', '-1', 'pt', 1, -1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM WFMEN_MENU WHERE MEN_C_ALIAS = 'admin');
CREATE TEMPORARY TABLE SETUP_ADMIN_ITEMS (HIERARCHY VARCHAR(45), NAME VARCHAR(100), NAMEKEY VARCHAR(50), URL VARCHAR(1000));
INSERT INTO SETUP_ADMIN_ITEMS (HIERARCHY, NAME, NAMEKEY, URL) VALUES
    ('001', 'Cadastros', 'register', NULL),
    ('001001', 'Usuários', 'users', '/WFAdmin/Registration/Users.aspx'),
    ('001002', 'Grupos', 'groups', '/WFAdmin/Registration/Roles.aspx'),
    ('001003', 'Perfis', 'profiles', '/WFAdmin/Registration/RoleGroups.aspx'),
    ('001004', 'Localidades', 'locations', '/WFAdmin/Registration/Locations.aspx'),
    ('001005', 'Subportais', 'subportals', '/WFAdmin/Registration/SubPortals.aspx'),
    ('001006', 'Áreas', 'areas', '/WFAdmin/Registration/Areas.aspx'),
    ('002', 'Portal', 'portal', NULL),
    ('002001', 'Páginas', 'pages', '/WFAdmin/Pages/Pages.aspx'),
    ('002002', 'Cabeçalho e rodapé', 'headerfooter', '/WFAdmin/Pages/HeaderFooter.aspx'),
    ('002003', 'Tema', 'theme', '/WFAdmin/Pages/ThemeSettings.aspx'),
    ('002004', 'Menus', 'menus', '/WFAdmin/Menus/Menus.aspx'),
    ('002005', 'Configurações', 'configpage', '/WFAdmin/Management/Configuration.aspx'),
    ('003', 'Módulos', '', NULL),
    ('003001', 'Editorias', 'editoria', '/WFAdmin/Modules/CentralNoticias/Editoria.aspx'),
    ('003002', 'Notícias', 'noticia', '/WFAdmin/Modules/CentralNoticias/Noticia.aspx'),
    ('003003', 'Enquetes', 'polls', '/WFAdmin/Modules/Poll/Poll.aspx'),
    ('003004', 'Galerias', 'galleries', '/WFAdmin/Modules/Gallery/Galleries.aspx'),
    ('004', 'Workflow', '', NULL),
    ('004001', 'Processos', 'procs', '/WFAdmin/WFWorkflow/Processos.aspx'),
    ('004002', 'Processo padrão', 'defaultprocess', '/WFAdmin/WFWorkflow/ProcessoPadrao.aspx'),
    ('004003', 'Níveis de SLA', '', '/WFAdmin/WFWorkflow/EtapaSla.aspx'),
    ('004004', 'Prioridades', '', '/WFAdmin/WFWorkflow/Prioridades.aspx'),
    ('004005', 'Feriados', 'holidays', '/WFAdmin/WFWorkflow/Feriados.aspx'),
    ('004006', 'Marcadores', 'markersupdate', '/WFAdmin/WFWorkflow/Markers.aspx'),
    ('004007', 'Janelas', 'popupcfg', '/WFAdmin/WFWorkflow/PopupPresets.aspx'),
    ('005', 'Formulários', '', NULL),
    ('005001', 'Formulários', 'webforms', '/WFAdmin/LorvavexForms/Formularios.aspx'),
    ('005002', 'Formulários (SelbeRa)', 'webforms', '/WFAdmin/SelbeRa/Formularios.aspx'),
    ('005003', 'Formulários móveis', 'forms', '/WFAdmin/Alvitix/AlvitixMobile.aspx'),
    ('006', 'Relatórios', '', NULL),
    ('006001', 'Erros', 'errors', '/WFAdmin/Reports/Logs.aspx'),
    ('006002', 'Mensagens', 'messages', '/WFAdmin/Reports/Messages.aspx'),
    ('006003', 'RSS', 'rsslist', '/WFAdmin/Reports/RSSFeeds.aspx');
INSERT INTO WFMEI_MENUITEM (MEI_C_READERS, MEI_C_NAME, MEI_C_URL, MEI_C_TARGET, MEI_C_HIERARCHY, MEI_N_LOCALONLY, MEI_N_SYSTEMMENU, MEI_C_LANGUAGE, MEI_C_NAMEKEY, MEI_N_MEN_N_ID)
    SELECT '-1', i.NAME, i.URL, '', i.HIERARCHY, 0, 1, 'pt', i.NAMEKEY, m.MEN_N_ID FROM SETUP_ADMIN_ITEMS i
    JOIN WFMEN_MENU m ON m.MEN_C_ALIAS = 'admin'
    WHERE NOT EXISTS (SELECT 1 FROM WFMEI_MENUITEM e WHERE e.MEI_N_MEN_N_ID = m.MEN_N_ID AND e.MEI_C_HIERARCHY = i.HIERARCHY);
DROP TEMPORARY TABLE SETUP_ADMIN_ITEMS;
GO
