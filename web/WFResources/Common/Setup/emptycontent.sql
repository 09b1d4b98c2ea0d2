-- The empty site, as the setup console loads it after the schema (Configurator.CreateEmpty): the schema
-- (MySqlConnector.sql) already holds the site's portal -1, its root area Home and the area's home page; this adds
-- the site's administrator, user and membership 1, whom the pages' republication signs in as (RepublishPagesProvider
-- reads membership 1 and decrypts its password: the membership provider's "ENC" form of admin123), in the role of
-- the site's administrators (SpecialRoles.SuperUser, -1). Runs again on a database that holds them.
INSERT IGNORE INTO WFROL_ROLE (ROL_N_ID, ROL_C_GUID, ROL_C_NAME, ROL_B_ENABLED, ROL_B_SYSTEMROLE, ROL_B_WINROLE, ROL_N_OWNER)
    VALUES (-1, UUID(), 'Administradores', 1, 1, 0, -1);
INSERT IGNORE INTO WFUSR_USER (USR_N_ID, USR_C_GUID, USR_C_EMAIL, USR_C_FULLNAME, USR_C_LOGIN, USR_N_OWNER, USR_N_LOCATION, USR_B_SYSTEMUSER, USR_B_WINUSER)
    VALUES (1, UUID(), 'admin@localhost', 'Administrador', 'admin', 0, 0, 0, 0);
INSERT IGNORE INTO WFMBR_MEMBERSHIP (MBR_N_USR_N_ID, MBR_C_PASSWORD, MBR_C_PWDQUESTION, MBR_C_PWDANSWER, MBR_B_ISAPPROVED, MBR_B_ISLOCKEDOUT, MBR_D_CREATEDATE, MBR_D_LASTPWDCHANGE, MBR_C_PWDTYPE)
    VALUES (1, '!@7!I7RsBbcfSAkqNrGORZmXwg==', 'NOQUESTIONSET', '', 1, 0, NOW(), NOW(), 'ENC');
INSERT INTO WFRUS_ROLE_USERS (RUS_N_ROL_N_ID, RUS_N_USR_N_ID)
    SELECT -1, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM WFRUS_ROLE_USERS WHERE RUS_N_ROL_N_ID = -1 AND RUS_N_USR_N_ID = 1);
GO
