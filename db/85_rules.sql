-- Rules engine (046): rule repositories (ZWRRP_RULE_REPOSITORY: parameters and rules kept as JSON)
-- and policy repositories (ZWPRP_POLICY_REPOSITORY: policies with their scenarios and conditions
-- kept as JSON, over one rule repository), as their DMP attributes map them (connection alias
-- "WFWorkflow"). Each version of a repository is one row; the versions of one repository share
-- the family identifier. A generated key is an AUTO_INCREMENT column; a Boolean is TINYINT(1); a
-- string without size is LONGTEXT.
USE dratavia;

CREATE TABLE IF NOT EXISTS ZWRRP_RULE_REPOSITORY (
    RRP_N_ID               INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    RRP_C_IDENTIFIER       VARCHAR(50) NULL,
    RRP_C_FAMILYIDENTIFIER VARCHAR(50) NULL,
    RRP_C_NAME             VARCHAR(255) NULL,
    RRP_D_PUBLISHDATE      DATETIME NULL,
    RRP_N_PUBLISHER        INT NOT NULL DEFAULT 0,
    RRP_N_VERSION          INT NOT NULL DEFAULT 0,
    RRP_N_AREAID           INT NOT NULL DEFAULT 0,
    RRP_C_PARAMETERS       LONGTEXT NULL,
    RRP_C_RULES            LONGTEXT NULL,
    KEY IX_RRP_FAMILY (RRP_C_FAMILYIDENTIFIER),
    KEY IX_RRP_IDENTIFIER (RRP_C_IDENTIFIER)
) ENGINE=InnoDB;

CREATE TABLE IF NOT EXISTS ZWPRP_POLICY_REPOSITORY (
    PRP_N_ID               INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PRP_C_IDENTIFIER       VARCHAR(50) NULL,
    PRP_C_FAMILYIDENTIFIER VARCHAR(50) NULL,
    PRP_C_NAME             VARCHAR(255) NULL,
    PRP_RRP_N_ID           INT NOT NULL DEFAULT 0,
    PRP_N_TYPE             INT NOT NULL DEFAULT 0,
    PRP_B_SHOWINFRESULT    TINYINT(1) NOT NULL DEFAULT 0,
    PRP_D_PUBLISHDATE      DATETIME NULL,
    PRP_N_PUBLISHER        INT NOT NULL DEFAULT 0,
    PRP_N_VERSION          INT NOT NULL DEFAULT 0,
    PRP_N_AREAID           INT NOT NULL DEFAULT 0,
    PRP_C_POLICIES         LONGTEXT NULL,
    KEY IX_PRP_FAMILY (PRP_C_FAMILYIDENTIFIER),
    KEY IX_PRP_IDENTIFIER (PRP_C_IDENTIFIER),
    KEY IX_PRP_RRP (PRP_RRP_N_ID)
) ENGINE=InnoDB;
