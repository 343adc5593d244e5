-- Waybill follow-up: the operators' follow-up lists, COD and DAC remittance to the clients,
-- insurance, numbering and validation, hand-over to external carriers, waybill requests
-- (PedidosCartaPorte) and export requests to partner carriers (PedidosExportacao).

-- A customer's address and contacts, as the follow-up lists show them.
ALTER TABLE Utilizadores
    ADD COLUMN IF NOT EXISTS Morada VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Codigo_Postal VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS Localidade VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS Telefone VARCHAR(30) NULL,
    ADD COLUMN IF NOT EXISTS Email VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Contacto VARCHAR(100) NULL;

-- Seguro_Registado: the insurance was placed (Seguro_Interno: with the house's own policy).
ALTER TABLE Cartas_Porte
    ADD COLUMN IF NOT EXISTS Seguro_Registado BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Seguro_Interno BOOLEAN NOT NULL DEFAULT 0;

-- Data_Envio: when the batch ID_Envio was sent to the client; Data_Email: when it was e-mailed.
ALTER TABLE Cartas_Porte_CODs
    ADD COLUMN IF NOT EXISTS Data_Envio DATETIME NULL,
    ADD COLUMN IF NOT EXISTS Data_Email DATETIME NULL;

ALTER TABLE Cartas_Porte_DACs
    ADD COLUMN IF NOT EXISTS Data_Envio DATETIME NULL;

-- The last number reserved (getCartaPorteNextNumber) or taken (Inserir_Carta_Porte,
-- InserirCartasPorteUPS) in each series.
ALTER TABLE Series
    ADD COLUMN IF NOT EXISTS Ultimo_Numero INT NOT NULL DEFAULT 0;

-- Waybill requests sent by the customers, with their two addresses (Moradas); a request is
-- pending until converted into a waybill (Convertido), or its conversion failed (ErroExportacao).
CREATE TABLE PedidosCartaPorte (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Cliente VARCHAR(20) NULL,
    CartaPorte VARCHAR(20) NULL,
    Referencia VARCHAR(50) NULL,
    Servico VARCHAR(10) NULL,
    MoradaRemetente CHAR(36) NULL,
    MoradaDestinatario CHAR(36) NULL,
    COD DECIMAL(12,2) NOT NULL DEFAULT 0,
    DAC BOOLEAN NOT NULL DEFAULT 0,
    Observacoes VARCHAR(255) NULL,
    TipoPacote VARCHAR(10) NULL,
    DescricaoVolumes VARCHAR(255) NULL,
    NCaixas INT NOT NULL DEFAULT 0,
    PesoTotal DECIMAL(10,3) NOT NULL DEFAULT 0,
    Comprimento DECIMAL(10,2) NOT NULL DEFAULT 0,
    Largura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Altura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Convertido BOOLEAN NOT NULL DEFAULT 0,
    ErroExportacao TEXT NULL
);

-- Export requests to a partner carrier (Modelo: the carrier's format) and their waybills;
-- Data_Envio is set once sent, ErrosExportacao when the sending failed.
CREATE TABLE PedidosExportacao (
    PedidoExportacao BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Modelo VARCHAR(20) NULL,
    Nome VARCHAR(100) NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Data_Envio DATETIME NULL,
    ErrosExportacao TEXT NULL
);

CREATE TABLE PedidosExportacao_Cartas_Porte (
    PedidoExportacao BIGINT NOT NULL,
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    PRIMARY KEY (PedidoExportacao, Carta_Porte, Serie)
);

-- A waybill as the follow-up lists read it: its columns, its customer's (Filial is the
-- customer's), its service's name and company, and Incidencia when a state of its history is an
-- incident.
CREATE VIEW vSeguimento_Cartas_Porte AS
SELECT CAST(c.ID AS VARCHAR(36)) AS ID, c.Carta_Porte, c.Serie, c.CartaPorte, c.Utilizador, c.Cliente, c.Servico, c.De,
    c.NomeRemetente, c.TelefoneRemetente, c.Morada1Remetente, c.Morada2Remetente, c.CodigoPostalRemetente, c.CidadeRemetente,
    c.PaisRemetente, c.USA_EstadoRemetente, c.Para, c.NomeDestinatario, c.TelefoneDestinatario, c.Morada1Destinatario,
    c.Morada2Destinatario, c.CodigoPostalDestinatario, c.CidadeDestinatario, c.PaisDestinatario, c.USA_EstadoDestinatario,
    c.Tipo_Destinatario, c.Contra_Reembolso, c.Valor, c.Contra_Reembolso_Valor, c.Contra_Reembolso_Percentagem, c.paga_observacoes,
    c.Empresa_Externa, c.Num_Carta_Porte_Ext, c.Servico_Ext, c.Total_Pacotes, c.Total_Kgs, c.Relacao, c.Taxa_Combustivel,
    c.Taxa_Combustivel_Desconto, c.Total, c.Data, c.Estado, c.Hora_Fecho, c.validacao, c.Tipo, c.Pri_NumDoc, c.Pri_TipoDoc,
    c.Pri_Serie, c.Pri_Filial, c.Tipo_Pacote, c.Pedido_Documento, c.Pedido_Documento_Observacoes, c.Forma_Irregular,
    c.Valor_Forma_Irregular, c.Seguro, c.Valor_Mercadoria, c.Seguro_Valor, c.Seguro_Desconto, c.Recolha_Entrega, c.Recolha_Pacotes,
    c.Seguimento_Observacoes, c.Erro_Faturacao, c.ReferenciaCliente, c.AcompanhamentoManual, c.EntregaSabado, c.CartaPorteRecolha,
    c.N_Recolha, c.Data_Recolha AS DataRecolha, c.Recolha_Efetuada AS Recolhida, c.TrackingURL, c.CodigoAT, c.CentroCustos,
    u.Username, u.Nome, u.Morada, u.Codigo_Postal, u.Localidade, u.Pais, u.Telefone, u.Email, u.Contacto, u.Filial,
    s.Nome AS ServicoNome, s.Empresa,
    EXISTS (SELECT 1 FROM Cartas_Porte_Estados e JOIN Incidencias i ON i.Estado = e.Estado
            WHERE e.Carta_Porte = c.Carta_Porte AND e.Serie = c.Serie) AS Incidencia
FROM Cartas_Porte c
JOIN Utilizadores u ON u.Username = c.Cliente
LEFT JOIN Servicos s ON s.Servico = c.Servico;

-- A COD or DAC row as the remittance lists read it, with its waybill and customer.
CREATE VIEW vSeguimento_CODs AS
SELECT u.Username, u.Nome AS Nome_Cliente, d.Carta_Porte, d.Serie, c.Data, s.Nome, c.NomeRemetente, c.NomeDestinatario,
    c.CidadeDestinatario, IFNULL(d.Valor, c.Valor) AS Valor, d.Data_Entrada, d.Meio_Pagamento_Entrada, d.Meio_Pagamento_Saida,
    d.Caso, d.Observacoes, d.Documento_Assinado, d.Data_Entrega_Cliente, d.Assinatura, c.Pedido_Documento_Observacoes,
    c.Num_Carta_Porte_Ext, d.ID_Envio, d.Data_Envio, d.Data_Email, s.Empresa
FROM Cartas_Porte_CODs d
JOIN Cartas_Porte c ON c.Carta_Porte = d.Carta_Porte AND c.Serie = d.Serie
LEFT JOIN Utilizadores u ON u.Username = c.Cliente
LEFT JOIN Servicos s ON s.Servico = c.Servico;

CREATE VIEW vSeguimento_DACs AS
SELECT u.Username, u.Nome AS Nome_Cliente, d.Carta_Porte, d.Serie, c.Data, s.Nome, c.NomeRemetente, c.NomeDestinatario,
    c.CidadeDestinatario, c.Valor, d.Data_Entrada, d.Caso, d.Observacoes, d.Documento_Assinado, d.Data_Entrega_Cliente,
    d.Assinatura, c.Pedido_Documento_Observacoes, c.Pedido_Documento_Observacoes AS DAC, d.ID_Envio, d.Data_Envio, s.Empresa
FROM Cartas_Porte_DACs d
JOIN Cartas_Porte c ON c.Carta_Porte = d.Carta_Porte AND c.Serie = d.Serie
LEFT JOIN Utilizadores u ON u.Username = c.Cliente
LEFT JOIN Servicos s ON s.Servico = c.Servico;

DELIMITER //

-- Follow-up lists ---------------------------------------------------------------------------

-- Waybills still on their way (neither delivered nor cancelled), by service, date and company;
-- then their packages, Expedicao being the waybill's ID.
CREATE PROCEDURE ver_Cartas_Porte_Seguimento(Servico VARCHAR(10), Data_Inicio DATETIME, Data_Fim DATETIME, Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_Cartas_Porte v
    WHERE IFNULL(v.Estado, '') NOT IN ('Entregue', 'Anulada')
      AND (Servico IS NULL OR v.Servico = Servico) AND (Empresa IS NULL OR v.Empresa = Empresa)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY v.Username, v.Data;
    SELECT v.ID AS Expedicao, p.* FROM vSeguimento_Cartas_Porte v
    JOIN Cartas_Porte_Pacotes p ON p.Carta_Porte = v.Carta_Porte AND p.Serie = v.Serie
    WHERE IFNULL(v.Estado, '') NOT IN ('Entregue', 'Anulada')
      AND (Servico IS NULL OR v.Servico = Servico) AND (Empresa IS NULL OR v.Empresa = Empresa)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY p.Carta_Porte, p.Id_Pacote;
END //

-- The same, for the waybills a complaint was made about (a 'Reclamada' state in their history).
CREATE PROCEDURE ver_Cartas_Porte_Seguimento_Reclamadas(Servico VARCHAR(10), Data_Inicio DATETIME, Data_Fim DATETIME, Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_Cartas_Porte v
    WHERE IFNULL(v.Estado, '') NOT IN ('Entregue', 'Anulada')
      AND EXISTS (SELECT 1 FROM Cartas_Porte_Estados e WHERE e.Carta_Porte = v.Carta_Porte AND e.Serie = v.Serie AND e.Estado = 'Reclamada')
      AND (Servico IS NULL OR v.Servico = Servico) AND (Empresa IS NULL OR v.Empresa = Empresa)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY v.Username, v.Data;
    SELECT v.ID AS Expedicao, p.* FROM vSeguimento_Cartas_Porte v
    JOIN Cartas_Porte_Pacotes p ON p.Carta_Porte = v.Carta_Porte AND p.Serie = v.Serie
    WHERE IFNULL(v.Estado, '') NOT IN ('Entregue', 'Anulada')
      AND EXISTS (SELECT 1 FROM Cartas_Porte_Estados e WHERE e.Carta_Porte = v.Carta_Porte AND e.Serie = v.Serie AND e.Estado = 'Reclamada')
      AND (Servico IS NULL OR v.Servico = Servico) AND (Empresa IS NULL OR v.Empresa = Empresa)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY p.Carta_Porte, p.Id_Pacote;
END //

-- One customer's waybills (all customers' when Cliente is NULL) in the dates, then their packages
-- by the waybill's ID.
CREATE PROCEDURE ver_Cartas_Porte_Seguimento_Cliente(Cliente VARCHAR(20), Data_Inicio DATETIME, Data_Fim DATETIME)
BEGIN
    SELECT v.* FROM vSeguimento_Cartas_Porte v
    WHERE (Cliente IS NULL OR v.Cliente = Cliente)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY v.ServicoNome, v.Data;
    SELECT v.ID, p.Id_Pacote, p.Tipo_Pacote, p.Descricao, p.Peso, p.Comprimento, p.Largura, p.Altura, p.Preco, p.PesoV,
        p.Carta_Porte_Ext, p.Estado
    FROM vSeguimento_Cartas_Porte v
    JOIN Cartas_Porte_Pacotes p ON p.Carta_Porte = v.Carta_Porte AND p.Serie = v.Serie
    WHERE (Cliente IS NULL OR v.Cliente = Cliente)
      AND (Data_Inicio IS NULL OR v.Data >= Data_Inicio) AND (Data_Fim IS NULL OR v.Data <= Data_Fim)
    ORDER BY p.Carta_Porte, p.Id_Pacote;
END //

CREATE PROCEDURE Alterar_CP_Seguimento_Observacoes(ID CHAR(36), Seguimento_Observacoes TEXT, Erro_Faturacao BOOLEAN, AcompanhamentoManual BOOLEAN, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c
    SET c.Seguimento_Observacoes = Seguimento_Observacoes, c.Erro_Faturacao = IFNULL(Erro_Faturacao, 0),
        c.AcompanhamentoManual = IFNULL(AcompanhamentoManual, 0), c.Operador = Operador
    WHERE c.ID = ID;
END //

-- Open waybills: the customer's day not closed yet, not cancelled.
CREATE PROCEDURE ver_Cartas_Porte_Clientes_Abertas()
BEGIN
    SELECT v.* FROM vSeguimento_Cartas_Porte v
    WHERE v.Hora_Fecho IS NULL AND IFNULL(v.Estado, '') <> 'Anulada'
    ORDER BY v.Username, v.Data;
END //

-- Waybills waiting at the depot for the addressee to collect them.
CREATE PROCEDURE ver_Cartas_Porte_Cliente_EL(Empresa VARCHAR(10), Servico VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_Cartas_Porte v
    WHERE v.Estado = 'Espera Levantamento'
      AND (Empresa IS NULL OR v.Empresa = Empresa) AND (Servico IS NULL OR v.Servico = Servico)
    ORDER BY v.Username, v.Data;
END //

-- COD remittance ----------------------------------------------------------------------------

-- CODs not yet sent back to the client.
CREATE PROCEDURE Ver_Cartas_Porte_CODs_Abertas(Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_CODs v
    WHERE v.ID_Envio IS NULL AND (Empresa IS NULL OR v.Empresa = Empresa)
    ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

-- CODs sent back whose signed document has not come in.
CREATE PROCEDURE Ver_Cartas_Porte_CODs_Falta_Assinatura(Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_CODs v
    WHERE v.ID_Envio IS NOT NULL AND v.Documento_Assinado = 0 AND (Empresa IS NULL OR v.Empresa = Empresa)
    ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE Alterar_Cartas_Porte_COD(Carta_Porte INT, Serie VARCHAR(10), Data_Entrada DATETIME, Meio_Pagamento_Entrada VARCHAR(20), Meio_Pagamento_Saida VARCHAR(20), Caso VARCHAR(50), Observacoes VARCHAR(255), Documento_Assinado BOOLEAN, Data_Entrega_Cliente DATETIME, Assinatura VARCHAR(100), Valor DECIMAL(12,2))
BEGIN
    UPDATE Cartas_Porte_CODs d
    SET d.Data_Entrada = Data_Entrada, d.Meio_Pagamento_Entrada = Meio_Pagamento_Entrada, d.Meio_Pagamento_Saida = Meio_Pagamento_Saida,
        d.Caso = Caso, d.Observacoes = Observacoes, d.Documento_Assinado = IFNULL(Documento_Assinado, 0),
        d.Data_Entrega_Cliente = Data_Entrega_Cliente, d.Assinatura = Assinatura, d.Valor = Valor
    WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

-- Puts a COD in the sending ID_Envio.
CREATE PROCEDURE Registo_Envio_Cartas_Portes_CODs(ID_Envio CHAR(36), Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    UPDATE Cartas_Porte_CODs d SET d.ID_Envio = ID_Envio, d.Data_Envio = NOW()
    WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

-- The CODs chosen (XmlSerializer's ArrayOfClsCarta_Porte_CODs) go out in one new sending, by
-- e-mail; returns the sending's ID.
CREATE PROCEDURE RegistarEmailCartasPortesCODs(CartasPorte TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(CartasPorte, 'count(/ArrayOfClsCarta_Porte_CODs/clsCarta_Porte_CODs)');
    DECLARE Envio CHAR(36) DEFAULT UUID();
    WHILE i <= n DO
        UPDATE Cartas_Porte_CODs d SET d.ID_Envio = Envio, d.Data_Envio = NOW(), d.Data_Email = NOW()
        WHERE d.Carta_Porte = ExtractValue(CartasPorte, CONCAT('/ArrayOfClsCarta_Porte_CODs/clsCarta_Porte_CODs[', i, ']/Carta_Porte'))
          AND d.Serie = ExtractValue(CartasPorte, CONCAT('/ArrayOfClsCarta_Porte_CODs/clsCarta_Porte_CODs[', i, ']/Serie'));
        SET i = i + 1;
    END WHILE;
    SELECT Envio AS ID_Envio;
END //

CREATE PROCEDURE Ver_Cartas_Porte_CODs_Registadas_Carta(ID_Envio CHAR(36))
BEGIN
    SELECT v.* FROM vSeguimento_CODs v WHERE v.ID_Envio = ID_Envio ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

-- DAC remittance ----------------------------------------------------------------------------

CREATE PROCEDURE Ver_Cartas_Porte_DACs_Abertas(Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_DACs v
    WHERE v.ID_Envio IS NULL AND (Empresa IS NULL OR v.Empresa = Empresa)
    ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE Ver_Cartas_Porte_DACs_Falta_Assinatura(Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vSeguimento_DACs v
    WHERE v.ID_Envio IS NOT NULL AND v.Documento_Assinado = 0 AND (Empresa IS NULL OR v.Empresa = Empresa)
    ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE Alterar_Cartas_Porte_DAC(Carta_Porte INT, Serie VARCHAR(10), Data_Entrada DATETIME, Caso VARCHAR(50), Observacoes VARCHAR(255), Documento_Assinado BOOLEAN, Data_Entrega_Cliente DATETIME, Assinatura VARCHAR(100))
BEGIN
    UPDATE Cartas_Porte_DACs d
    SET d.Data_Entrada = Data_Entrada, d.Caso = Caso, d.Observacoes = Observacoes, d.Documento_Assinado = IFNULL(Documento_Assinado, 0),
        d.Data_Entrega_Cliente = Data_Entrega_Cliente, d.Assinatura = Assinatura
    WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

CREATE PROCEDURE Registo_Envio_Cartas_Portes_DACs(ID_Envio CHAR(36), Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    UPDATE Cartas_Porte_DACs d SET d.ID_Envio = ID_Envio, d.Data_Envio = NOW()
    WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

CREATE PROCEDURE Ver_Cartas_Porte_DACs_Registadas_Carta(ID_Envio CHAR(36))
BEGIN
    SELECT v.* FROM vSeguimento_DACs v WHERE v.ID_Envio = ID_Envio ORDER BY v.Username, v.Serie, v.Carta_Porte;
END //

-- How many DAC waybills still wait for their signed documents (guides) to come in.
CREATE PROCEDURE Ver_Numero_CP_Espera_Guias()
BEGIN
    SELECT CAST(COUNT(*) AS INT) AS Numero FROM Cartas_Porte_DACs d WHERE d.Data_Entrada IS NULL;
END //

-- Insurance ---------------------------------------------------------------------------------

-- Insured waybills whose insurance is not placed yet.
CREATE PROCEDURE ver_Cartas_Porte_Seguro()
BEGIN
    SELECT v.*, s.Nome AS ServicoNome FROM vCartas_Porte v
    JOIN Cartas_Porte c ON c.Carta_Porte = v.Carta_Porte AND c.Serie = v.Serie
    LEFT JOIN Servicos s ON s.Servico = v.Servico
    WHERE v.Seguro = 1 AND c.Seguro_Registado = 0 AND IFNULL(v.Estado, '') <> 'Anulada'
    ORDER BY v.Data;
END //

CREATE PROCEDURE Registar_Carta_Porte_Seguro(Carta_Porte INT, Serie VARCHAR(10), Interno BOOLEAN)
BEGIN
    UPDATE Cartas_Porte c SET c.Seguro_Registado = 1, c.Seguro_Interno = IFNULL(Interno, 0)
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
END //

-- Numbering and validation ------------------------------------------------------------------

-- The next number of a series, past every number reserved or used in it: the one rule of
-- getCartaPorteNextNumber, Inserir_Carta_Porte, InserirCartasPorteUPS, getCartaPorteProximoNumero
-- and Ver_Cp_Next_Cod.
CREATE FUNCTION Serie_Proximo_Numero(Serie VARCHAR(10)) RETURNS INT READS SQL DATA
    RETURN GREATEST(IFNULL((SELECT s.Ultimo_Numero FROM Series s WHERE s.Serie = Serie), 0),
        IFNULL((SELECT MAX(c.Carta_Porte) FROM Cartas_Porte c WHERE c.Serie = Serie), 0)) + 1 //

-- Reserves the next number of the series (the default series when none is given).
CREATE PROCEDURE getCartaPorteNextNumber(OUT Carta_Porte INT, INOUT Serie VARCHAR(10), OUT CartaPorte VARCHAR(20))
BEGIN
    SET Serie = IFNULL(Serie, (SELECT s.Serie FROM Series s ORDER BY s.Por_Defeito DESC, s.Serie LIMIT 1));
    SELECT Serie_Proximo_Numero(s.Serie)
    INTO Carta_Porte FROM Series s WHERE s.Serie = Serie FOR UPDATE;
    UPDATE Series s SET s.Ultimo_Numero = Carta_Porte WHERE s.Serie = Serie;
    SET CartaPorte = CONCAT(Serie, LPAD(Carta_Porte, 5, '0'));
END //

-- The branch of the waybill with that external number.
CREATE PROCEDURE getCartaPorteFilial(CartaPorte VARCHAR(50), OUT Filial VARCHAR(10))
BEGIN
    SET Filial = (SELECT c.Filial FROM Cartas_Porte c WHERE c.Num_Carta_Porte_Ext = CartaPorte LIMIT 1);
END //

-- Rejects a waybill of an unknown customer, to or from an unknown country, or whose customer
-- reference another waybill of the customer already has.
CREATE PROCEDURE ValidarCartaPorte(Carta_Porte INT, Serie VARCHAR(10), Cliente VARCHAR(20), CodigoPostalRemetente VARCHAR(20), PaisRemetente VARCHAR(3), CodigoPostalDestinatario VARCHAR(20), PaisDestinatario VARCHAR(3), ReferenciaCliente VARCHAR(50), PagamentoPortes INT, ContaTerceiros VARCHAR(20))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Utilizadores u WHERE u.Username = Cliente) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Cliente desconhecido.';
    END IF;
    IF (PaisRemetente IS NOT NULL AND NOT EXISTS (SELECT 1 FROM Paises p WHERE p.Pais = PaisRemetente))
        OR (PaisDestinatario IS NOT NULL AND NOT EXISTS (SELECT 1 FROM Paises p WHERE p.Pais = PaisDestinatario)) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'País desconhecido.';
    END IF;
    IF ReferenciaCliente IS NOT NULL AND EXISTS (SELECT 1 FROM Cartas_Porte c WHERE c.Cliente = Cliente AND c.ReferenciaCliente = ReferenciaCliente
            AND NOT (c.Carta_Porte = IFNULL(Carta_Porte, 0) AND c.Serie = IFNULL(Serie, '')) AND IFNULL(c.Estado, '') <> 'Anulada') THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Referência do cliente repetida.';
    END IF;
END //

CREATE PROCEDURE ver_serie_Por_Defeito()
BEGIN
    SELECT IFNULL((SELECT s.Serie FROM Series s WHERE s.Por_Defeito = 1 ORDER BY s.Serie LIMIT 1), '') AS Serie;
END //

-- The number the next waybill of the series gets.
CREATE PROCEDURE Ver_Cp_Next_Cod(Serie VARCHAR(10))
BEGIN
    SELECT Serie_Proximo_Numero(Serie) AS Numero;
END //

-- External carriers -------------------------------------------------------------------------

CREATE PROCEDURE AlterarCartaPorteEmpresa(CartaPorte CHAR(36), Empresa_Externa VARCHAR(10), Servico VARCHAR(20), Num_Carta_Porte_Ext VARCHAR(50), Recolha BOOLEAN, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c
    SET c.Empresa_Externa = Empresa_Externa, c.Servico_Ext = Servico, c.Num_Carta_Porte_Ext = Num_Carta_Porte_Ext,
        c.Recolha_Entrega = IFNULL(Recolha, 0), c.Operador = Operador
    WHERE c.ID = CartaPorte;
END //

CREATE PROCEDURE Alterar_Carta_Porte_Empresa_Externa(Serie VARCHAR(10), Carta_Porte INT, Empresa_Externa VARCHAR(10), Num_Carta_Porte_Ext VARCHAR(50), Servico_Ext VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c
    SET c.Empresa_Externa = Empresa_Externa, c.Num_Carta_Porte_Ext = Num_Carta_Porte_Ext, c.Servico_Ext = Servico_Ext
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
END //

-- Correos' barcode of a package, which is its number at Correos.
CREATE PROCEDURE UpdateCPExternaCorreos(Serie VARCHAR(10), Carta_Porte VARCHAR(20), Barcode VARCHAR(50), Id_Pacote INT)
BEGIN
    UPDATE Cartas_Porte_Pacotes p SET p.BarCode = Barcode, p.Carta_Porte_Ext = Barcode
    WHERE p.Serie = Serie AND p.Carta_Porte = Carta_Porte AND p.Id_Pacote = Id_Pacote;
    UPDATE Cartas_Porte c SET c.Empresa_Externa = 'CORREOS'
    WHERE c.Serie = Serie AND c.Carta_Porte = Carta_Porte;
END //

-- Ontime carries the package under the waybill's own code and the package's number.
CREATE PROCEDURE UpdateCPExternaOntime(Serie VARCHAR(10), Carta_Porte VARCHAR(20), Id_Pacote INT)
BEGIN
    UPDATE Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie
    SET p.Carta_Porte_Ext = CONCAT(c.CartaPorte, '-', p.Id_Pacote)
    WHERE p.Serie = Serie AND p.Carta_Porte = Carta_Porte AND p.Id_Pacote = Id_Pacote;
    UPDATE Cartas_Porte c SET c.Empresa_Externa = 'ONTIME'
    WHERE c.Serie = Serie AND c.Carta_Porte = Carta_Porte;
END //

-- Waybill requests --------------------------------------------------------------------------

CREATE PROCEDURE InserirPedidoCartaPorte(Cliente VARCHAR(20), CartaPorte VARCHAR(20), Referencia VARCHAR(50), Servico VARCHAR(10), MoradaRemetente CHAR(36), MoradaDestinatario CHAR(36), COD DECIMAL(12,2), DAC BOOLEAN, Observacoes VARCHAR(255), TipoPacote VARCHAR(10), DescricaoVolumes VARCHAR(255), NCaixas INT, PesoTotal DECIMAL(10,3), Comprimento DECIMAL(10,2), Largura DECIMAL(10,2), Altura DECIMAL(10,2))
BEGIN
    INSERT INTO PedidosCartaPorte (Cliente, CartaPorte, Referencia, Servico, MoradaRemetente, MoradaDestinatario, COD, DAC, Observacoes, TipoPacote, DescricaoVolumes, NCaixas, PesoTotal, Comprimento, Largura, Altura)
    VALUES (Cliente, CartaPorte, Referencia, Servico, MoradaRemetente, MoradaDestinatario, IFNULL(COD, 0), IFNULL(DAC, 0), Observacoes, TipoPacote, DescricaoVolumes, IFNULL(NCaixas, 0), IFNULL(PesoTotal, 0), IFNULL(Comprimento, 0), IFNULL(Largura, 0), IFNULL(Altura, 0));
END //

-- A request's columns, then its addresses' as MoradaRemetente<column> and MoradaDestinatario<column>.
CREATE PROCEDURE seguimentoPedidosCartaPorte(EmErro BOOLEAN)
BEGIN
    SELECT p.ID, p.Cliente, p.CartaPorte, p.Referencia, p.Servico, p.COD, p.DAC, p.Observacoes, p.TipoPacote, p.DescricaoVolumes,
        p.NCaixas, p.PesoTotal, p.Comprimento, p.Largura, p.Altura, p.ErroExportacao,
        r.Morada AS MoradaRemetenteMorada, r.Nome AS MoradaRemetenteNome, r.Contacto AS MoradaRemetenteContacto,
        r.Telefone AS MoradaRemetenteTelefone, r.Telemovel AS MoradaRemetenteTelemovel, r.Morada1 AS MoradaRemetenteMorada1,
        r.Morada2 AS MoradaRemetenteMorada2, r.CodigoPostal AS MoradaRemetenteCodigoPostal, r.Cidade AS MoradaRemetenteCidade,
        r.Pais AS MoradaRemetentePais, r.Estado AS MoradaRemetenteEstado, r.Email AS MoradaRemetenteEmail,
        d.Morada AS MoradaDestinatarioMorada, d.Nome AS MoradaDestinatarioNome, d.Contacto AS MoradaDestinatarioContacto,
        d.Telefone AS MoradaDestinatarioTelefone, d.Telemovel AS MoradaDestinatarioTelemovel, d.Morada1 AS MoradaDestinatarioMorada1,
        d.Morada2 AS MoradaDestinatarioMorada2, d.CodigoPostal AS MoradaDestinatarioCodigoPostal, d.Cidade AS MoradaDestinatarioCidade,
        d.Pais AS MoradaDestinatarioPais, d.Estado AS MoradaDestinatarioEstado, d.Email AS MoradaDestinatarioEmail
    FROM PedidosCartaPorte p
    LEFT JOIN Moradas r ON r.Morada = p.MoradaRemetente
    LEFT JOIN Moradas d ON d.Morada = p.MoradaDestinatario
    WHERE p.Convertido = 0 AND (p.ErroExportacao IS NOT NULL) = EmErro
    ORDER BY p.ID;
END //

-- Requests not converted into waybills yet, and not failed.
CREATE PROCEDURE getPedidoCartaPortePendentes()
BEGIN
    CALL seguimentoPedidosCartaPorte(0);
END //

-- Requests whose conversion failed.
CREATE PROCEDURE getPedidoCartaPortePendentesEmErro()
BEGIN
    CALL seguimentoPedidosCartaPorte(1);
END //

-- Errors as <PEDIDOS><PEDIDO><ID>i</ID><ERRO>text</ERRO></PEDIDO>...</PEDIDOS>.
CREATE PROCEDURE RegistarErrosConvercaoPedidosCartaPorte(Erros TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(Erros, 'count(/PEDIDOS/PEDIDO)');
    WHILE i <= n DO
        UPDATE PedidosCartaPorte p SET p.ErroExportacao = TextoXML(ExtractValue(Erros, CONCAT('/PEDIDOS/PEDIDO[', i, ']/ERRO')))
        WHERE p.ID = ExtractValue(Erros, CONCAT('/PEDIDOS/PEDIDO[', i, ']/ID'));
        SET i = i + 1;
    END WHILE;
END //

-- Export requests ---------------------------------------------------------------------------

-- Waybills as <CARTASPORTE><CARTAPORTE><SERIE>s</SERIE><NUMERO>n</NUMERO></CARTAPORTE>...
CREATE PROCEDURE InserirPedidoExportacao(Modelo VARCHAR(20), Nome VARCHAR(100), Operador VARCHAR(20), CartasPorte TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(CartasPorte, 'count(/CARTASPORTE/CARTAPORTE/NUMERO)');
    DECLARE Pedido BIGINT;
    INSERT INTO PedidosExportacao (Modelo, Nome, Operador) VALUES (Modelo, Nome, Operador);
    SET Pedido = LAST_INSERT_ID();
    WHILE i <= n DO
        INSERT IGNORE INTO PedidosExportacao_Cartas_Porte (PedidoExportacao, Serie, Carta_Porte)
        VALUES (Pedido, ExtractValue(CartasPorte, CONCAT('/CARTASPORTE/CARTAPORTE[NUMERO][', i, ']/SERIE')),
                ExtractValue(CartasPorte, CONCAT('/CARTASPORTE/CARTAPORTE[NUMERO][', i, ']/NUMERO')));
        SET i = i + 1;
    END WHILE;
END //

-- The request as XmlSerializer writes a PedidoExportacao, its waybills in CartasPorte.
CREATE PROCEDURE InserirPedidosExportacao(Pedido TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(Pedido, 'count(/PedidoExportacao/CartasPorte/clsCartas_Porte)');
    DECLARE Novo BIGINT;
    INSERT INTO PedidosExportacao (Modelo, Nome, Operador)
    VALUES (NULLIF(TextoXML(ExtractValue(Pedido, '/PedidoExportacao/Modelo')), ''), NULLIF(TextoXML(ExtractValue(Pedido, '/PedidoExportacao/Nome')), ''),
            NULLIF(TextoXML(ExtractValue(Pedido, '/PedidoExportacao/Operador')), ''));
    SET Novo = LAST_INSERT_ID();
    WHILE i <= n DO
        INSERT IGNORE INTO PedidosExportacao_Cartas_Porte (PedidoExportacao, Serie, Carta_Porte)
        VALUES (Novo, ExtractValue(Pedido, CONCAT('/PedidoExportacao/CartasPorte/clsCartas_Porte[', i, ']/Serie')),
                ExtractValue(Pedido, CONCAT('/PedidoExportacao/CartasPorte/clsCartas_Porte[', i, ']/Carta_Porte')));
        SET i = i + 1;
    END WHILE;
END //

-- The three sets the export lists read: the requests, their waybills, the waybills' packages.
CREATE PROCEDURE seguimentoPedidosExportacao(Filtro VARCHAR(10), Dia DATETIME)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tSeguimentoPedidos;
    CREATE TEMPORARY TABLE tSeguimentoPedidos AS
    SELECT p.PedidoExportacao FROM PedidosExportacao p
    WHERE (Filtro = 'Pendentes' AND p.Data_Envio IS NULL AND p.ErrosExportacao IS NULL)
       OR (Filtro = 'Erro' AND p.Data_Envio IS NULL AND p.ErrosExportacao IS NOT NULL)
       OR (Filtro = 'Dia' AND p.Data >= DATE(Dia) AND p.Data < DATE(Dia) + INTERVAL 1 DAY);
    SELECT p.PedidoExportacao, p.Modelo, p.Nome, p.Operador, p.ErrosExportacao FROM PedidosExportacao p
    JOIN tSeguimentoPedidos t ON t.PedidoExportacao = p.PedidoExportacao ORDER BY p.PedidoExportacao;
    SELECT l.PedidoExportacao, v.*, (c.AccessPointMoradaID IS NOT NULL) AS EntregaRecolhaMorada,
        u.Nome AS NomeCliente, s.Nome AS NomeServico
    FROM PedidosExportacao_Cartas_Porte l
    JOIN tSeguimentoPedidos t ON t.PedidoExportacao = l.PedidoExportacao
    JOIN vCartas_Porte v ON v.Carta_Porte = l.Carta_Porte AND v.Serie = l.Serie
    JOIN Cartas_Porte c ON c.Carta_Porte = l.Carta_Porte AND c.Serie = l.Serie
    LEFT JOIN Utilizadores u ON u.Username = v.Cliente
    LEFT JOIN Servicos s ON s.Servico = v.Servico
    ORDER BY l.PedidoExportacao, l.Serie, l.Carta_Porte;
    SELECT p.* FROM Cartas_Porte_Pacotes p
    WHERE EXISTS (SELECT 1 FROM PedidosExportacao_Cartas_Porte l JOIN tSeguimentoPedidos t ON t.PedidoExportacao = l.PedidoExportacao
                  WHERE l.Carta_Porte = p.Carta_Porte AND l.Serie = p.Serie)
    ORDER BY p.Serie, p.Carta_Porte, p.Id_Pacote;
    DROP TEMPORARY TABLE tSeguimentoPedidos;
END //

-- Requests still to send (emErro: those whose sending failed).
CREATE PROCEDURE getPedidosExportacaoPorExportar(emErro BOOLEAN)
BEGIN
    CALL seguimentoPedidosExportacao(IF(IFNULL(emErro, 0), 'Erro', 'Pendentes'), NULL);
END //

-- The requests made on that day.
CREATE PROCEDURE getPedidosExportacaoHistorico(Dia DATETIME)
BEGIN
    CALL seguimentoPedidosExportacao('Dia', Dia);
END //

CREATE PROCEDURE RegistarPedidoExportacaoEnvio(PedidoExportacao BIGINT)
BEGIN
    UPDATE PedidosExportacao p SET p.Data_Envio = NOW(), p.ErrosExportacao = NULL WHERE p.PedidoExportacao = PedidoExportacao;
END //

CREATE PROCEDURE setPedidosExportacaoErros(PedidoExportacao BIGINT, ErrosExportacao TEXT)
BEGIN
    UPDATE PedidosExportacao p SET p.ErrosExportacao = ErrosExportacao WHERE p.PedidoExportacao = PedidoExportacao;
END //

-- One request with the company's waybills that no request holds yet (not cancelled).
CREATE PROCEDURE ExportacaoAutomatica(Empresa VARCHAR(10))
BEGIN
    DECLARE Pedido BIGINT;
    IF EXISTS (SELECT 1 FROM Cartas_Porte c JOIN Servicos s ON s.Servico = c.Servico
               WHERE s.Empresa = Empresa AND IFNULL(c.Estado, '') <> 'Anulada'
                 AND NOT EXISTS (SELECT 1 FROM PedidosExportacao_Cartas_Porte l WHERE l.Carta_Porte = c.Carta_Porte AND l.Serie = c.Serie)) THEN
        INSERT INTO PedidosExportacao (Modelo, Nome) VALUES (Empresa, CONCAT('Exportação automática ', Empresa));
        SET Pedido = LAST_INSERT_ID();
        INSERT INTO PedidosExportacao_Cartas_Porte (PedidoExportacao, Carta_Porte, Serie)
        SELECT Pedido, c.Carta_Porte, c.Serie FROM Cartas_Porte c JOIN Servicos s ON s.Servico = c.Servico
        WHERE s.Empresa = Empresa AND IFNULL(c.Estado, '') <> 'Anulada'
          AND NOT EXISTS (SELECT 1 FROM PedidosExportacao_Cartas_Porte l WHERE l.Carta_Porte = c.Carta_Porte AND l.Serie = c.Serie);
    END IF;
END //

-- Splits a request into one request per waybill: the first waybill stays, each other one gets a
-- new request like it.
CREATE PROCEDURE SepararPedidoExportacao(Pedido BIGINT)
BEGIN
    DECLARE Numero INT;
    DECLARE Serie_CP VARCHAR(10);
    WHILE (SELECT COUNT(*) FROM PedidosExportacao_Cartas_Porte l WHERE l.PedidoExportacao = Pedido) > 1 DO
        SELECT l.Carta_Porte, l.Serie INTO Numero, Serie_CP FROM PedidosExportacao_Cartas_Porte l
        WHERE l.PedidoExportacao = Pedido ORDER BY l.Serie DESC, l.Carta_Porte DESC LIMIT 1;
        INSERT INTO PedidosExportacao (Modelo, Nome, Operador)
        SELECT p.Modelo, p.Nome, p.Operador FROM PedidosExportacao p WHERE p.PedidoExportacao = Pedido;
        UPDATE PedidosExportacao_Cartas_Porte l SET l.PedidoExportacao = LAST_INSERT_ID()
        WHERE l.PedidoExportacao = Pedido AND l.Carta_Porte = Numero AND l.Serie = Serie_CP;
    END WHILE;
END //

DELIMITER ;
