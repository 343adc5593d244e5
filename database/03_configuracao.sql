-- Settings and parameters, companies and their services, postal codes, options, logs, holidays,
-- payment methods, the e-mail queue, carrier accounts and the carriers' routing imports.

-- Settings: one value a key. The application parameters are kept here too, each under its own key.
CREATE TABLE Configuracoes (
    Propriedade VARCHAR(100) NOT NULL PRIMARY KEY,
    Valor TEXT NULL
);

-- Carriers, and the services each one offers.
CREATE TABLE Empresas (
    Empresa VARCHAR(10) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Ativo BOOLEAN NOT NULL DEFAULT 1
);

CREATE TABLE Empresa_Servicos (
    Empresa VARCHAR(10) NOT NULL,
    Servico VARCHAR(20) NOT NULL,
    Nome VARCHAR(100) NULL,
    PRIMARY KEY (Empresa, Servico)
);

-- Postal codes with their localities; a postcode may have several.
CREATE TABLE Codigos_Postais (
    Pais VARCHAR(3) NOT NULL,
    Codigo_Postal VARCHAR(10) NOT NULL,
    Localidade VARCHAR(100) NOT NULL,
    PRIMARY KEY (Pais, Codigo_Postal, Localidade)
);

-- The postcodes the own network serves: the branch and the route. Route ES goes to Spain; a
-- postcode without a branch is served by the head office.
CREATE TABLE CodigosPostaisInternos (
    CodigoPostal VARCHAR(10) NOT NULL PRIMARY KEY,
    Localidade VARCHAR(100) NULL,
    Filial VARCHAR(10) NULL,
    Rota VARCHAR(20) NULL
);

CREATE TABLE Opcoes (
    Opcao VARCHAR(50) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(200) NULL
);

-- What each operator did, and when.
CREATE TABLE OperadorLogs (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Operador VARCHAR(50) NOT NULL,
    Data DATETIME NOT NULL,
    Descricao TEXT NULL
);

CREATE TABLE Feriados (
    Data DATETIME NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE MetodosPagamento (
    Metodo VARCHAR(50) NOT NULL PRIMARY KEY
);

-- The outgoing mail queue: a mailer outside this library sends the messages and marks them sent.
CREATE TABLE Emails (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Para VARCHAR(500) NULL,
    Assunto VARCHAR(500) NULL,
    Corpo TEXT NULL,
    Data DATETIME NOT NULL,
    Enviado BOOLEAN NOT NULL DEFAULT 0
);

-- Carrier accounts.
CREATE TABLE ContasEnvialia (
    Conta VARCHAR(20) NOT NULL PRIMARY KEY,
    Agencia VARCHAR(20) NULL,
    Nome VARCHAR(100) NULL
);

CREATE TABLE ContasGoExpress (
    Conta VARCHAR(20) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL
);

-- Tracking events imported from Transporta, one per object, time and scan.
CREATE TABLE TransportaObjectTracking (
    ObjectIdentifier VARCHAR(20) NOT NULL,
    EventOn DATETIME NOT NULL,
    ScanCode VARCHAR(20) NOT NULL DEFAULT '',
    BookingNumber VARCHAR(30) NULL,
    Observations TEXT NULL,
    PODLink VARCHAR(500) NULL,
    DNLink VARCHAR(500) NULL,
    RowVersion VARCHAR(50) NULL,
    IsDeleted BOOLEAN NOT NULL DEFAULT 0,
    PRIMARY KEY (ObjectIdentifier, EventOn, ScanCode)
);

-- Transporta's routing table. The pickup times are kept as DATETIME on 1900-01-01, as SQL Server
-- turns a time into a datetime. A deleted row stays, marked, so that the changes hand it out.
CREATE TABLE TransportaRouting (
    Pais VARCHAR(3) NOT NULL,
    CodigoPostal VARCHAR(10) NOT NULL,
    Servico VARCHAR(20) NOT NULL,
    Localizacao VARCHAR(100) NULL,
    DeliveryOfficeCode VARCHAR(20) NULL,
    RouteCode VARCHAR(20) NULL,
    PickupCutOff DATETIME NULL,
    PickupWindowsStart DATETIME NULL,
    PickupWindowsEnd DATETIME NULL,
    RowVersion VARCHAR(50) NULL,
    IsDeleted BOOLEAN NOT NULL DEFAULT 0,
    DataAtualizacao DATETIME NOT NULL,
    PRIMARY KEY (Pais, CodigoPostal, Servico)
);

-- Envialia's agencies and the postcodes each serves, with the time of their last change.
CREATE TABLE EnvialiaAgencias (
    Agencia VARCHAR(20) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    DataAtualizacao DATETIME NOT NULL
);

CREATE TABLE EnvialiaCodigosPostaisAgencias (
    CodigoPostal VARCHAR(10) NOT NULL PRIMARY KEY,
    Agencia VARCHAR(20) NULL,
    DataAtualizacao DATETIME NOT NULL
);

-- GoExpress proofs of delivery waiting to be handled.
CREATE TABLE GoExpressPODs (
    ID CHAR(36) NOT NULL PRIMARY KEY,
    CartaPorte VARCHAR(20) NULL,
    PODLink VARCHAR(500) NULL
);

DELIMITER //

-- The text of an XML element as ExtractValue gives it, with the XML escapes undone.
CREATE FUNCTION TextoXML(t TEXT) RETURNS TEXT DETERMINISTIC
    RETURN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(t, '&lt;', '<'), '&gt;', '>'), '&quot;', '"'), '&apos;', "'"), '&amp;', '&') //

CREATE PROCEDURE Inserir_Configuracao(Propriedade VARCHAR(100), Valor TEXT)
BEGIN
    INSERT INTO Configuracoes (Propriedade, Valor) VALUES (Propriedade, Valor);
END //

CREATE PROCEDURE Alterar_Configuracao(Propriedade VARCHAR(100), Valor TEXT)
BEGIN
    UPDATE Configuracoes c SET c.Valor = Valor WHERE c.Propriedade = Propriedade;
END //

CREATE PROCEDURE Eliminar_Configuracao(Propriedade VARCHAR(100))
BEGIN
    DELETE FROM Configuracoes WHERE Configuracoes.Propriedade = Propriedade;
END //

-- One setting; with no key, all of them.
CREATE PROCEDURE ver_Configuracao(Propriedade VARCHAR(100))
BEGIN
    SELECT c.Propriedade, c.Valor FROM Configuracoes c
    WHERE Propriedade IS NULL OR c.Propriedade = Propriedade
    ORDER BY c.Propriedade;
END //

-- Every setting as key and text, read by position; a setting with no value comes as ''.
CREATE PROCEDURE ver_Configuracoes()
BEGIN
    SELECT c.Propriedade, IFNULL(c.Valor, '') AS Valor FROM Configuracoes c;
END //

CREATE PROCEDURE Inserir_Empresa(Empresa VARCHAR(10), Nome VARCHAR(100))
BEGIN
    INSERT INTO Empresas (Empresa, Nome) VALUES (Empresa, Nome);
END //

CREATE PROCEDURE Alterar_Empresa(Empresa VARCHAR(10), Nome VARCHAR(100))
BEGIN
    UPDATE Empresas e SET e.Nome = Nome WHERE e.Empresa = Empresa;
END //

CREATE PROCEDURE Eliminar_Empresa(Empresa VARCHAR(10))
BEGIN
    DELETE FROM Empresa_Servicos WHERE Empresa_Servicos.Empresa = Empresa;
    DELETE FROM Empresas WHERE Empresas.Empresa = Empresa;
END //

CREATE PROCEDURE ver_Empresas()
BEGIN
    SELECT e.Empresa, e.Nome, e.Ativo FROM Empresas e ORDER BY e.Nome;
END //

CREATE PROCEDURE ver_Empresas_Ativas()
BEGIN
    SELECT e.Empresa, e.Nome, e.Ativo FROM Empresas e WHERE e.Ativo = 1 ORDER BY e.Nome;
END //

-- The active companies with services to follow.
CREATE PROCEDURE ver_Empresas_Seguimento()
BEGIN
    SELECT e.Empresa, e.Nome, e.Ativo FROM Empresas e
    WHERE e.Ativo = 1 AND EXISTS (SELECT 1 FROM Empresa_Servicos s WHERE s.Empresa = e.Empresa)
    ORDER BY e.Nome;
END //

CREATE PROCEDURE ver_Empresa(Empresa VARCHAR(10))
BEGIN
    SELECT e.Empresa, e.Nome, e.Ativo FROM Empresas e WHERE e.Empresa = Empresa;
END //

-- The services of a company to follow, code then name; with no company, those of every active one.
CREATE PROCEDURE ver_Empresa_Servicos_Seguimento(Empresa VARCHAR(10))
BEGIN
    SELECT s.Servico, s.Nome FROM Empresa_Servicos s JOIN Empresas e ON e.Empresa = s.Empresa
    WHERE e.Ativo = 1 AND (Empresa IS NULL OR s.Empresa = Empresa)
    ORDER BY s.Nome;
END //

CREATE PROCEDURE Inserir_Empresa_Servico(Empresa VARCHAR(10), Servico VARCHAR(20), Nome VARCHAR(100))
BEGIN
    INSERT INTO Empresa_Servicos (Empresa, Servico, Nome) VALUES (Empresa, Servico, Nome);
END //

CREATE PROCEDURE Alterar_Empresa_Servico(Empresa VARCHAR(10), Servico VARCHAR(20), Nome VARCHAR(100))
BEGIN
    UPDATE Empresa_Servicos s SET s.Nome = Nome WHERE s.Empresa = Empresa AND s.Servico = Servico;
END //

CREATE PROCEDURE Eliminar_Empresa_Servico(Empresa VARCHAR(10), Servico VARCHAR(20))
BEGIN
    DELETE FROM Empresa_Servicos WHERE Empresa_Servicos.Empresa = Empresa AND Empresa_Servicos.Servico = Servico;
END //

CREATE PROCEDURE ver_Empresa_Servicos(Empresa VARCHAR(10))
BEGIN
    SELECT s.Empresa, s.Servico, s.Nome FROM Empresa_Servicos s
    WHERE Empresa IS NULL OR s.Empresa = Empresa
    ORDER BY s.Empresa, s.Servico;
END //

CREATE PROCEDURE ver_Empresa_Servico(Empresa VARCHAR(10), Servico VARCHAR(20))
BEGIN
    SELECT s.Empresa, s.Servico, s.Nome FROM Empresa_Servicos s WHERE s.Empresa = Empresa AND s.Servico = Servico;
END //

CREATE PROCEDURE Inserir_Codigo_Postal(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Localidade VARCHAR(100))
BEGIN
    INSERT INTO Codigos_Postais (Pais, Codigo_Postal, Localidade) VALUES (Pais, Codigo_Postal, Localidade);
END //

-- The locality of a postcode.
CREATE PROCEDURE Alterar_Codigo_Postal(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Localidade VARCHAR(100))
BEGIN
    UPDATE Codigos_Postais c SET c.Localidade = Localidade WHERE c.Pais = Pais AND c.Codigo_Postal = Codigo_Postal;
END //

CREATE PROCEDURE Eliminar_Codigo_Postal(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Localidade VARCHAR(100))
BEGIN
    DELETE FROM Codigos_Postais
    WHERE Codigos_Postais.Pais = Pais AND Codigos_Postais.Codigo_Postal = Codigo_Postal AND Codigos_Postais.Localidade = Localidade;
END //

CREATE PROCEDURE ver_Codigos_Postais()
BEGIN
    SELECT c.Pais, c.Codigo_Postal, c.Localidade FROM Codigos_Postais c ORDER BY c.Pais, c.Codigo_Postal, c.Localidade;
END //

-- One postcode; with no locality, its first.
CREATE PROCEDURE ver_Codigo_Postal(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Localidade VARCHAR(100))
BEGIN
    SELECT c.Pais, c.Codigo_Postal, c.Localidade FROM Codigos_Postais c
    WHERE c.Pais = Pais AND c.Codigo_Postal = Codigo_Postal AND (Localidade IS NULL OR c.Localidade = Localidade)
    ORDER BY c.Localidade;
END //

-- The postcodes that start with the given text, in the country given (any with none).
CREATE PROCEDURE Pesquisa_codigos_postais(Pais VARCHAR(3), Codigo_Postal VARCHAR(10))
BEGIN
    SELECT c.Pais, c.Codigo_Postal, c.Localidade FROM Codigos_Postais c
    WHERE (Pais IS NULL OR c.Pais = Pais) AND c.Codigo_Postal LIKE CONCAT(IFNULL(Codigo_Postal, ''), '%')
    ORDER BY c.Pais, c.Codigo_Postal, c.Localidade;
END //

CREATE PROCEDURE getPaisCodigoPostalLocalidades(Pais VARCHAR(3), Codigo_Postal VARCHAR(10))
BEGIN
    SELECT c.Localidade FROM Codigos_Postais c WHERE c.Pais = Pais AND c.Codigo_Postal = Codigo_Postal ORDER BY c.Localidade;
END //

-- Replaces the internal postcodes with the list, XML of List(Of CodigoPostalInterno).
CREATE PROCEDURE gravarCodigosPostaisInternos(CodigosPostaisInternos LONGTEXT)
BEGIN
    DECLARE n INT DEFAULT ExtractValue(CodigosPostaisInternos, 'count(/ArrayOfCodigoPostalInterno/CodigoPostalInterno)');
    DECLARE i INT DEFAULT 1;
    DELETE FROM CodigosPostaisInternos;
    WHILE i <= n DO
        INSERT INTO CodigosPostaisInternos (CodigoPostal, Localidade, Filial, Rota)
        VALUES (ExtractValue(CodigosPostaisInternos, '/ArrayOfCodigoPostalInterno/CodigoPostalInterno[$i]/CodigoPostal'),
                TextoXML(NULLIF(ExtractValue(CodigosPostaisInternos, '/ArrayOfCodigoPostalInterno/CodigoPostalInterno[$i]/Localidade'), '')),
                NULLIF(ExtractValue(CodigosPostaisInternos, '/ArrayOfCodigoPostalInterno/CodigoPostalInterno[$i]/Filial'), ''),
                NULLIF(ExtractValue(CodigosPostaisInternos, '/ArrayOfCodigoPostalInterno/CodigoPostalInterno[$i]/Rota'), ''));
        SET i = i + 1;
    END WHILE;
END //

-- Those served by a branch.
CREATE PROCEDURE getCodigosPostaisInternos()
BEGIN
    SELECT c.CodigoPostal, c.Localidade, c.Filial, c.Rota FROM CodigosPostaisInternos c
    WHERE IFNULL(c.Filial, '') <> '' ORDER BY c.CodigoPostal;
END //

CREATE PROCEDURE getCodigosPostaisInternosSemRotaES()
BEGIN
    SELECT c.CodigoPostal, c.Localidade, c.Filial, c.Rota FROM CodigosPostaisInternos c
    WHERE IFNULL(c.Rota, '') <> 'ES' ORDER BY c.CodigoPostal;
END //

CREATE PROCEDURE getCodigosPostaisInternosES()
BEGIN
    SELECT c.CodigoPostal, c.Localidade, c.Filial, c.Rota FROM CodigosPostaisInternos c
    WHERE c.Rota = 'ES' ORDER BY c.CodigoPostal;
END //

-- Those with no branch, which the head office serves.
CREATE PROCEDURE getCodigosPostaisGeralSede()
BEGIN
    SELECT c.CodigoPostal, c.Localidade, c.Filial, c.Rota FROM CodigosPostaisInternos c
    WHERE IFNULL(c.Filial, '') = '' ORDER BY c.CodigoPostal;
END //

CREATE PROCEDURE getCodigosPostaisInternosTodos()
BEGIN
    SELECT c.CodigoPostal, c.Localidade, c.Filial, c.Rota FROM CodigosPostaisInternos c ORDER BY c.CodigoPostal;
END //

CREATE PROCEDURE getOpcoes()
BEGIN
    SELECT o.Opcao, o.Descricao FROM Opcoes o ORDER BY o.Opcao;
END //

-- An operator's log from the first day to the last, both whole; with no operator, everyone's.
CREATE PROCEDURE getOperadorLogs(Operador VARCHAR(50), DataInicio DATETIME, DataFim DATETIME)
BEGIN
    SELECT l.Operador, l.Data, l.Descricao FROM OperadorLogs l
    WHERE (Operador IS NULL OR l.Operador = Operador)
      AND l.Data >= DATE(DataInicio) AND l.Data < DATE(DataFim) + INTERVAL 1 DAY
    ORDER BY l.Data;
END //

CREATE PROCEDURE getFeriados()
BEGIN
    SELECT f.Data, f.Descricao FROM Feriados f ORDER BY f.Data;
END //

CREATE PROCEDURE getMetodosPagamento()
BEGIN
    SELECT m.Metodo FROM MetodosPagamento m ORDER BY m.Metodo;
END //

-- Queues the message, XML of Email.
CREATE PROCEDURE RegistarEnvioEmail(umEmail TEXT)
BEGIN
    INSERT INTO Emails (Para, Assunto, Corpo, Data)
    VALUES (TextoXML(ExtractValue(umEmail, '/Email/Para')), TextoXML(ExtractValue(umEmail, '/Email/Assunto')), TextoXML(ExtractValue(umEmail, '/Email/Corpo')), NOW());
END //

CREATE PROCEDURE getContasEnvialia()
BEGIN
    SELECT c.Agencia, c.Conta, c.Nome FROM ContasEnvialia c ORDER BY c.Conta;
END //

CREATE PROCEDURE getContaGoExpress(Conta VARCHAR(20))
BEGIN
    SELECT c.Conta, c.Nome FROM ContasGoExpress c WHERE c.Conta = Conta;
END //

CREATE PROCEDURE getContasGoExpress()
BEGIN
    SELECT c.Conta, c.Nome FROM ContasGoExpress c ORDER BY c.Conta;
END //

-- Saves the events, the JSON that the SqlClient stand-in makes of the rows: a row already there by
-- object, time and scan is replaced.
CREATE PROCEDURE InserirTransportaObjectTracking(Linhas LONGTEXT)
BEGIN
    REPLACE INTO TransportaObjectTracking (ObjectIdentifier, EventOn, ScanCode, BookingNumber, Observations, PODLink, DNLink, RowVersion, IsDeleted)
    SELECT l.ObjectIdentifier, CAST(LEFT(l.EventOn, 19) AS DATETIME), IFNULL(l.ScanCode, ''), NULLIF(l.BookingNumber, ''),
           NULLIF(l.Observations, ''), NULLIF(l.PODLink, ''), NULLIF(l.DNLink, ''), NULLIF(l.RowVersion, ''), l.IsDeleted = 'true'
    FROM JSON_TABLE(Linhas, '$[*]' COLUMNS (ObjectIdentifier TEXT PATH '$.ObjectIdentifier', EventOn VARCHAR(40) PATH '$.EventOn',
        ScanCode TEXT PATH '$.ScanCode', BookingNumber TEXT PATH '$.BookingNumber', Observations TEXT PATH '$.Observations',
        PODLink TEXT PATH '$.PODLink', DNLink TEXT PATH '$.DNLink', RowVersion TEXT PATH '$.RowVersion',
        IsDeleted VARCHAR(5) PATH '$.IsDeleted')) l;
END //

-- Saves the routing rows (the JSON that the SqlClient stand-in makes of the DataTable) by country,
-- postcode and service, and marks them changed now. A pickup time becomes a DATETIME on 1900-01-01.
CREATE PROCEDURE InserirTransportaRouting(Linhas LONGTEXT)
BEGIN
    REPLACE INTO TransportaRouting (Pais, CodigoPostal, Servico, Localizacao, DeliveryOfficeCode, RouteCode,
        PickupCutOff, PickupWindowsStart, PickupWindowsEnd, RowVersion, IsDeleted, DataAtualizacao)
    SELECT IFNULL(l.Pais, ''), IFNULL(l.CodigoPostal, ''), IFNULL(l.Servico, ''), NULLIF(l.Localizacao, ''),
           NULLIF(l.DeliveryOfficeCode, ''), NULLIF(l.RouteCode, ''),
           TIMESTAMP('1900-01-01', l.PickupCutOff), TIMESTAMP('1900-01-01', l.PickupWindowsStart),
           TIMESTAMP('1900-01-01', l.PickupWindowsEnd), NULLIF(l.RowVersion, ''), l.IsDeleted = 'true', NOW()
    FROM JSON_TABLE(Linhas, '$[*]' COLUMNS (Pais TEXT PATH '$.Pais', CodigoPostal TEXT PATH '$.CodigoPostal',
        Servico TEXT PATH '$.Servico', Localizacao TEXT PATH '$.Localizacao', DeliveryOfficeCode TEXT PATH '$.DeliveryOfficeCode',
        RouteCode TEXT PATH '$.RouteCode', PickupCutOff TIME PATH '$.PickupCutOff', PickupWindowsStart TIME PATH '$.PickupWindowsStart',
        PickupWindowsEnd TIME PATH '$.PickupWindowsEnd', RowVersion TEXT PATH '$.RowVersion', IsDeleted VARCHAR(5) PATH '$.IsDeleted')) l;
END //

CREATE PROCEDURE getListaAtualizacaoRouting(Data DATETIME)
BEGIN
    SELECT r.Pais, r.CodigoPostal, r.Localizacao, r.Servico, r.DeliveryOfficeCode, r.RouteCode,
           r.PickupCutOff, r.PickupWindowsStart, r.PickupWindowsEnd, r.RowVersion, r.IsDeleted
    FROM TransportaRouting r WHERE r.DataAtualizacao >= Data ORDER BY r.Pais, r.CodigoPostal, r.Servico;
END //

CREATE PROCEDURE getListaAtualizacaoEnvialiaAgencias(Data DATETIME)
BEGIN
    SELECT a.Agencia, a.Nome FROM EnvialiaAgencias a WHERE a.DataAtualizacao >= Data ORDER BY a.Agencia;
END //

CREATE PROCEDURE getListaAtualizacaoEnvialiaCodigosPostaisAgencias(Data DATETIME)
BEGIN
    SELECT c.CodigoPostal, c.Agencia FROM EnvialiaCodigosPostaisAgencias c WHERE c.DataAtualizacao >= Data ORDER BY c.CodigoPostal;
END //

CREATE PROCEDURE getGoExpressPODs()
BEGIN
    SELECT p.ID, p.CartaPorte, p.PODLink FROM GoExpressPODs p ORDER BY p.CartaPorte;
END //

-- Removes the PODs listed as <PODS><ID>guid</ID>...</PODS>.
CREATE PROCEDURE deleteGoExpressPODs(PODs TEXT)
BEGIN
    DECLARE n INT DEFAULT ExtractValue(PODs, 'count(/PODS/ID)');
    DECLARE i INT DEFAULT 1;
    WHILE i <= n DO
        DELETE FROM GoExpressPODs WHERE GoExpressPODs.ID = ExtractValue(PODs, '/PODS/ID[$i]');
        SET i = i + 1;
    END WHILE;
END //

DELIMITER ;
