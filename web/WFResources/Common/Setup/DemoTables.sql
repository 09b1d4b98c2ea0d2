-- The demo content's own tables (Configurator.CreateDemoContent runs this before DemoData.sql): the records of the
-- demo SelbeRa form "contato", in the table that SelbeRa names by the form's alias, with the key, user and GUID
-- columns its table script gives every form (CodigoAutomatico, CodigoUsuario, GUID, ParentGUID).
CREATE TABLE IF NOT EXISTS contato (
    CodigoAutomatico INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CodigoUsuario    INT NOT NULL DEFAULT 0,
    GUID             VARCHAR(36) NULL,
    ParentGUID       VARCHAR(36) NULL,
    Nome             VARCHAR(100) NULL,
    Email            VARCHAR(100) NULL,
    Mensagem         TEXT NULL
) ENGINE=InnoDB;
GO
