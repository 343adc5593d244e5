-- Pickups (Recolhas): the pickup, its two addresses (Moradas), volumes and state history, its
-- courier and the courier's reads; the waybills handed to an external carrier for pickup.
-- Complaints (Reclamacoes) with their types and attachments. Sales meetings (Reunioes) with their
-- types and methods, held with the entities of 09_entidades.sql.

-- The pickup, by its Guid; Recolha is its number in text (Numero); EstadoRecolha the
-- RecolhaEstados value, Estado its name. Estafeta and Rota once assigned; EstafetaLeitura once the
-- courier has read it.
CREATE TABLE Recolhas (
    ID CHAR(36) NOT NULL PRIMARY KEY,
    Recolha VARCHAR(20) NULL,
    Cliente VARCHAR(20) NULL,
    Data DATETIME NULL,
    Estado VARCHAR(50) NULL,
    ServicoMarcado VARCHAR(10) NULL,
    NCaixasMarcadas INT NULL,
    Numero INT NULL,
    EstadoRecolha INT NOT NULL DEFAULT 0,
    Filial VARCHAR(10) NULL,
    Empresa VARCHAR(10) NULL,
    MoradaEntrega CHAR(36) NULL,
    MoradaRecolha CHAR(36) NULL,
    CartaPorteExt VARCHAR(50) NULL,
    RecolhaExt VARCHAR(50) NULL,
    Operador VARCHAR(20) NULL,
    Estafeta VARCHAR(20) NULL,
    Rota VARCHAR(20) NULL,
    PorDefeito BOOLEAN NOT NULL DEFAULT 0,
    EstafetaLeitura BOOLEAN NOT NULL DEFAULT 0,
    DataLeitura DATETIME NULL
);

CREATE TABLE Recolhas_Volumes (
    Recolha CHAR(36) NOT NULL,
    Tipo VARCHAR(20) NOT NULL,
    Quantidade INT NOT NULL DEFAULT 0,
    KEY (Recolha)
);

-- The volume types a pickup is booked in.
CREATE TABLE Recolhas_TiposVolume (
    Tipo VARCHAR(20) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Recolhas_Estados (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Recolha CHAR(36) NOT NULL,
    Estado VARCHAR(50) NOT NULL,
    Data DATETIME NOT NULL,
    Motivo VARCHAR(255) NULL,
    Operador VARCHAR(20) NULL,
    KEY (Recolha)
);

CREATE TABLE TiposReclamacao (
    Tipo SMALLINT NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- A complaint, by its Guid; DataFecho while closed.
CREATE TABLE Reclamacoes (
    Id CHAR(36) NOT NULL PRIMARY KEY,
    Numero INT NOT NULL UNIQUE,
    Tipo SMALLINT NULL,
    TipoEmbalagem VARCHAR(10) NULL,
    Data DATETIME NOT NULL,
    Operador VARCHAR(20) NULL,
    DataFecho DATETIME NULL,
    ObservacoesFecho TEXT NULL,
    OperadorFecho VARCHAR(20) NULL
);

-- A complaint's attachments: the file's name and path (the caller keeps the file).
CREATE TABLE Reclamacoes_Anexos (
    Anexo INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Reclamacao CHAR(36) NOT NULL,
    Nome VARCHAR(255) NULL,
    Caminho VARCHAR(500) NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL,
    KEY (Reclamacao)
);

-- A salesperson's (Comercial) meeting with an entity.
CREATE TABLE Reunioes (
    Reuniao CHAR(36) NOT NULL PRIMARY KEY,
    Comercial CHAR(36) NULL,
    Entidade CHAR(36) NULL,
    DataReuniao DATETIME NULL,
    Tipo VARCHAR(50) NULL,
    Metodo VARCHAR(50) NULL
);

CREATE TABLE Reunioes_Tipos (
    Tipo VARCHAR(50) NOT NULL PRIMARY KEY
);

CREATE TABLE Reunioes_Metodos (
    Metodo VARCHAR(50) NOT NULL PRIMARY KEY
);

-- A pickup's columns as the lists read them, with its two addresses under MoradaEntrega_ and
-- MoradaRecolha_.
CREATE VIEW vRecolhas AS
SELECT r.ID, r.Recolha, r.Cliente, r.Data, r.Filial, r.Empresa, r.Estado, r.EstadoRecolha, r.ServicoMarcado, r.CartaPorteExt,
    r.RecolhaExt, r.NCaixasMarcadas, r.Operador, r.Estafeta, r.Rota, r.PorDefeito, r.EstafetaLeitura, r.DataLeitura,
    e.Morada AS MoradaEntrega_Morada, e.Nome AS MoradaEntrega_Nome, e.Contacto AS MoradaEntrega_Contacto,
    e.Telefone AS MoradaEntrega_Telefone, e.Telemovel AS MoradaEntrega_Telemovel, e.Morada1 AS MoradaEntrega_Morada1,
    e.Morada2 AS MoradaEntrega_Morada2, e.CodigoPostal AS MoradaEntrega_CodigoPostal, e.Cidade AS MoradaEntrega_Cidade,
    e.Pais AS MoradaEntrega_Pais, e.Estado AS MoradaEntrega_Estado, e.Email AS MoradaEntrega_Email,
    m.Morada AS MoradaRecolha_Morada, m.Nome AS MoradaRecolha_Nome, m.Contacto AS MoradaRecolha_Contacto,
    m.Telefone AS MoradaRecolha_Telefone, m.Telemovel AS MoradaRecolha_Telemovel, m.Morada1 AS MoradaRecolha_Morada1,
    m.Morada2 AS MoradaRecolha_Morada2, m.CodigoPostal AS MoradaRecolha_CodigoPostal, m.Cidade AS MoradaRecolha_Cidade,
    m.Pais AS MoradaRecolha_Pais, m.Estado AS MoradaRecolha_Estado, m.Email AS MoradaRecolha_Email
FROM Recolhas r
LEFT JOIN Moradas e ON e.Morada = r.MoradaEntrega
LEFT JOIN Moradas m ON m.Morada = r.MoradaRecolha;

DELIMITER //

-- The name of a RecolhaEstados value.
CREATE FUNCTION Recolhas_NomeEstado(Estado INT) RETURNS VARCHAR(50) DETERMINISTIC
    RETURN ELT(Estado + 1, 'Pendente', 'Atribuida', 'Efetuada', 'Cancelada') //

-- Sets a pickup's state and writes it to the history.
CREATE PROCEDURE Recolhas_RegistarEstado(Recolha CHAR(36), Estado INT, Data DATETIME, Motivo VARCHAR(255), Operador VARCHAR(20))
BEGIN
    UPDATE Recolhas r SET r.EstadoRecolha = Estado, r.Estado = Recolhas_NomeEstado(Estado) WHERE r.ID = Recolha;
    INSERT INTO Recolhas_Estados (Recolha, Estado, Data, Motivo, Operador)
    VALUES (Recolha, Recolhas_NomeEstado(Estado), IFNULL(Data, NOW()), Motivo, Operador);
END //

-- Saves one of a pickup's addresses (XML of clsMorada at Caminho): a new row when the pickup has
-- none yet.
CREATE PROCEDURE Recolhas_GravarMorada(INOUT Morada CHAR(36), Xml TEXT, Caminho VARCHAR(50))
BEGIN
    IF Morada IS NULL THEN
        SET Morada = UUID();
        INSERT INTO Moradas (Morada) VALUES (Morada);
    END IF;
    UPDATE Moradas m SET
        m.Nome = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Nome'))), ''),
        m.Contacto = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Contacto'))), ''),
        m.Telefone = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Telefone'))), ''),
        m.Telemovel = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Telemovel'))), ''),
        m.Morada1 = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Morada1'))), ''),
        m.Morada2 = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Morada2'))), ''),
        m.CodigoPostal = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/CodigoPostal'))), ''),
        m.Cidade = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Cidade'))), ''),
        m.Pais = NULLIF(ExtractValue(Xml, CONCAT(Caminho, '/Pais')), ''),
        m.Estado = NULLIF(ExtractValue(Xml, CONCAT(Caminho, '/Estado')), ''),
        m.Email = NULLIF(TextoXML(ExtractValue(Xml, CONCAT(Caminho, '/Email'))), '')
    WHERE m.Morada = Morada;
END //

-- Inserts (Novo) or changes a pickup, its addresses and volumes; returns its number. A new pickup
-- takes the next number and starts Pendente.
CREATE PROCEDURE GravarRecolha(umaRecolha TEXT)
BEGIN
    DECLARE vID CHAR(36) DEFAULT ExtractValue(umaRecolha, '/Recolha/ID');
    DECLARE vOperador VARCHAR(20) DEFAULT NULLIF(TextoXML(ExtractValue(umaRecolha, '/Recolha/Operador')), '');
    DECLARE vEntrega CHAR(36);
    DECLARE vRecolha CHAR(36);
    DECLARE i INT DEFAULT 1;
    IF ExtractValue(umaRecolha, '/Recolha/Novo') = 'true' THEN
        INSERT INTO Recolhas (ID, Numero, Recolha, EstadoRecolha, Estado)
        SELECT vID, IFNULL(MAX(r.Numero), 0) + 1, CAST(IFNULL(MAX(r.Numero), 0) + 1 AS CHAR), 0, Recolhas_NomeEstado(0) FROM Recolhas r;
        INSERT INTO Recolhas_Estados (Recolha, Estado, Data, Operador) VALUES (vID, Recolhas_NomeEstado(0), NOW(), vOperador);
    END IF;
    SELECT r.MoradaEntrega, r.MoradaRecolha INTO vEntrega, vRecolha FROM Recolhas r WHERE r.ID = vID;
    IF ExtractValue(umaRecolha, 'count(/Recolha/MoradaEntrega)') > 0 THEN
        CALL Recolhas_GravarMorada(vEntrega, umaRecolha, '/Recolha/MoradaEntrega');
    END IF;
    IF ExtractValue(umaRecolha, 'count(/Recolha/MoradaRecolha)') > 0 THEN
        CALL Recolhas_GravarMorada(vRecolha, umaRecolha, '/Recolha/MoradaRecolha');
    END IF;
    UPDATE Recolhas r SET
        r.Cliente = NULLIF(ExtractValue(umaRecolha, '/Recolha/Cliente'), ''),
        r.Data = CAST(LEFT(ExtractValue(umaRecolha, '/Recolha/Data'), 19) AS DATETIME),
        r.Filial = NULLIF(ExtractValue(umaRecolha, '/Recolha/Filial'), ''),
        r.Empresa = NULLIF(ExtractValue(umaRecolha, '/Recolha/Empresa'), ''),
        r.ServicoMarcado = NULLIF(ExtractValue(umaRecolha, '/Recolha/ServicoMarcado'), ''),
        r.CartaPorteExt = NULLIF(TextoXML(ExtractValue(umaRecolha, '/Recolha/CartaPorteExt')), ''),
        r.RecolhaExt = NULLIF(TextoXML(ExtractValue(umaRecolha, '/Recolha/RecolhaExt')), ''),
        r.NCaixasMarcadas = NULLIF(ExtractValue(umaRecolha, '/Recolha/NCaixasMarcadas'), ''),
        r.Operador = vOperador,
        r.MoradaEntrega = vEntrega,
        r.MoradaRecolha = vRecolha
    WHERE r.ID = vID;
    DELETE FROM Recolhas_Volumes WHERE Recolhas_Volumes.Recolha = vID;
    WHILE i <= ExtractValue(umaRecolha, 'count(/Recolha/Volumes/RecolhaVolume)') DO
        INSERT INTO Recolhas_Volumes (Recolha, Tipo, Quantidade)
        VALUES (vID, TextoXML(ExtractValue(umaRecolha, '/Recolha/Volumes/RecolhaVolume[$i]/Tipo')),
            IFNULL(NULLIF(ExtractValue(umaRecolha, '/Recolha/Volumes/RecolhaVolume[$i]/Quantidade'), ''), 0));
        SET i = i + 1;
    END WHILE;
    SELECT r.Recolha FROM Recolhas r WHERE r.ID = vID;
END //

-- The pickup goes with its volumes, history and addresses.
CREATE PROCEDURE EliminarRecolha(ID CHAR(36))
BEGIN
    DELETE FROM Moradas WHERE Moradas.Morada IN (SELECT r.MoradaEntrega FROM Recolhas r WHERE r.ID = ID UNION SELECT r.MoradaRecolha FROM Recolhas r WHERE r.ID = ID);
    DELETE FROM Recolhas_Volumes WHERE Recolhas_Volumes.Recolha = ID;
    DELETE FROM Recolhas_Estados WHERE Recolhas_Estados.Recolha = ID;
    DELETE FROM Recolhas WHERE Recolhas.ID = ID;
END //

-- One pickup: its row, its volumes, its states.
CREATE PROCEDURE verRecolha(ID CHAR(36))
BEGIN
    SELECT v.* FROM vRecolhas v WHERE v.ID = ID;
    SELECT rv.Recolha, rv.Tipo, rv.Quantidade FROM Recolhas_Volumes rv WHERE rv.Recolha = ID ORDER BY rv.Tipo;
    SELECT re.Estado, re.Data, re.Motivo, re.Operador FROM Recolhas_Estados re WHERE re.Recolha = ID ORDER BY re.Data, re.ID;
END //

CREATE PROCEDURE verRecolhaNumero(Numero VARCHAR(20))
BEGIN
    CALL verRecolha((SELECT r.ID FROM Recolhas r WHERE r.Recolha = Numero));
END //

-- The branch's pickups of a type (RecolhaTipos: the state), of one company or of all (NULL).
CREATE PROCEDURE verRecolhasEstadoEmpresa(Tipo INT, Empresa VARCHAR(10), Filial VARCHAR(10))
BEGIN
    SELECT v.* FROM vRecolhas v
    WHERE v.EstadoRecolha = Tipo AND (Empresa IS NULL OR v.Empresa = Empresa) AND v.Filial = Filial
    ORDER BY v.Data, v.Recolha;
END //

CREATE PROCEDURE verRecolhasEstadoEmpresaData(Tipo INT, Empresa VARCHAR(10), DataInicio DATETIME, DataFim DATETIME, Filial VARCHAR(10))
BEGIN
    SELECT v.* FROM vRecolhas v
    WHERE v.EstadoRecolha = Tipo AND (Empresa IS NULL OR v.Empresa = Empresa) AND v.Filial = Filial
        AND DATE(v.Data) BETWEEN DATE(DataInicio) AND DATE(DataFim)
    ORDER BY v.Data, v.Recolha;
END //

-- The branch's pickups of a type on one day, then their volumes.
CREATE PROCEDURE verRecolhasDia(Tipo INT, Dia DATETIME, Filial VARCHAR(10))
BEGIN
    SELECT v.* FROM vRecolhas v
    WHERE v.EstadoRecolha = Tipo AND v.Filial = Filial AND DATE(v.Data) = DATE(Dia)
    ORDER BY v.Data, v.Recolha;
    SELECT rv.Recolha, rv.Tipo, rv.Quantidade FROM Recolhas_Volumes rv JOIN Recolhas r ON r.ID = rv.Recolha
    WHERE r.EstadoRecolha = Tipo AND r.Filial = Filial AND DATE(r.Data) = DATE(Dia);
END //

CREATE PROCEDURE verRecolhasCliente(Cliente VARCHAR(20), DataInicial DATETIME, DataFinal DATETIME)
BEGIN
    SELECT v.* FROM vRecolhas v WHERE v.Cliente = Cliente AND DATE(v.Data) BETWEEN DATE(DataInicial) AND DATE(DataFinal) ORDER BY v.Data, v.Recolha;
END //

-- The booking with the carrier: service, its waybill and pickup numbers, boxes.
CREATE PROCEDURE RegistarRecolha(Id CHAR(36), ServicoMarcado VARCHAR(10), CartaPorteExt VARCHAR(50), RecolhaExt VARCHAR(50), Operador VARCHAR(20), NCaixasMarcadas INT)
BEGIN
    UPDATE Recolhas r SET r.ServicoMarcado = ServicoMarcado, r.CartaPorteExt = CartaPorteExt, r.RecolhaExt = RecolhaExt,
        r.Operador = Operador, r.NCaixasMarcadas = NCaixasMarcadas
    WHERE r.ID = Id;
END //

CREATE PROCEDURE AlterarRecolhaEstado(Id CHAR(36), Operador VARCHAR(20), Estado INT, Motivo VARCHAR(255))
BEGIN
    CALL Recolhas_RegistarEstado(Id, Estado, NOW(), Motivo, Operador);
END //

CREATE PROCEDURE NumeroRecolhasPendentes()
BEGIN
    SELECT CAST(COUNT(*) AS INT) AS Numero FROM Recolhas r WHERE r.EstadoRecolha = 0;
END //

CREATE PROCEDURE getTiposVolumeRecolha()
BEGIN
    SELECT t.Tipo FROM Recolhas_TiposVolume t ORDER BY t.Tipo;
END //

-- The pickup waybills not yet exported to the external carrier, then their packages.
CREATE PROCEDURE getRecolhasTransportaPorExportar()
BEGIN
    SELECT c.ID, c.Carta_Porte, c.Serie, c.Utilizador, c.Cliente, c.Servico, c.De, c.NomeRemetente, c.TelefoneRemetente,
        c.Morada1Remetente, c.Morada2Remetente, c.CodigoPostalRemetente, c.CidadeRemetente, c.PaisRemetente, c.Para,
        c.NomeDestinatario, c.TelefoneDestinatario, c.Morada1Destinatario, c.Morada2Destinatario, c.CodigoPostalDestinatario,
        c.CidadeDestinatario, c.PaisDestinatario, c.Tipo_Destinatario, c.Contra_Reembolso, c.Valor, c.Contra_Reembolso_Percentagem,
        c.paga_observacoes, c.Empresa_Externa, c.Num_Carta_Porte_Ext, c.Servico_Ext, c.Total_Pacotes, c.Total_Kgs, c.Relacao,
        c.Taxa_Combustivel, c.Taxa_Combustivel_Desconto, c.Total, c.Data, c.Estado, c.Tipo, c.validacao AS Validacao, c.Pri_NumDoc,
        c.Pri_TipoDoc, c.Pri_Serie, c.Pri_Filial, c.Tipo_Pacote, c.Pedido_Documento, c.Pedido_Documento_Observacoes,
        c.Forma_Irregular, c.Valor_Forma_Irregular, c.Seguro, c.Valor_Mercadoria, c.Seguro_Valor, c.Seguro_Desconto,
        c.USA_EstadoRemetente, c.USA_EstadoDestinatario, c.Recolha_Entrega, c.Recolha_Pacotes,
        (c.AccessPointMoradaID IS NOT NULL) AS EntregaRecolhaMorada
    FROM Cartas_Porte c WHERE c.Recolha_Entrega = 1 AND c.Recolha_Exportada = 0
    ORDER BY c.Serie, c.Carta_Porte;
    SELECT p.Carta_Porte, p.Serie, p.Id_Pacote, p.Tipo_Pacote, p.Descricao, p.Peso, p.Comprimento, p.Largura, p.Altura, p.Preco, p.PesoV
    FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie
    WHERE c.Recolha_Entrega = 1 AND c.Recolha_Exportada = 0
    ORDER BY p.Serie, p.Carta_Porte, p.Id_Pacote;
END //

-- The external carrier's pickup number and date on the waybill.
CREATE PROCEDURE Alterar_CP_Recolha_Dados(Carta_Porte INT, Serie VARCHAR(10), N_Recolha INT, Data_Recolha DATETIME, N_Carta_Porte_Recolha VARCHAR(20), Data_Chegada_Recolha DATETIME)
BEGIN
    UPDATE Cartas_Porte c SET c.N_Recolha = N_Recolha, c.Data_Recolha = Data_Recolha,
        c.N_Carta_Porte_Recolha = N_Carta_Porte_Recolha, c.Data_Chegada_Recolha = Data_Chegada_Recolha
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
END //

-- Assigns a courier and route: a pending pickup becomes Atribuida.
CREATE PROCEDURE RegistarRecolhaEstafeta(Recolha CHAR(36), Estafeta VARCHAR(20), Rota VARCHAR(20), PorDefeito BOOLEAN, EstafetaLeitura BOOLEAN, Operador VARCHAR(20))
BEGIN
    UPDATE Recolhas r SET r.Estafeta = Estafeta, r.Rota = Rota, r.PorDefeito = IFNULL(PorDefeito, 0),
        r.EstafetaLeitura = IFNULL(EstafetaLeitura, 0)
    WHERE r.ID = Recolha;
    IF (SELECT r.EstadoRecolha FROM Recolhas r WHERE r.ID = Recolha) = 0 THEN
        CALL Recolhas_RegistarEstado(Recolha, 1, NOW(), CONCAT('Estafeta ', Estafeta), Operador);
    END IF;
END //

-- A courier's assigned pickups of one day (read by the courier when MarcarLido), then their volumes.
CREATE PROCEDURE verRecolhasEstafeta(Estafeta VARCHAR(20), Data DATETIME, MarcarLido BOOLEAN, Operador VARCHAR(20))
BEGIN
    IF MarcarLido THEN
        UPDATE Recolhas r SET r.EstafetaLeitura = 1, r.DataLeitura = NOW()
        WHERE r.Estafeta = Estafeta AND r.EstadoRecolha = 1 AND DATE(r.Data) = DATE(Data) AND r.EstafetaLeitura = 0;
    END IF;
    SELECT v.* FROM vRecolhas v WHERE v.Estafeta = Estafeta AND v.EstadoRecolha = 1 AND DATE(v.Data) = DATE(Data) ORDER BY v.Data, v.Recolha;
    SELECT rv.Recolha, rv.Tipo, rv.Quantidade FROM Recolhas_Volumes rv JOIN Recolhas r ON r.ID = rv.Recolha
    WHERE r.Estafeta = Estafeta AND r.EstadoRecolha = 1 AND DATE(r.Data) = DATE(Data);
END //

CREATE PROCEDURE verRecolhasEstafetaReport(Estafeta VARCHAR(20), Data DATETIME, MarcarLido BOOLEAN, Operador VARCHAR(20))
BEGIN
    IF MarcarLido THEN
        UPDATE Recolhas r SET r.EstafetaLeitura = 1, r.DataLeitura = NOW()
        WHERE r.Estafeta = Estafeta AND r.EstadoRecolha = 1 AND DATE(r.Data) = DATE(Data) AND r.EstafetaLeitura = 0;
    END IF;
    SELECT v.Recolha, v.Cliente, v.Data, v.Estafeta, v.Rota, v.EstafetaLeitura, v.NCaixasMarcadas, v.MoradaRecolha_Nome,
        v.MoradaRecolha_Morada1, v.MoradaRecolha_CodigoPostal, v.MoradaRecolha_Cidade, v.MoradaEntrega_Nome, v.MoradaEntrega_Cidade
    FROM vRecolhas v WHERE v.Estafeta = Estafeta AND v.EstadoRecolha = 1 AND DATE(v.Data) = DATE(Data) ORDER BY v.Data, v.Recolha;
END //

-- The listed pickups (<ArrayOfString><string>ID</string>...), then their volumes.
CREATE PROCEDURE verRecolhasDados(Recolhas TEXT, Operador VARCHAR(20))
BEGIN
    SELECT v.* FROM vRecolhas v WHERE INSTR(Recolhas, CONCAT('>', v.ID, '<')) > 0 ORDER BY v.Data, v.Recolha;
    SELECT rv.Recolha, rv.Tipo, rv.Quantidade FROM Recolhas_Volumes rv WHERE INSTR(Recolhas, CONCAT('>', rv.Recolha, '<')) > 0;
END //

-- Another courier takes the pickup; it is unread again.
CREATE PROCEDURE RegistarRecolhaAlteracaoEstafeta(Recolha CHAR(36), Estafeta VARCHAR(20), Operador VARCHAR(20))
BEGIN
    UPDATE Recolhas r SET r.Estafeta = Estafeta, r.EstafetaLeitura = 0, r.DataLeitura = NULL WHERE r.ID = Recolha;
    INSERT INTO Recolhas_Estados (Recolha, Estado, Data, Motivo, Operador)
    SELECT r.ID, r.Estado, NOW(), CONCAT('Estafeta ', Estafeta), Operador FROM Recolhas r WHERE r.ID = Recolha;
END //

-- <ArrayOfGuid><guid>ID</guid>...: read by their courier.
CREATE PROCEDURE MarcarRecolhasComoLidas(Recolhas TEXT)
BEGIN
    UPDATE Recolhas r SET r.EstafetaLeitura = 1, r.DataLeitura = IFNULL(r.DataLeitura, NOW())
    WHERE INSTR(Recolhas, CONCAT('>', r.ID, '<')) > 0;
END //

-- A courier's open (assigned) pickups.
CREATE PROCEDURE getEstafetaRecolhas(Estafeta VARCHAR(20))
BEGIN
    SELECT v.* FROM vRecolhas v WHERE v.Estafeta = Estafeta AND v.EstadoRecolha = 1 ORDER BY v.Data, v.Recolha;
END //

-- The courier's results (<ArrayOfRegistoRecolha>): each pickup's state, its day, reason and operator.
CREATE PROCEDURE RegistarRecolhas(Recolhas TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    WHILE i <= ExtractValue(Recolhas, 'count(/ArrayOfRegistoRecolha/RegistoRecolha)') DO
        CALL Recolhas_RegistarEstado(ExtractValue(Recolhas, '/ArrayOfRegistoRecolha/RegistoRecolha[$i]/Recolha'),
            FIND_IN_SET(ExtractValue(Recolhas, '/ArrayOfRegistoRecolha/RegistoRecolha[$i]/Estado'), 'Pendente,Atribuida,Efetuada,Cancelada') - 1,
            CAST(LEFT(ExtractValue(Recolhas, '/ArrayOfRegistoRecolha/RegistoRecolha[$i]/Data'), 19) AS DATETIME),
            NULLIF(TextoXML(ExtractValue(Recolhas, '/ArrayOfRegistoRecolha/RegistoRecolha[$i]/Motivo')), ''),
            NULLIF(ExtractValue(Recolhas, '/ArrayOfRegistoRecolha/RegistoRecolha[$i]/Operador'), ''));
        SET i = i + 1;
    END WHILE;
END //

-- Pickups handed to other couriers (<ArrayOfRecolhaTransferencia>).
CREATE PROCEDURE RegistarTransferenciaRecolhas(Recolhas TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    WHILE i <= ExtractValue(Recolhas, 'count(/ArrayOfRecolhaTransferencia/RecolhaTransferencia)') DO
        CALL RegistarRecolhaAlteracaoEstafeta(ExtractValue(Recolhas, '/ArrayOfRecolhaTransferencia/RecolhaTransferencia[$i]/Recolha'),
            ExtractValue(Recolhas, '/ArrayOfRecolhaTransferencia/RecolhaTransferencia[$i]/Estafeta'),
            NULLIF(ExtractValue(Recolhas, '/ArrayOfRecolhaTransferencia/RecolhaTransferencia[$i]/Operador'), ''));
        SET i = i + 1;
    END WHILE;
END //

-- <ArrayOfString><string>ID</string>...: read on the courier's device now.
CREATE PROCEDURE RegistarRecolhasLeitura(Recolhas TEXT)
BEGIN
    UPDATE Recolhas r SET r.EstafetaLeitura = 1, r.DataLeitura = NOW() WHERE INSTR(Recolhas, CONCAT('>', r.ID, '<')) > 0;
END //

-- Complaints.
CREATE PROCEDURE getTiposReclamacao()
BEGIN
    SELECT t.Tipo, t.Descricao FROM TiposReclamacao t ORDER BY t.Tipo;
END //

CREATE PROCEDURE getTipoReclamacao(Tipo SMALLINT)
BEGIN
    SELECT t.Tipo, t.Descricao FROM TiposReclamacao t WHERE t.Tipo = Tipo;
END //

-- Inserts (Novo; the caller's Id, or a new one) or changes a complaint; returns its number.
CREATE PROCEDURE GravarReclamacao(umaReclamacao TEXT)
BEGIN
    DECLARE vId CHAR(36) DEFAULT NULLIF(ExtractValue(umaReclamacao, '/Reclamacao/Id'), '00000000-0000-0000-0000-000000000000');
    DECLARE vTipo SMALLINT DEFAULT NULLIF(ExtractValue(umaReclamacao, '/Reclamacao/Tipo/Tipo'), '');
    DECLARE vTipoEmbalagem VARCHAR(10) DEFAULT NULLIF(ExtractValue(umaReclamacao, '/Reclamacao/TipoEmbalagem/Pacote'), '');
    DECLARE vOperador VARCHAR(20) DEFAULT NULLIF(ExtractValue(umaReclamacao, '/Reclamacao/Operador'), '');
    IF ExtractValue(umaReclamacao, '/Reclamacao/Novo') = 'true' THEN
        SET vId = IFNULL(vId, UUID());
        INSERT INTO Reclamacoes (Id, Numero, Tipo, TipoEmbalagem, Data, Operador)
        SELECT vId, IFNULL(MAX(r.Numero), 0) + 1, vTipo, vTipoEmbalagem, NOW(), vOperador FROM Reclamacoes r;
    ELSE
        UPDATE Reclamacoes r SET r.Tipo = vTipo, r.TipoEmbalagem = vTipoEmbalagem, r.Operador = vOperador WHERE r.Id = vId;
    END IF;
    SELECT r.Numero FROM Reclamacoes r WHERE r.Id = vId;
END //

CREATE PROCEDURE FecharReclamacao(ID CHAR(36), ObservacoesFecho TEXT, Operador VARCHAR(20))
BEGIN
    UPDATE Reclamacoes r SET r.DataFecho = NOW(), r.ObservacoesFecho = ObservacoesFecho, r.OperadorFecho = Operador WHERE r.Id = ID;
END //

CREATE PROCEDURE ReabrirReclamacao(ID CHAR(36), Operador VARCHAR(20))
BEGIN
    UPDATE Reclamacoes r SET r.DataFecho = NULL, r.Operador = Operador WHERE r.Id = ID;
END //

-- Inserts an attachment (no Anexo) or changes it; returns its key.
CREATE PROCEDURE gravarReclamacaoAnexo(Reclamacao CHAR(36), Anexo INT, Nome VARCHAR(255), Caminho VARCHAR(500), Operador VARCHAR(20))
BEGIN
    IF Anexo IS NULL THEN
        INSERT INTO Reclamacoes_Anexos (Reclamacao, Nome, Caminho, Operador, Data) VALUES (Reclamacao, Nome, Caminho, Operador, NOW());
    ELSE
        UPDATE Reclamacoes_Anexos a SET a.Nome = Nome, a.Caminho = Caminho, a.Operador = Operador WHERE a.Anexo = Anexo;
    END IF;
    SELECT a.Anexo FROM Reclamacoes_Anexos a WHERE a.Anexo = IFNULL(Anexo, LAST_INSERT_ID());
END //

CREATE PROCEDURE EliminarReclamacaoAnexo(Anexo INT, Operador VARCHAR(20))
BEGIN
    DELETE FROM Reclamacoes_Anexos WHERE Reclamacoes_Anexos.Anexo = Anexo;
END //

-- A complaint's columns as the lists give them, with its type and its number of attachments.
CREATE VIEW vReclamacoes AS
SELECT r.Id AS ID, r.Numero, r.Tipo, t.Descricao AS TipoDescricao, r.TipoEmbalagem, r.Data, r.Operador, r.DataFecho,
    r.ObservacoesFecho, r.OperadorFecho, CAST((SELECT COUNT(*) FROM Reclamacoes_Anexos a WHERE a.Reclamacao = r.Id) AS INT) AS Anexos
FROM Reclamacoes r LEFT JOIN TiposReclamacao t ON t.Tipo = r.Tipo //

CREATE PROCEDURE getReclamacoesAbertas()
BEGIN
    SELECT v.* FROM vReclamacoes v WHERE v.DataFecho IS NULL ORDER BY v.Numero;
END //

CREATE PROCEDURE getReclamacoesHistorico(DataInicio DATETIME, DataFim DATETIME)
BEGIN
    SELECT v.* FROM vReclamacoes v WHERE DATE(v.Data) BETWEEN DATE(DataInicio) AND DATE(DataFim) ORDER BY v.Numero;
END //

-- Meetings: a new key when the meeting has none; inserted when the key is not there yet.
CREATE PROCEDURE GravarReuniao(umaReuniao TEXT)
BEGIN
    DECLARE vReuniao CHAR(36) DEFAULT IFNULL(NULLIF(ExtractValue(umaReuniao, '/Reuniao/Reuniao'), '00000000-0000-0000-0000-000000000000'), UUID());
    IF NOT EXISTS (SELECT 1 FROM Reunioes r WHERE r.Reuniao = vReuniao) THEN
        INSERT INTO Reunioes (Reuniao) VALUES (vReuniao);
    END IF;
    UPDATE Reunioes r SET
        r.Comercial = NULLIF(ExtractValue(umaReuniao, '/Reuniao/Comercial'), ''),
        r.Entidade = NULLIF(ExtractValue(umaReuniao, '/Reuniao/Entidade'), ''),
        r.DataReuniao = CAST(LEFT(ExtractValue(umaReuniao, '/Reuniao/DataReuniao'), 19) AS DATETIME),
        r.Tipo = NULLIF(TextoXML(ExtractValue(umaReuniao, '/Reuniao/Tipo')), ''),
        r.Metodo = NULLIF(TextoXML(ExtractValue(umaReuniao, '/Reuniao/Metodo')), '')
    WHERE r.Reuniao = vReuniao;
    SELECT r.Reuniao FROM Reunioes r WHERE r.Reuniao = vReuniao;
END //

CREATE PROCEDURE eliminarReuniao(Reuniao CHAR(36))
BEGIN
    DELETE FROM Reunioes WHERE Reunioes.Reuniao = Reuniao;
END //

CREATE PROCEDURE getReuniao(Reuniao CHAR(36))
BEGIN
    SELECT r.Reuniao, r.Comercial, r.Entidade, r.DataReuniao, r.Tipo, r.Metodo FROM Reunioes r WHERE r.Reuniao = Reuniao;
END //

CREATE PROCEDURE getTiposReuniao()
BEGIN
    SELECT t.Tipo FROM Reunioes_Tipos t ORDER BY t.Tipo;
END //

CREATE PROCEDURE getMetodosReuniao()
BEGIN
    SELECT m.Metodo FROM Reunioes_Metodos m ORDER BY m.Metodo;
END //

-- A salesperson's days with meetings, and how many.
CREATE PROCEDURE getComercialDiasReuniao(Comercial CHAR(36))
BEGIN
    SELECT CAST(DATE(r.DataReuniao) AS DATETIME) AS Dia, CAST(COUNT(*) AS INT) AS Reunioes
    FROM Reunioes r WHERE r.Comercial = Comercial GROUP BY DATE(r.DataReuniao) ORDER BY Dia;
END //

CREATE PROCEDURE getComercialDiaReunioes(Comercial CHAR(36), Dia DATETIME)
BEGIN
    SELECT r.Reuniao, r.Comercial, r.Entidade, r.DataReuniao, r.Tipo, r.Metodo
    FROM Reunioes r WHERE r.Comercial = Comercial AND DATE(r.DataReuniao) = DATE(Dia) ORDER BY r.DataReuniao;
END //

DELIMITER ;
