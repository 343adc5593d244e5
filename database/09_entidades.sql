-- Entities of the CRM (clients and suppliers before they are customers): their business areas,
-- addresses, attachments, services, carrier accounts and pickup days; the requests to make an
-- entity a customer; the lookups of business areas, situations and entry methods; and the
-- customers' address book (Enderecos, made by the users' area), completed here.
-- Tipo is TiposEntidade: 0 Cliente, 1 Fornecedor. A saved entity arrives as XmlSerializer XML.

CREATE TABLE Entidades (
    Entidade CHAR(36) NOT NULL PRIMARY KEY,
    Codigo VARCHAR(20) NOT NULL UNIQUE,
    Tipo INT NOT NULL DEFAULT 0,
    Nome VARCHAR(100) NULL,
    NIF VARCHAR(20) NULL,
    Particular BOOLEAN NOT NULL DEFAULT 0,
    Filial VARCHAR(10) NULL
);

CREATE TABLE AreasNegocio (
    Area VARCHAR(50) NOT NULL PRIMARY KEY
);

CREATE TABLE Entidades_AreasNegocio (
    Entidade CHAR(36) NOT NULL,
    Area VARCHAR(50) NOT NULL,
    PRIMARY KEY (Entidade, Area)
);

CREATE TABLE Entidades_Situacoes (
    Situacao VARCHAR(50) NOT NULL PRIMARY KEY
);

CREATE TABLE MetodosEntrada (
    MetodoEntrada INT NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- An entity's addresses (kept in Moradas); Principal marks its main one.
CREATE TABLE Entidades_Moradas (
    Entidade CHAR(36) NOT NULL,
    Tipo VARCHAR(10) NOT NULL,
    Morada CHAR(36) NOT NULL,
    Descricao VARCHAR(100) NULL,
    Principal BOOLEAN NOT NULL DEFAULT 0,
    PRIMARY KEY (Entidade, Tipo, Morada)
);

CREATE TABLE Entidades_Anexos (
    Anexo CHAR(36) NOT NULL PRIMARY KEY,
    Entidade CHAR(36) NOT NULL,
    Tipo VARCHAR(20) NULL,
    Nome VARCHAR(255) NULL,
    Caminho VARCHAR(500) NULL,
    Data DATETIME NOT NULL
);

CREATE TABLE Entidades_Servicos (
    Entidade CHAR(36) NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    PRIMARY KEY (Entidade, Servico)
);

CREATE TABLE Entidades_ContasExternas (
    Entidade CHAR(36) NOT NULL PRIMARY KEY,
    UPS_Conta VARCHAR(50) NULL,
    GoExpressConta VARCHAR(50) NULL,
    RedurConta VARCHAR(50) NULL,
    CTTExpressoConta VARCHAR(50) NULL
);

CREATE TABLE Entidades_DiasRecolha (
    Entidade CHAR(36) NOT NULL,
    Dia INT NOT NULL,
    PRIMARY KEY (Entidade, Dia)
);

-- The entity's card of the old client and supplier file, and the files linked to it, as copied
-- from that file.
CREATE TABLE Entidades_FichasDataBase (
    ID INT NOT NULL PRIMARY KEY,
    Entidade CHAR(36) NOT NULL,
    Nome VARCHAR(100) NULL,
    Morada1 VARCHAR(100) NULL,
    Morada2 VARCHAR(100) NULL,
    CodigoPostal VARCHAR(20) NULL,
    Localidade VARCHAR(100) NULL,
    Pais VARCHAR(50) NULL,
    ECliente BOOLEAN NOT NULL DEFAULT 0,
    EFornecedor BOOLEAN NOT NULL DEFAULT 0,
    Contacto VARCHAR(100) NULL,
    Telefone VARCHAR(30) NULL,
    Email VARCHAR(255) NULL,
    NIF VARCHAR(20) NULL,
    Notas TEXT NULL
);

CREATE TABLE Entidades_FichasDataBase_Links (
    ID INT NOT NULL,
    Ficheiro VARCHAR(500) NOT NULL
);

-- Requests to make an entity a customer, pending until Convertido.
CREATE TABLE Entidades_PedidosConversao (
    Pedido INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Entidade CHAR(36) NOT NULL,
    Operador VARCHAR(50) NULL,
    Data DATETIME NOT NULL,
    Convertido BOOLEAN NOT NULL DEFAULT 0
);

DELIMITER //

CREATE PROCEDURE Entidades_Log(Operador VARCHAR(50), Descricao TEXT)
BEGIN
    IF IFNULL(Operador, '') <> '' THEN
        INSERT INTO OperadorLogs (Operador, Data, Descricao) VALUES (Operador, NOW(), Descricao);
    END IF;
END //

-- The twelve sets of an entity's card, for the entity pEntidade (no rows when it is unknown).
CREATE PROCEDURE Entidades_Ficha(pEntidade CHAR(36))
BEGIN
    SELECT e.Entidade, e.Codigo, e.Tipo, e.Nome, e.NIF, e.Particular FROM Entidades e WHERE e.Entidade = pEntidade;
    SELECT a.Area FROM Entidades_AreasNegocio a WHERE a.Entidade = pEntidade ORDER BY a.Area;
    SELECT em.Entidade, em.Tipo, em.Descricao, m.Morada, m.Nome, m.Contacto, m.Telefone, m.Telemovel, m.Morada1, m.Morada2,
        m.CodigoPostal, m.Cidade, m.Pais, m.Estado, m.Email
    FROM Entidades_Moradas em JOIN Moradas m ON m.Morada = em.Morada
    WHERE em.Entidade = pEntidade AND em.Principal = 1;
    SELECT em.Entidade, em.Tipo, em.Descricao, em.Morada FROM Entidades_Moradas em
    WHERE em.Entidade = pEntidade ORDER BY em.Tipo, em.Descricao;
    SELECT r.Reuniao, r.DataReuniao FROM Reunioes r WHERE r.Entidade = pEntidade ORDER BY r.DataReuniao;
    SELECT a.Anexo, a.Entidade, a.Tipo, a.Nome, a.Caminho FROM Entidades_Anexos a WHERE a.Entidade = pEntidade ORDER BY a.Data, a.Nome;
    SELECT s.Servico FROM Entidades_Servicos s WHERE s.Entidade = pEntidade ORDER BY s.Servico;
    SELECT c.Entidade, c.UPS_Conta, c.GoExpressConta, c.RedurConta, c.CTTExpressoConta FROM Entidades_ContasExternas c
    WHERE c.Entidade = pEntidade;
    SELECT u.* FROM vUtilizadores_Ficha u WHERE u.Entidade = pEntidade ORDER BY u.Username;
    SELECT f.* FROM Entidades_FichasDataBase f WHERE f.Entidade = pEntidade;
    SELECT l.Ficheiro FROM Entidades_FichasDataBase_Links l JOIN Entidades_FichasDataBase f ON f.ID = l.ID
    WHERE f.Entidade = pEntidade ORDER BY l.Ficheiro;
    SELECT d.Dia FROM Entidades_DiasRecolha d WHERE d.Entidade = pEntidade ORDER BY d.Dia;
END //

-- Inserts the entity, or changes it when it exists (a new one may come with no Entidade), with
-- its business areas, main address, services, carrier accounts and pickup days.
CREATE PROCEDURE GravarEntidade(umaEntidade TEXT)
BEGIN
    DECLARE vEntidade CHAR(36) DEFAULT NULLIF(ExtractValue(umaEntidade, '/Entidade/Entidade'), '');
    DECLARE vMorada CHAR(36);
    DECLARE i INT;
    IF vEntidade IS NULL OR vEntidade = '00000000-0000-0000-0000-000000000000' THEN
        SET vEntidade = UUID();
    END IF;
    INSERT INTO Entidades (Entidade, Codigo, Tipo, Nome, NIF, Particular)
    VALUES (vEntidade, TextoXML(ExtractValue(umaEntidade, '/Entidade/Codigo')),
        IF(ExtractValue(umaEntidade, '/Entidade/Tipo') = 'Fornecedor', 1, 0),
        TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Nome'), '')),
        NULLIF(ExtractValue(umaEntidade, '/Entidade/NIF'), ''),
        ExtractValue(umaEntidade, '/Entidade/Particular') = 'true')
    ON DUPLICATE KEY UPDATE Codigo = VALUE(Codigo), Tipo = VALUE(Tipo), Nome = VALUE(Nome), NIF = VALUE(NIF), Particular = VALUE(Particular);

    DELETE FROM Entidades_AreasNegocio WHERE Entidades_AreasNegocio.Entidade = vEntidade;
    SET i = 1;
    WHILE i <= ExtractValue(umaEntidade, 'count(/Entidade/AreasNegocio/string)') DO
        INSERT IGNORE INTO Entidades_AreasNegocio (Entidade, Area)
        VALUES (vEntidade, TextoXML(ExtractValue(umaEntidade, '/Entidade/AreasNegocio/string[$i]')));
        SET i = i + 1;
    END WHILE;

    IF ExtractValue(umaEntidade, 'count(/Entidade/Morada/Morada)') > 0 THEN
        SET vMorada = IFNULL(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Morada'), ''), UUID());
        CALL GravarMorada(vMorada, TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Nome'), '')),
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Contacto'), '')),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Telefone'), ''),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Telemovel'), ''),
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Morada1'), '')),
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Morada2'), '')),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/CodigoPostal'), ''),
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Cidade'), '')),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Pais'), ''),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Estado'), ''),
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Morada/Email'), '')));
        UPDATE Entidades_Moradas em SET em.Principal = 0 WHERE em.Entidade = vEntidade;
        INSERT INTO Entidades_Moradas (Entidade, Tipo, Morada, Descricao, Principal)
        VALUES (vEntidade, ExtractValue(umaEntidade, '/Entidade/Morada/Tipo'), vMorada,
            TextoXML(NULLIF(ExtractValue(umaEntidade, '/Entidade/Morada/Descricao'), '')), 1)
        ON DUPLICATE KEY UPDATE Descricao = VALUE(Descricao), Principal = 1;
    END IF;

    DELETE FROM Entidades_Servicos WHERE Entidades_Servicos.Entidade = vEntidade;
    SET i = 1;
    WHILE i <= ExtractValue(umaEntidade, 'count(/Entidade/Servicos/clsClienteServico)') DO
        INSERT IGNORE INTO Entidades_Servicos (Entidade, Servico)
        VALUES (vEntidade, ExtractValue(umaEntidade, '/Entidade/Servicos/clsClienteServico[$i]/Servico'));
        SET i = i + 1;
    END WHILE;

    DELETE FROM Entidades_ContasExternas WHERE Entidades_ContasExternas.Entidade = vEntidade;
    IF ExtractValue(umaEntidade, 'count(/Entidade/ContasExternas)') > 0 THEN
        INSERT INTO Entidades_ContasExternas (Entidade, UPS_Conta, GoExpressConta, RedurConta, CTTExpressoConta)
        VALUES (vEntidade, NULLIF(ExtractValue(umaEntidade, '/Entidade/ContasExternas/UPS_Conta'), ''),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/ContasExternas/GoExpressConta'), ''),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/ContasExternas/RedurConta'), ''),
            NULLIF(ExtractValue(umaEntidade, '/Entidade/ContasExternas/CTTExpressoConta'), ''));
    END IF;

    DELETE FROM Entidades_DiasRecolha WHERE Entidades_DiasRecolha.Entidade = vEntidade;
    SET i = 1;
    WHILE i <= ExtractValue(umaEntidade, 'count(/Entidade/DiasRecolha/UtilizadorDiaRecolha)') DO
        INSERT IGNORE INTO Entidades_DiasRecolha (Entidade, Dia)
        VALUES (vEntidade, ExtractValue(umaEntidade, '/Entidade/DiasRecolha/UtilizadorDiaRecolha[$i]/Dia'));
        SET i = i + 1;
    END WHILE;
END //

-- Deletes the entity with all that hangs on it; its addresses stay in Moradas.
CREATE PROCEDURE eliminarEntidade(Entidade CHAR(36), Operador VARCHAR(50))
BEGIN
    DECLARE vCodigo VARCHAR(20) DEFAULT (SELECT e.Codigo FROM Entidades e WHERE e.Entidade = Entidade);
    DELETE FROM Entidades_AreasNegocio WHERE Entidades_AreasNegocio.Entidade = Entidade;
    DELETE FROM Entidades_Moradas WHERE Entidades_Moradas.Entidade = Entidade;
    DELETE FROM Entidades_Anexos WHERE Entidades_Anexos.Entidade = Entidade;
    DELETE FROM Entidades_Servicos WHERE Entidades_Servicos.Entidade = Entidade;
    DELETE FROM Entidades_ContasExternas WHERE Entidades_ContasExternas.Entidade = Entidade;
    DELETE FROM Entidades_DiasRecolha WHERE Entidades_DiasRecolha.Entidade = Entidade;
    DELETE FROM Entidades_PedidosConversao WHERE Entidades_PedidosConversao.Entidade = Entidade;
    DELETE FROM Entidades WHERE Entidades.Entidade = Entidade;
    IF vCodigo IS NOT NULL THEN
        CALL Entidades_Log(Operador, CONCAT('Eliminou a entidade ', vCodigo));
    END IF;
END //

CREATE PROCEDURE getEntidade(Entidade CHAR(36))
BEGIN
    CALL Entidades_Ficha(Entidade);
END //

CREATE PROCEDURE getEntidadeCodigo(Codigo VARCHAR(20))
BEGIN
    CALL Entidades_Ficha((SELECT e.Entidade FROM Entidades e WHERE e.Codigo = Codigo));
END //

-- Entities of a type, or all of them when Tipo is NULL.
CREATE PROCEDURE getEntidades(Tipo INT)
BEGIN
    SELECT e.Entidade, e.Codigo, e.Nome, e.Tipo, e.NIF, e.Particular FROM Entidades e
    WHERE Tipo IS NULL OR e.Tipo = Tipo
    ORDER BY e.Nome;
END //

-- The entities that customer support serves: those that already have a customer account.
CREATE PROCEDURE getEntidadesApoioCliente()
BEGIN
    SELECT e.Entidade, e.Codigo, e.Nome, e.Tipo FROM Entidades e
    WHERE EXISTS (SELECT 1 FROM Utilizadores u WHERE u.Entidade = e.Entidade)
    ORDER BY e.Nome;
END //

CREATE PROCEDURE getAreasNegocio()
BEGIN
    SELECT a.Area FROM AreasNegocio a ORDER BY a.Area;
END //

CREATE PROCEDURE getListaEntidadesSituacoes()
BEGIN
    SELECT s.Situacao FROM Entidades_Situacoes s ORDER BY s.Situacao;
END //

CREATE PROCEDURE getMetodosEntrada()
BEGIN
    SELECT m.MetodoEntrada, m.Descricao FROM MetodosEntrada m ORDER BY m.MetodoEntrada;
END //

-- Entity addresses.
CREATE PROCEDURE getEntidadeMorada(Entidade CHAR(36), Tipo VARCHAR(10), Morada CHAR(36))
BEGIN
    SELECT m.Morada, m.Nome, m.Contacto, m.Telefone, m.Telemovel, m.Morada1, m.Morada2, m.CodigoPostal, m.Cidade, m.Pais, m.Estado, m.Email
    FROM Entidades_Moradas em JOIN Moradas m ON m.Morada = em.Morada
    WHERE em.Entidade = Entidade AND em.Tipo = Tipo AND em.Morada = Morada;
END //

-- Saves the address (a new one when Morada is NULL) and links it to the entity; gives its Morada.
CREATE PROCEDURE GravarEntidadeMorada(Entidade CHAR(36), Descricao VARCHAR(100), Tipo VARCHAR(10), Morada CHAR(36),
    Nome VARCHAR(100), Contacto VARCHAR(100), Telefone VARCHAR(30), Telemovel VARCHAR(30), Morada1 VARCHAR(100),
    Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100), Pais VARCHAR(3), Estado VARCHAR(10), Email VARCHAR(255))
BEGIN
    DECLARE vMorada CHAR(36) DEFAULT IFNULL(Morada, UUID());
    CALL GravarMorada(vMorada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email);
    INSERT INTO Entidades_Moradas (Entidade, Tipo, Morada, Descricao) VALUES (Entidade, Tipo, vMorada, Descricao)
    ON DUPLICATE KEY UPDATE Entidades_Moradas.Descricao = Descricao;
    SELECT m.Morada FROM Moradas m WHERE m.Morada = vMorada;
END //

-- Unlinks the address from the entity and deletes it.
CREATE PROCEDURE eliminarEntidadeMorada(Entidade CHAR(36), Tipo VARCHAR(10), Morada CHAR(36))
BEGIN
    DELETE FROM Entidades_Moradas
    WHERE Entidades_Moradas.Entidade = Entidade AND Entidades_Moradas.Tipo = Tipo AND Entidades_Moradas.Morada = Morada;
    DELETE FROM Moradas WHERE Moradas.Morada = Morada
        AND NOT EXISTS (SELECT 1 FROM Entidades_Moradas em WHERE em.Morada = Morada);
END //

-- Entity attachments: gravarAnexo gives the attachment's key.
CREATE PROCEDURE gravarAnexo(Entidade CHAR(36), Anexo CHAR(36), Tipo VARCHAR(20), Nome VARCHAR(255), Caminho VARCHAR(500))
BEGIN
    DECLARE vAnexo CHAR(36) DEFAULT IFNULL(Anexo, UUID());
    INSERT INTO Entidades_Anexos (Anexo, Entidade, Tipo, Nome, Caminho, Data) VALUES (vAnexo, Entidade, Tipo, Nome, Caminho, NOW())
    ON DUPLICATE KEY UPDATE Entidades_Anexos.Tipo = Tipo, Entidades_Anexos.Nome = Nome, Entidades_Anexos.Caminho = Caminho;
    SELECT a.Anexo FROM Entidades_Anexos a WHERE a.Anexo = vAnexo;
END //

CREATE PROCEDURE EliminarAnexo(Anexo CHAR(36))
BEGIN
    DELETE FROM Entidades_Anexos WHERE Entidades_Anexos.Anexo = Anexo;
END //

-- Entity to customer.
CREATE PROCEDURE inserirPedidoConversaoEntidadeCliente(Entidade CHAR(36), Operador VARCHAR(50))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Entidades e WHERE e.Entidade = Entidade) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Entidade inexistente';
    END IF;
    INSERT INTO Entidades_PedidosConversao (Entidade, Operador, Data) VALUES (Entidade, Operador, NOW());
END //

CREATE PROCEDURE ExistePedidoConversaoCliente()
BEGIN
    SELECT CAST(COUNT(*) AS INT) FROM Entidades_PedidosConversao p WHERE p.Convertido = 0;
END //

CREATE PROCEDURE ListaPedidoConversaoCliente()
BEGIN
    SELECT p.Pedido, e.Entidade, e.Codigo, e.Nome, p.Operador, p.Data
    FROM Entidades_PedidosConversao p JOIN Entidades e ON e.Entidade = p.Entidade
    WHERE p.Convertido = 0 ORDER BY p.Data, p.Pedido;
END //

-- Makes the entity the customer CodigoCliente, with its main address and the password's hash,
-- and closes its conversion requests.
CREATE PROCEDURE ConverterEntidadeCliente(Entidade CHAR(36), CodigoCliente VARCHAR(20), Password VARCHAR(100),
    EncriptPassword VARCHAR(100), Operador VARCHAR(50))
BEGIN
    INSERT INTO Utilizadores (Username, Password, Nome, Email, Contacto, Telefone, Morada, Codigo_Postal, Localidade, Pais, NIF, Particular, Entidade)
    SELECT CodigoCliente, EncriptPassword, e.Nome, m.Email, m.Contacto, m.Telefone, m.Morada1, m.CodigoPostal, m.Cidade, m.Pais,
        e.NIF, e.Particular, e.Entidade
    FROM Entidades e
    LEFT JOIN Entidades_Moradas em ON em.Entidade = e.Entidade AND em.Principal = 1
    LEFT JOIN Moradas m ON m.Morada = em.Morada
    WHERE e.Entidade = Entidade
    LIMIT 1;
    IF ROW_COUNT() = 0 THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Entidade inexistente';
    END IF;
    UPDATE Entidades_PedidosConversao p SET p.Convertido = 1 WHERE p.Entidade = Entidade;
    CALL Entidades_Log(Operador, CONCAT('Converteu a entidade em cliente ', CodigoCliente));
END //

-- Makes the sign-up request ID the client entity Codigo of branch Filial, with the request's
-- address as its main one, and drops the request.
CREATE PROCEDURE ConverterRegistoEntidade(ID CHAR(36), Codigo VARCHAR(20), Filial VARCHAR(10))
BEGIN
    DECLARE vEntidade CHAR(36) DEFAULT UUID();
    DECLARE vMorada CHAR(36) DEFAULT UUID();
    INSERT INTO Entidades (Entidade, Codigo, Tipo, Nome, NIF, Particular, Filial)
    SELECT vEntidade, Codigo, 0, r.Nome, r.NIF, r.Particular, Filial FROM Registo_Clientes r WHERE r.ID = ID;
    IF ROW_COUNT() = 0 THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Pedido de registo inexistente';
    END IF;
    INSERT INTO Moradas (Morada, Nome, Contacto, Telefone, Morada1, CodigoPostal, Cidade, Pais, Email)
    SELECT vMorada, r.Nome, r.Contacto, r.Telefone, r.Morada, r.CodigoPostal, r.Localidade, r.Pais, r.email
    FROM Registo_Clientes r WHERE r.ID = ID;
    INSERT INTO Entidades_Moradas (Entidade, Tipo, Morada, Principal) VALUES (vEntidade, 'Sede', vMorada, 1);
    DELETE FROM Registo_Clientes WHERE Registo_Clientes.ID = ID;
END //

-- A sign-up request made from an entity's fields.
CREATE PROCEDURE Inserir_Registo_Clientes(Nome VARCHAR(100), Morada VARCHAR(255), CodigoPostal VARCHAR(20), Localidade VARCHAR(100),
    pais VARCHAR(3), telefone VARCHAR(30), email VARCHAR(255), contacto VARCHAR(100), NIF VARCHAR(20), Particular BOOLEAN)
BEGIN
    INSERT INTO Registo_Clientes (ID, Nome, Morada, CodigoPostal, Localidade, Pais, Telefone, email, Contacto, Data, NIF, Particular)
    VALUES (UUID(), Nome, Morada, CodigoPostal, Localidade, pais, telefone, email, contacto, NOW(), NIF, IFNULL(Particular, 0));
END //

-- The address book. ID_Endereco comes back as a Guid; the caller writes it as text.
CREATE PROCEDURE Inserir_Endereco(Cliente VARCHAR(20), Codigo VARCHAR(20), Nome VARCHAR(100), Contacto VARCHAR(100),
    Telefone VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100),
    Pais VARCHAR(3), Email VARCHAR(255), USA_Estado VARCHAR(10))
BEGIN
    CALL Inserir_Endereco_2(UUID(), Cliente, Codigo, Nome, Contacto, Telefone, Morada1, Morada2, CodigoPostal, Cidade, Pais, Email, USA_Estado);
END //

CREATE PROCEDURE Inserir_Endereco_2(ID_Endereco CHAR(36), Cliente VARCHAR(20), Codigo VARCHAR(20), Nome VARCHAR(100), Contacto VARCHAR(100),
    Telefone VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100),
    Pais VARCHAR(3), Email VARCHAR(255), USA_Estado VARCHAR(10))
BEGIN
    INSERT INTO Enderecos (ID_Endereco, Cliente, Codigo, Nome, Contacto, Telefone, Morada1, Morada2, CodigoPostal, Cidade, Pais, Email, USA_Estado)
    VALUES (ID_Endereco, Cliente, Codigo, Nome, Contacto, Telefone, Morada1, Morada2, CodigoPostal, Cidade, Pais, Email, USA_Estado);
END //

CREATE PROCEDURE Alterar_Endereco(ID_Endereco CHAR(36), Codigo VARCHAR(20), Nome VARCHAR(100), Contacto VARCHAR(100),
    Telefone VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100),
    Pais VARCHAR(3), Email VARCHAR(255), USA_Estado VARCHAR(10))
BEGIN
    UPDATE Enderecos e SET e.Codigo = Codigo, e.Nome = Nome, e.Contacto = Contacto, e.Telefone = Telefone, e.Morada1 = Morada1,
        e.Morada2 = Morada2, e.CodigoPostal = CodigoPostal, e.Cidade = Cidade, e.Pais = Pais, e.Email = Email, e.USA_Estado = USA_Estado
    WHERE e.ID_Endereco = ID_Endereco;
END //

CREATE PROCEDURE Eliminar_Endereco(ID_Endereco CHAR(36))
BEGIN
    DELETE FROM Enderecos WHERE Enderecos.ID_Endereco = ID_Endereco;
END //

-- Deletes the address only when it is the client's; the caller reads the rows affected.
CREATE PROCEDURE EliminarClienteEndereco(ID_Endereco CHAR(36), Cliente VARCHAR(20))
BEGIN
    DELETE FROM Enderecos WHERE Enderecos.ID_Endereco = ID_Endereco AND Enderecos.Cliente = Cliente;
END //

CREATE PROCEDURE Eliminar_Endereco_Utilizador(Username VARCHAR(20))
BEGIN
    DELETE FROM Enderecos WHERE Enderecos.Cliente = Username;
END //

CREATE PROCEDURE ver_Enderecos(Cliente VARCHAR(20))
BEGIN
    SELECT e.ID_Endereco, e.Cliente, e.Codigo, e.Nome, e.Contacto, e.Telefone, e.Morada1, e.Morada2, e.CodigoPostal, e.Cidade,
        e.Pais, e.Email, e.USA_Estado, p.Nome AS PaisNome, pe.Nome AS EstadoNome
    FROM Enderecos e
    LEFT JOIN Paises p ON p.Pais = e.Pais
    LEFT JOIN Paises_Estados pe ON pe.Pais = e.Pais AND pe.Estado = e.USA_Estado
    WHERE e.Cliente = Cliente
    ORDER BY e.Codigo, e.Nome;
END //

CREATE PROCEDURE ver_Endereco(ID_Endereco CHAR(36))
BEGIN
    SELECT e.* FROM Enderecos e WHERE e.ID_Endereco = ID_Endereco;
END //

CREATE PROCEDURE ver_Endereco_Codigo(Cliente VARCHAR(20), Codigo VARCHAR(20))
BEGIN
    SELECT e.* FROM Enderecos e WHERE e.Cliente = Cliente AND e.Codigo = Codigo;
END //

CREATE PROCEDURE getEnderecoCliente(Cliente VARCHAR(20), ID_Endereco CHAR(36))
BEGIN
    SELECT e.* FROM Enderecos e WHERE e.Cliente = Cliente AND e.ID_Endereco = ID_Endereco;
END //

CREATE PROCEDURE Ver_Endereco_ID(Codigo VARCHAR(20), Cliente VARCHAR(20))
BEGIN
    SELECT e.ID_Endereco FROM Enderecos e WHERE e.Cliente = Cliente AND e.Codigo = Codigo;
END //

DELIMITER ;
