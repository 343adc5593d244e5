-- Vehicles, their refuels and use, maintenance types and fuel stations; routes; fuel surcharge
-- rates by date with the diesel reference price; handheld scans and scanning sessions; automated
-- tasks, their schedules and the SMS queue. Couriers and operators are plain user codes.
-- Lists of dates take whole days: DataFinal counts up to its end.

CREATE TABLE Viaturas (
    Matricula VARCHAR(20) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL,
    Filial VARCHAR(10) NULL,
    Operacional BOOLEAN NOT NULL DEFAULT 1
);

CREATE TABLE Viaturas_Tipos_Manutencao (
    Tipo VARCHAR(50) NOT NULL PRIMARY KEY
);

CREATE TABLE Postos_Abastecimento (
    Posto VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Viaturas_Abastecimentos (
    Abastecimento BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Viatura VARCHAR(20) NOT NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL,
    KMs INT NOT NULL DEFAULT 0,
    Valor DECIMAL(10,2) NOT NULL DEFAULT 0,
    Litros DECIMAL(10,2) NOT NULL DEFAULT 0,
    ValorAdBlue DECIMAL(10,2) NOT NULL DEFAULT 0,
    LitrosAdBlue DECIMAL(10,2) NOT NULL DEFAULT 0,
    Posto VARCHAR(10) NULL
);

-- Inicio marks the start of a use, else its end.
CREATE TABLE Viaturas_Uso (
    Registo BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Viatura VARCHAR(20) NOT NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL,
    KMs INT NOT NULL DEFAULT 0,
    Inicio BOOLEAN NOT NULL DEFAULT 0
);

-- Tipo is the number of RotaTipos: 0 pickup, 1 delivery.
CREATE TABLE Rotas (
    Rota VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL,
    Tipo INT NOT NULL DEFAULT 0,
    Filial VARCHAR(10) NULL
);

-- The rates of a date stay in force until the next date.
CREATE TABLE Taxas_Combustivel_Datas (
    Data DATETIME NOT NULL PRIMARY KEY,
    ValorGasoleoReferencia DECIMAL(10,4) NOT NULL DEFAULT 0,
    Operador VARCHAR(20) NULL
);

CREATE TABLE Taxas_Combustivel (
    Data DATETIME NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    Taxa DECIMAL(10,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Data, Servico)
);

-- Handheld scans, alone or within a scanning session.
CREATE TABLE Picagens (
    Picagem BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Barcode VARCHAR(70) NOT NULL,
    Operador VARCHAR(20) NULL,
    Estado VARCHAR(10) NULL,
    Data DATETIME NOT NULL,
    Localizacao VARCHAR(50) NULL,
    SessaoPicagem VARCHAR(36) NULL,
    KEY (Barcode, Data)
);

CREATE TABLE Sessoes_Picagem (
    Sessao VARCHAR(36) NOT NULL PRIMARY KEY,
    Operador VARCHAR(20) NULL,
    Empresa VARCHAR(10) NULL,
    Filial VARCHAR(10) NULL,
    Data DATETIME NOT NULL,
    Fechada BOOLEAN NOT NULL DEFAULT 0,
    DataFecho DATETIME NULL
);

-- The boxes scanned in a session; its waybills are the Serie + Carta_Porte of its boxes.
CREATE TABLE Sessoes_Picagem_Caixas (
    Sessao VARCHAR(36) NOT NULL,
    Serie VARCHAR(5) NOT NULL,
    Carta_Porte INT NOT NULL,
    Pacote SMALLINT NOT NULL,
    Data DATETIME NOT NULL,
    PRIMARY KEY (Sessao, Serie, Carta_Porte, Pacote)
);

CREATE TABLE Sessoes_Picagem_Erros (
    Linha BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Sessao VARCHAR(36) NOT NULL,
    Tipo VARCHAR(20) NULL,
    Erro TEXT NULL,
    Data DATETIME NOT NULL
);

CREATE TABLE Sessoes_Picagem_Eliminacoes (
    Linha BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Sessao VARCHAR(36) NOT NULL,
    CartaPorte VARCHAR(20) NOT NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL
);

CREATE TABLE TransTalk_Tipos (
    Tipo VARCHAR(30) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- Hora is the time of day at which the schedule makes its task.
CREATE TABLE TransTalk_Agendamentos (
    ID CHAR(36) NOT NULL PRIMARY KEY,
    Tipo VARCHAR(30) NOT NULL,
    Descricao VARCHAR(100) NULL,
    Hora DATETIME NOT NULL
);

-- Estado: 0 pending, 1 running, 2 done, 3 failed (Erro holds why), 4 archived.
CREATE TABLE TransTalk_Tasks (
    Id CHAR(36) NOT NULL PRIMARY KEY,
    Tipo VARCHAR(30) NULL,
    Agendamento CHAR(36) NULL,
    Data DATETIME NOT NULL,
    Estado INT NOT NULL DEFAULT 0,
    DataInicio DATETIME NULL,
    DataFim DATETIME NULL,
    Erro TEXT NULL,
    Operador VARCHAR(20) NULL
);

-- Who reset, archived, ran, copied or deleted a task or schedule, and when.
CREATE TABLE TransTalk_Registos (
    Linha BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ID CHAR(36) NOT NULL,
    Acao VARCHAR(20) NOT NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL
);

-- SMS waiting for the sender outside the database.
CREATE TABLE SMS_Fila (
    SMS BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Telefone VARCHAR(20) NOT NULL,
    Mensagem TEXT NOT NULL,
    Data DATETIME NOT NULL,
    Enviado BOOLEAN NOT NULL DEFAULT 0
);

DELIMITER //

CREATE PROCEDURE GravarViatura(umaViatura TEXT)
BEGIN
    DECLARE vMatricula VARCHAR(20) DEFAULT ExtractValue(umaViatura, '/Viatura/Matricula');
    IF vMatricula = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Viatura sem matrícula';
    END IF;
    INSERT INTO Viaturas (Matricula, Descricao, Filial, Operacional)
    VALUES (vMatricula, NULLIF(TextoXML(ExtractValue(umaViatura, '/Viatura/Descricao')), ''),
        NULLIF(ExtractValue(umaViatura, '/Viatura/Filial'), ''), ExtractValue(umaViatura, '/Viatura/Operacional') = 'true')
    ON DUPLICATE KEY UPDATE Descricao = VALUES(Descricao), Filial = VALUES(Filial), Operacional = VALUES(Operacional);
END //

CREATE PROCEDURE EliminarViatura(Matricula VARCHAR(20))
BEGIN
    DELETE FROM Viaturas WHERE Viaturas.Matricula = Matricula;
END //

-- With no branch, the vehicles of every branch.
CREATE PROCEDURE getViaturasFilial(Filial VARCHAR(10))
BEGIN
    SELECT v.Matricula, v.Descricao, v.Filial, v.Operacional FROM Viaturas v
    WHERE Filial IS NULL OR v.Filial = Filial ORDER BY v.Matricula;
END //

CREATE PROCEDURE getViaturas(SoOperacionais BOOLEAN)
BEGIN
    SELECT v.Matricula, v.Descricao, v.Filial, v.Operacional FROM Viaturas v
    WHERE NOT IFNULL(SoOperacionais, 0) OR v.Operacional = 1 ORDER BY v.Matricula;
END //

CREATE PROCEDURE getViatura(Matricula VARCHAR(20))
BEGIN
    SELECT v.Matricula, v.Descricao, v.Filial, v.Operacional FROM Viaturas v WHERE v.Matricula = Matricula;
END //

CREATE PROCEDURE getTiposManutencaoViaturas()
BEGIN
    SELECT t.Tipo FROM Viaturas_Tipos_Manutencao t ORDER BY t.Tipo;
END //

-- A refuel of an unknown vehicle is refused.
CREATE PROCEDURE RegistarAbastecimento(Viatura VARCHAR(20), Operador VARCHAR(20), Data DATETIME, KMs INT, Valor DECIMAL(10,2),
    Litros DECIMAL(10,2), ValorAdBlue DECIMAL(10,2), LitrosAdBlue DECIMAL(10,2), Posto VARCHAR(10))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Viaturas v WHERE v.Matricula = Viatura) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Viatura desconhecida';
    END IF;
    INSERT INTO Viaturas_Abastecimentos (Viatura, Operador, Data, KMs, Valor, Litros, ValorAdBlue, LitrosAdBlue, Posto)
    VALUES (Viatura, Operador, Data, IFNULL(KMs, 0), IFNULL(Valor, 0), IFNULL(Litros, 0), IFNULL(ValorAdBlue, 0), IFNULL(LitrosAdBlue, 0), NULLIF(Posto, ''));
END //

CREATE PROCEDURE getPostosAbastecimento()
BEGIN
    SELECT p.Posto, p.Descricao FROM Postos_Abastecimento p ORDER BY p.Descricao;
END //

CREATE PROCEDURE getViaturaAbastecimentos(Viatura VARCHAR(20), DataInicial DATETIME, DataFinal DATETIME)
BEGIN
    SELECT a.Viatura, a.Operador, a.Data, a.KMs, a.Valor, a.Litros, a.ValorAdBlue, a.LitrosAdBlue, a.Posto FROM Viaturas_Abastecimentos a
    WHERE a.Viatura = Viatura AND a.Data >= DATE(DataInicial) AND a.Data < DATE(DataFinal) + INTERVAL 1 DAY ORDER BY a.Data;
END //

CREATE PROCEDURE getViaturasAbastecimentosEstafeta(Estafeta VARCHAR(20), DataInicial DATETIME, DataFinal DATETIME)
BEGIN
    SELECT a.Viatura, a.Operador, a.Data, a.KMs, a.Valor, a.Litros, a.ValorAdBlue, a.LitrosAdBlue, a.Posto FROM Viaturas_Abastecimentos a
    WHERE a.Operador = Estafeta AND a.Data >= DATE(DataInicial) AND a.Data < DATE(DataFinal) + INTERVAL 1 DAY ORDER BY a.Data;
END //

CREATE PROCEDURE RegistarUsoViaturas(Viatura VARCHAR(20), Operador VARCHAR(20), Data DATETIME, KMs INT, Inicio BOOLEAN)
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Viaturas v WHERE v.Matricula = Viatura) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Viatura desconhecida';
    END IF;
    INSERT INTO Viaturas_Uso (Viatura, Operador, Data, KMs, Inicio) VALUES (Viatura, Operador, Data, IFNULL(KMs, 0), IFNULL(Inicio, 0));
END //

CREATE PROCEDURE getViaturaRegistosUso(Viatura VARCHAR(20), DataInicial DATETIME, DataFinal DATETIME)
BEGIN
    SELECT u.Viatura, u.Operador, u.Data, u.KMs, u.Inicio FROM Viaturas_Uso u
    WHERE u.Viatura = Viatura AND u.Data >= DATE(DataInicial) AND u.Data < DATE(DataFinal) + INTERVAL 1 DAY ORDER BY u.Data;
END //

CREATE PROCEDURE getUsoViaturasEstafeta(Estafeta VARCHAR(20), DataInicial DATETIME, DataFinal DATETIME)
BEGIN
    SELECT u.Viatura, u.Operador, u.Data, u.KMs, u.Inicio FROM Viaturas_Uso u
    WHERE u.Operador = Estafeta AND u.Data >= DATE(DataInicial) AND u.Data < DATE(DataFinal) + INTERVAL 1 DAY ORDER BY u.Data;
END //

-- The route's type arrives by its RotaTipos name.
CREATE PROCEDURE GravarRota(umaRota TEXT)
BEGIN
    DECLARE vRota VARCHAR(10) DEFAULT ExtractValue(umaRota, '/Rota/Rota');
    IF vRota = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Rota sem código';
    END IF;
    INSERT INTO Rotas (Rota, Descricao, Tipo, Filial)
    VALUES (vRota, NULLIF(TextoXML(ExtractValue(umaRota, '/Rota/Descricao')), ''), IF(ExtractValue(umaRota, '/Rota/Tipo') = 'Entrega', 1, 0),
        NULLIF(ExtractValue(umaRota, '/Rota/Filial'), ''))
    ON DUPLICATE KEY UPDATE Descricao = VALUES(Descricao), Tipo = VALUES(Tipo), Filial = VALUES(Filial);
END //

CREATE PROCEDURE EliminarRota(Rota VARCHAR(10))
BEGIN
    DELETE FROM Rotas WHERE Rotas.Rota = Rota;
END //

CREATE PROCEDURE getRotas()
BEGIN
    SELECT r.Rota, r.Descricao, r.Tipo, r.Filial FROM Rotas r ORDER BY r.Rota;
END //

CREATE PROCEDURE getRotasTipo(Tipo INT)
BEGIN
    SELECT r.Rota, r.Descricao, r.Tipo, r.Filial FROM Rotas r WHERE r.Tipo = Tipo ORDER BY r.Rota;
END //

-- With no branch, the routes of every branch.
CREATE PROCEDURE getRotasTipoFilial(Tipo INT, Filial VARCHAR(10))
BEGIN
    SELECT r.Rota, r.Descricao, r.Tipo, r.Filial FROM Rotas r
    WHERE r.Tipo = Tipo AND (Filial IS NULL OR r.Filial = Filial) ORDER BY r.Rota;
END //

CREATE PROCEDURE getRota(Rota VARCHAR(10))
BEGIN
    SELECT r.Rota, r.Descricao, r.Tipo, r.Filial FROM Rotas r WHERE r.Rota = Rota;
END //

CREATE PROCEDURE getTaxasCombustivel()
BEGIN
    SELECT t.Data, t.Servico, t.Taxa FROM Taxas_Combustivel t ORDER BY t.Data DESC, t.Servico;
END //

-- The rates in force on a day: those of the last date up to it.
CREATE PROCEDURE getTaxasCombustivelData(Data DATETIME)
BEGIN
    SELECT t.Data, t.Servico, t.Taxa FROM Taxas_Combustivel t
    WHERE t.Data = (SELECT MAX(d.Data) FROM Taxas_Combustivel_Datas d WHERE d.Data <= DATE(Data)) ORDER BY t.Servico;
END //

CREATE PROCEDURE getUltimasTaxasCombustivelData()
BEGIN
    SELECT t.Data, t.Servico, t.Taxa FROM Taxas_Combustivel t
    WHERE t.Data = (SELECT MAX(d.Data) FROM Taxas_Combustivel_Datas d) ORDER BY t.Servico;
END //

CREATE PROCEDURE getTaxasCombustivelDatas()
BEGIN
    SELECT d.Data, d.ValorGasoleoReferencia FROM Taxas_Combustivel_Datas d ORDER BY d.Data DESC;
END //

CREATE PROCEDURE EliminarTaxasData(Data DATETIME, Operador VARCHAR(20))
BEGIN
    DELETE FROM Taxas_Combustivel WHERE Taxas_Combustivel.Data = DATE(Data);
    DELETE FROM Taxas_Combustivel_Datas WHERE Taxas_Combustivel_Datas.Data = DATE(Data);
END //

-- Replaces the rates of the date (ArrayOfTaxaCombustivel) and its diesel reference price.
CREATE PROCEDURE InserirTaxasCombustivel(Data DATETIME, Taxas TEXT, Operador VARCHAR(20), ValorGasoleoReferencia DECIMAL(10,4))
BEGIN
    DECLARE i INT DEFAULT 1;
    DELETE FROM Taxas_Combustivel WHERE Taxas_Combustivel.Data = DATE(Data);
    INSERT INTO Taxas_Combustivel_Datas (Data, ValorGasoleoReferencia, Operador) VALUES (DATE(Data), IFNULL(ValorGasoleoReferencia, 0), Operador)
    ON DUPLICATE KEY UPDATE ValorGasoleoReferencia = VALUES(ValorGasoleoReferencia), Operador = VALUES(Operador);
    WHILE i <= ExtractValue(Taxas, 'count(/ArrayOfTaxaCombustivel/TaxaCombustivel)') DO
        INSERT INTO Taxas_Combustivel (Data, Servico, Taxa)
        VALUES (DATE(Data), ExtractValue(Taxas, '/ArrayOfTaxaCombustivel/TaxaCombustivel[$i]/Servico'),
            ExtractValue(Taxas, '/ArrayOfTaxaCombustivel/TaxaCombustivel[$i]/Taxa'));
        SET i = i + 1;
    END WHILE;
END //

-- The rates in force on the day, then its diesel reference price.
CREATE PROCEDURE getTaxasCombustiveleReferenciaGasoleoData(Data DATETIME)
BEGIN
    DECLARE vData DATETIME DEFAULT (SELECT MAX(d.Data) FROM Taxas_Combustivel_Datas d WHERE d.Data <= DATE(Data));
    SELECT t.Data, t.Servico, t.Taxa FROM Taxas_Combustivel t WHERE t.Data = vData ORDER BY t.Servico;
    SELECT d.ValorGasoleoReferencia FROM Taxas_Combustivel_Datas d WHERE d.Data = vData;
END //

-- The latest rates, their diesel reference price and their date.
CREATE PROCEDURE getUltimasTaxasCombustiveleReferenciaGasoleoData()
BEGIN
    DECLARE vData DATETIME DEFAULT (SELECT MAX(d.Data) FROM Taxas_Combustivel_Datas d);
    SELECT t.Data, t.Servico, t.Taxa FROM Taxas_Combustivel t WHERE t.Data = vData ORDER BY t.Servico;
    SELECT d.ValorGasoleoReferencia FROM Taxas_Combustivel_Datas d WHERE d.Data = vData;
    SELECT d.Data FROM Taxas_Combustivel_Datas d WHERE d.Data = vData;
END //

-- Saves a batch of scans (ArrayOfPicagem); returns a row (Erro, BarCode) for each one refused: no
-- barcode, or the same barcode already scanned at the same time.
CREATE PROCEDURE RegistarPicagensPDA(Picagens LONGTEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE vBarcode VARCHAR(70);
    DECLARE vData DATETIME;
    CREATE TEMPORARY TABLE IF NOT EXISTS Picagens_Erros (Erro VARCHAR(100), BarCode VARCHAR(70));
    DELETE FROM Picagens_Erros;
    WHILE i <= ExtractValue(Picagens, 'count(/ArrayOfPicagem/Picagem)') DO
        SET vBarcode = TextoXML(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/Barcode'));
        SET vData = CAST(LEFT(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/Data'), 19) AS DATETIME);
        IF vBarcode = '' THEN
            INSERT INTO Picagens_Erros (Erro, BarCode) VALUES ('Picagem sem código de barras', vBarcode);
        ELSEIF EXISTS (SELECT 1 FROM Picagens p WHERE p.Barcode = vBarcode AND p.Data = vData) THEN
            INSERT INTO Picagens_Erros (Erro, BarCode) VALUES ('Picagem repetida', vBarcode);
        ELSE
            INSERT INTO Picagens (Barcode, Operador, Estado, Data, Localizacao, SessaoPicagem)
            VALUES (vBarcode, NULLIF(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/Operador'), ''),
                NULLIF(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/Estado'), ''), vData,
                NULLIF(TextoXML(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/Localizacao')), ''),
                NULLIF(ExtractValue(Picagens, '/ArrayOfPicagem/Picagem[$i]/SessaoPicagem'), ''));
        END IF;
        SET i = i + 1;
    END WHILE;
    SELECT e.Erro, e.BarCode FROM Picagens_Erros e;
    DROP TEMPORARY TABLE Picagens_Erros;
END //

-- Of the given barcodes (ArrayOfString), those scanned between the two times.
CREATE PROCEDURE VerificarBarCodePicagem(BarCodes LONGTEXT, DataInicio DATETIME, DataFim DATETIME)
BEGIN
    DECLARE i INT DEFAULT 1;
    CREATE TEMPORARY TABLE IF NOT EXISTS Picagens_Verificar (BarCode VARCHAR(70));
    DELETE FROM Picagens_Verificar;
    WHILE i <= ExtractValue(BarCodes, 'count(/ArrayOfString/string)') DO
        INSERT INTO Picagens_Verificar (BarCode) VALUES (TextoXML(ExtractValue(BarCodes, '/ArrayOfString/string[$i]')));
        SET i = i + 1;
    END WHILE;
    SELECT DISTINCT v.BarCode FROM Picagens_Verificar v
    WHERE EXISTS (SELECT 1 FROM Picagens p WHERE p.Barcode = v.BarCode AND p.Data BETWEEN DataInicio AND DataFim)
    ORDER BY v.BarCode;
    DROP TEMPORARY TABLE Picagens_Verificar;
END //

-- Opens a session and returns its key as text.
CREATE PROCEDURE InsertSessaoPicagem(Operador VARCHAR(20), Empresa VARCHAR(10), Filial VARCHAR(10))
BEGIN
    DECLARE vSessao VARCHAR(36) DEFAULT UUID();
    INSERT INTO Sessoes_Picagem (Sessao, Operador, Empresa, Filial, Data) VALUES (vSessao, Operador, Empresa, Filial, NOW());
    SELECT vSessao AS Sessao;
END //

-- A box goes only to an open session; scanned again, it stays once.
CREATE PROCEDURE InsertSessaoPicagemCaixa(Sessao VARCHAR(36), Serie VARCHAR(5), Carta_Porte INT, Pacote SMALLINT)
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Sessoes_Picagem s WHERE s.Sessao = Sessao AND s.Fechada = 0) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Sessão de picagem desconhecida ou fechada';
    END IF;
    INSERT INTO Sessoes_Picagem_Caixas (Sessao, Serie, Carta_Porte, Pacote, Data) VALUES (Sessao, Serie, Carta_Porte, Pacote, NOW())
    ON DUPLICATE KEY UPDATE Data = VALUES(Data);
END //

CREATE PROCEDURE InsertSessaoPicagemErro(Sessao VARCHAR(36), Tipo VARCHAR(20), Erro TEXT)
BEGIN
    INSERT INTO Sessoes_Picagem_Erros (Sessao, Tipo, Erro, Data) VALUES (Sessao, Tipo, Erro, NOW());
END //

-- Records one scan, within a session when one is given; a scan with no barcode, or for a session
-- that is unknown or closed, is refused.
CREATE PROCEDURE RegistarSessaoPicagemLeitura(Barcode VARCHAR(70), Operador VARCHAR(20), Estado VARCHAR(10), Data DATETIME,
    Localizacao VARCHAR(50), SessaoPicagem VARCHAR(36))
BEGIN
    IF IFNULL(Barcode, '') = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Picagem sem código de barras';
    END IF;
    IF SessaoPicagem IS NOT NULL AND NOT EXISTS (SELECT 1 FROM Sessoes_Picagem s WHERE s.Sessao = SessaoPicagem AND s.Fechada = 0) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Sessão de picagem desconhecida ou fechada';
    END IF;
    INSERT INTO Picagens (Barcode, Operador, Estado, Data, Localizacao, SessaoPicagem)
    VALUES (Barcode, Operador, Estado, IFNULL(Data, NOW()), Localizacao, SessaoPicagem);
END //

-- The session, its boxes, its errors and its waybills.
CREATE PROCEDURE getSessaoPicagem(Sessao VARCHAR(36))
BEGIN
    SELECT s.Sessao, s.Operador, s.Empresa, s.Filial, s.Data, s.Fechada FROM Sessoes_Picagem s WHERE s.Sessao = Sessao;
    SELECT c.Sessao, c.Serie, c.Carta_Porte, c.Pacote FROM Sessoes_Picagem_Caixas c WHERE c.Sessao = Sessao ORDER BY c.Serie, c.Carta_Porte, c.Pacote;
    SELECT e.Sessao, e.Tipo, e.Erro FROM Sessoes_Picagem_Erros e WHERE e.Sessao = Sessao ORDER BY e.Linha;
    SELECT DISTINCT c.Serie, c.Carta_Porte FROM Sessoes_Picagem_Caixas c WHERE c.Sessao = Sessao ORDER BY c.Serie, c.Carta_Porte;
END //

-- With no branch, the sessions of every branch.
CREATE PROCEDURE getSessoesPicagemEmpresaAbertas(Empresa VARCHAR(10), Filial VARCHAR(10))
BEGIN
    SELECT s.Sessao, s.Operador, s.Empresa, s.Filial, s.Data, s.Fechada FROM Sessoes_Picagem s
    WHERE s.Fechada = 0 AND s.Empresa = Empresa AND (Filial IS NULL OR s.Filial = Filial) ORDER BY s.Data;
END //

-- No company, day or branch means any.
CREATE PROCEDURE getSessoesPicagem(Empresa VARCHAR(10), Dia DATETIME, Filial VARCHAR(10))
BEGIN
    SELECT s.Sessao, s.Operador, s.Empresa, s.Filial, s.Data, s.Fechada FROM Sessoes_Picagem s
    WHERE (Empresa IS NULL OR s.Empresa = Empresa) AND (Dia IS NULL OR DATE(s.Data) = DATE(Dia))
        AND (Filial IS NULL OR s.Filial = Filial)
    ORDER BY s.Data;
END //

CREATE PROCEDURE FecharSessaoPicagem(Sessao VARCHAR(36))
BEGIN
    UPDATE Sessoes_Picagem s SET s.Fechada = 1, s.DataFecho = NOW() WHERE s.Sessao = Sessao AND s.Fechada = 0;
END //

-- The waybill is its Serie and number joined ("A123"); its boxes leave the session.
CREATE PROCEDURE EliminarSessaoPicagemCartaPorte(SessaoPicagem VARCHAR(36), CartaPorte VARCHAR(20), Operador VARCHAR(20))
BEGIN
    DELETE FROM Sessoes_Picagem_Caixas WHERE Sessoes_Picagem_Caixas.Sessao = SessaoPicagem
        AND CONCAT(Sessoes_Picagem_Caixas.Serie, Sessoes_Picagem_Caixas.Carta_Porte) = CartaPorte;
    INSERT INTO Sessoes_Picagem_Eliminacoes (Sessao, CartaPorte, Operador, Data) VALUES (SessaoPicagem, CartaPorte, Operador, NOW());
END //

CREATE PROCEDURE getTasks()
BEGIN
    SELECT t.Id, t.Tipo, t.Data, t.Estado, t.Erro FROM TransTalk_Tasks t WHERE t.Estado <> 4 ORDER BY t.Data;
END //

-- Saves the task (Task): a new one when its Id is not known, or when it has none.
CREATE PROCEDURE GravarTransTalkTask(task TEXT)
BEGIN
    DECLARE vId CHAR(36) DEFAULT NULLIF(ExtractValue(task, '/Task/Id'), '00000000-0000-0000-0000-000000000000');
    DECLARE vData VARCHAR(19) DEFAULT NULLIF(LEFT(ExtractValue(task, '/Task/Data'), 19), '0001-01-01T00:00:00');
    INSERT INTO TransTalk_Tasks (Id, Tipo, Data, Estado, Erro)
    VALUES (IFNULL(vId, UUID()), NULLIF(ExtractValue(task, '/Task/Tipo'), ''), IFNULL(CAST(vData AS DATETIME), NOW()),
        IFNULL(NULLIF(ExtractValue(task, '/Task/Estado'), ''), 0), NULLIF(TextoXML(ExtractValue(task, '/Task/Erro')), ''))
    ON DUPLICATE KEY UPDATE Tipo = VALUES(Tipo), Data = VALUES(Data), Estado = VALUES(Estado), Erro = VALUES(Erro);
END //

CREATE PROCEDURE RegistarInicioTask(ID CHAR(36))
BEGIN
    UPDATE TransTalk_Tasks t SET t.Estado = 1, t.DataInicio = NOW(), t.DataFim = NULL, t.Erro = NULL WHERE t.Id = ID;
END //

-- With no error the task is done, else it failed.
CREATE PROCEDURE RegistarResultadoTask(ID CHAR(36), Erro TEXT)
BEGIN
    UPDATE TransTalk_Tasks t SET t.Estado = IF(Erro IS NULL, 2, 3), t.Erro = Erro, t.DataFim = NOW() WHERE t.Id = ID;
END //

-- Pending: due by the end of the day and neither finished, failed nor archived. No state or type
-- means any.
CREATE PROCEDURE getTasksPendentes(Dia DATETIME, Estado INT, Tipo VARCHAR(30))
BEGIN
    SELECT t.Id, t.Tipo, t.Data, t.Estado, t.Erro FROM TransTalk_Tasks t
    WHERE t.Estado IN (0, 1) AND t.Data < DATE(Dia) + INTERVAL 1 DAY
        AND (Estado IS NULL OR t.Estado = Estado) AND (Tipo IS NULL OR t.Tipo = Tipo)
    ORDER BY t.Data;
END //

CREATE PROCEDURE getTransTalkTasksDia(Dia DATETIME, Estado INT, Tipo VARCHAR(30))
BEGIN
    SELECT t.Id, t.Tipo, t.Data, t.Estado, t.Erro FROM TransTalk_Tasks t
    WHERE DATE(t.Data) = DATE(Dia) AND (Estado IS NULL OR t.Estado = Estado) AND (Tipo IS NULL OR t.Tipo = Tipo)
    ORDER BY t.Data;
END //

CREATE PROCEDURE ResetTransTalkTask(Id CHAR(36), Operador VARCHAR(20))
BEGIN
    UPDATE TransTalk_Tasks t SET t.Estado = 0, t.DataInicio = NULL, t.DataFim = NULL, t.Erro = NULL, t.Operador = Operador WHERE t.Id = Id;
    INSERT INTO TransTalk_Registos (ID, Acao, Operador, Data) VALUES (Id, 'Reset', Operador, NOW());
END //

CREATE PROCEDURE ArquivarTransTalkTask(Id CHAR(36), Operador VARCHAR(20))
BEGIN
    UPDATE TransTalk_Tasks t SET t.Estado = 4, t.Operador = Operador WHERE t.Id = Id;
    INSERT INTO TransTalk_Registos (ID, Acao, Operador, Data) VALUES (Id, 'Arquivar', Operador, NOW());
END //

-- Makes today's task of each schedule whose hour has come and that has none yet today.
CREATE PROCEDURE AgendarTasks()
BEGIN
    INSERT INTO TransTalk_Tasks (Id, Tipo, Agendamento, Data, Estado)
    SELECT UUID(), a.Tipo, a.ID, TIMESTAMP(CURDATE(), TIME(a.Hora)), 0 FROM TransTalk_Agendamentos a
    WHERE TIME(a.Hora) <= CURTIME()
        AND NOT EXISTS (SELECT 1 FROM TransTalk_Tasks t WHERE t.Agendamento = a.ID AND DATE(t.Data) = CURDATE());
END //

CREATE PROCEDURE getTransTalkTipos()
BEGIN
    SELECT t.Tipo, t.Descricao FROM TransTalk_Tipos t ORDER BY t.Descricao;
END //

-- Queues billing finalisation as a task for now.
CREATE PROCEDURE FinalizarFaturacao(Operador VARCHAR(20))
BEGIN
    INSERT INTO TransTalk_Tasks (Id, Tipo, Data, Estado, Operador) VALUES (UUID(), 'FinalizarFaturacao', NOW(), 0, Operador);
END //

CREATE PROCEDURE EnviarSMS(Telefone VARCHAR(20), Mensagem TEXT)
BEGIN
    INSERT INTO SMS_Fila (Telefone, Mensagem, Data) VALUES (Telefone, Mensagem, NOW());
END //

-- No type means every schedule.
CREATE PROCEDURE getTasksSchedule(Tipo VARCHAR(30))
BEGIN
    SELECT a.ID, a.Tipo, a.Descricao, a.Hora FROM TransTalk_Agendamentos a
    WHERE Tipo IS NULL OR a.Tipo = Tipo ORDER BY TIME(a.Hora), a.Tipo;
END //

-- Saves the schedule (TalkSchedule): a new one when its ID is not known, or when it has none.
CREATE PROCEDURE GravarTransTalkSchedule(task TEXT)
BEGIN
    DECLARE vID CHAR(36) DEFAULT NULLIF(ExtractValue(task, '/TalkSchedule/ID'), '00000000-0000-0000-0000-000000000000');
    INSERT INTO TransTalk_Agendamentos (ID, Tipo, Descricao, Hora)
    VALUES (IFNULL(vID, UUID()), ExtractValue(task, '/TalkSchedule/Tipo'), NULLIF(TextoXML(ExtractValue(task, '/TalkSchedule/Descricao')), ''),
        CAST(LEFT(ExtractValue(task, '/TalkSchedule/Hora'), 19) AS DATETIME))
    ON DUPLICATE KEY UPDATE Tipo = VALUES(Tipo), Descricao = VALUES(Descricao), Hora = VALUES(Hora);
END //

-- Makes the schedule's task now; an unknown schedule is refused.
CREATE PROCEDURE ExecutarTransTalkSchedule(ID CHAR(36), Operador VARCHAR(20))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM TransTalk_Agendamentos a WHERE a.ID = ID) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Agendamento desconhecido';
    END IF;
    INSERT INTO TransTalk_Tasks (Id, Tipo, Agendamento, Data, Estado, Operador)
    SELECT UUID(), a.Tipo, a.ID, NOW(), 0, Operador FROM TransTalk_Agendamentos a WHERE a.ID = ID;
    INSERT INTO TransTalk_Registos (ID, Acao, Operador, Data) VALUES (ID, 'Executar', Operador, NOW());
END //

CREATE PROCEDURE DuplicarTransTalkSchedule(ID CHAR(36), Operador VARCHAR(20))
BEGIN
    DECLARE vNovo CHAR(36) DEFAULT UUID();
    INSERT INTO TransTalk_Agendamentos (ID, Tipo, Descricao, Hora)
    SELECT vNovo, a.Tipo, a.Descricao, a.Hora FROM TransTalk_Agendamentos a WHERE a.ID = ID;
    INSERT INTO TransTalk_Registos (ID, Acao, Operador, Data) VALUES (vNovo, 'Duplicar', Operador, NOW());
END //

CREATE PROCEDURE EliminarTransTalkSchedule(ID CHAR(36), Operador VARCHAR(20))
BEGIN
    DELETE FROM TransTalk_Agendamentos WHERE TransTalk_Agendamentos.ID = ID;
    INSERT INTO TransTalk_Registos (ID, Acao, Operador, Data) VALUES (ID, 'Eliminar', Operador, NOW());
END //

DELIMITER ;
