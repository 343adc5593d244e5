-- Waybills (Cartas_Porte): the waybill itself, its packages, its states (history), the COD and
-- DAC rows, extra charges, labels and the shipment addresses (Moradas) a pickup point uses.
-- Customers are users (Utilizadores, a minimal table that the users' area completes); couriers
-- and operators are plain codes.

-- The waybill, by number and series; ID is its Guid and CartaPorte its code: the series and the
-- number on five digits (CPA00012). Hora_Fecho is set when the client's day is closed; Operador
-- is the last to change it; Verificada marks it checked by the carrier's verification.
CREATE TABLE Cartas_Porte (
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    ID CHAR(36) NOT NULL DEFAULT (UUID()),
    CartaPorte VARCHAR(20) NULL,
    Utilizador VARCHAR(20) NULL,
    Cliente VARCHAR(20) NULL,
    Servico VARCHAR(10) NULL,
    De VARCHAR(20) NULL,
    NomeRemetente VARCHAR(100) NULL,
    TelefoneRemetente VARCHAR(30) NULL,
    Morada1Remetente VARCHAR(100) NULL,
    Morada2Remetente VARCHAR(100) NULL,
    CodigoPostalRemetente VARCHAR(20) NULL,
    CidadeRemetente VARCHAR(100) NULL,
    PaisRemetente VARCHAR(3) NULL,
    USA_EstadoRemetente VARCHAR(10) NULL,
    EmailRemetente VARCHAR(255) NULL,
    Para VARCHAR(20) NULL,
    NomeDestinatario VARCHAR(100) NULL,
    TelefoneDestinatario VARCHAR(30) NULL,
    Morada1Destinatario VARCHAR(100) NULL,
    Morada2Destinatario VARCHAR(100) NULL,
    CodigoPostalDestinatario VARCHAR(20) NULL,
    CidadeDestinatario VARCHAR(100) NULL,
    PaisDestinatario VARCHAR(3) NULL,
    USA_EstadoDestinatario VARCHAR(10) NULL,
    EmailDestinatario VARCHAR(255) NULL,
    Tipo_Destinatario VARCHAR(10) NULL,
    Contra_Reembolso BOOLEAN NOT NULL DEFAULT 0,
    Valor DECIMAL(12,2) NOT NULL DEFAULT 0,
    Contra_Reembolso_Valor DECIMAL(12,2) NOT NULL DEFAULT 0,
    Contra_Reembolso_Percentagem DECIMAL(12,4) NOT NULL DEFAULT 0,
    CobrancaDinheiro BOOLEAN NULL,
    paga_observacoes VARCHAR(255) NULL,
    Empresa_Externa VARCHAR(10) NULL,
    Num_Carta_Porte_Ext VARCHAR(50) NULL,
    Servico_Ext VARCHAR(20) NULL,
    Total_Pacotes INT NOT NULL DEFAULT 0,
    Total_Kgs DECIMAL(10,3) NOT NULL DEFAULT 0,
    Relacao DECIMAL(14,8) NOT NULL DEFAULT 0,
    Taxa_Combustivel DECIMAL(12,4) NOT NULL DEFAULT 0,
    Taxa_Combustivel_Desconto DECIMAL(12,4) NOT NULL DEFAULT 0,
    Total DECIMAL(12,2) NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Estado VARCHAR(50) NULL,
    Hora_Fecho DATETIME NULL,
    validacao VARCHAR(20) NULL,
    Tipo VARCHAR(10) NULL,
    Pri_NumDoc INT NULL,
    Pri_TipoDoc VARCHAR(10) NULL,
    Pri_Serie VARCHAR(10) NULL,
    Pri_Filial VARCHAR(10) NULL,
    Filial VARCHAR(10) NULL,
    FilialDestino VARCHAR(10) NULL,
    Tipo_Pacote VARCHAR(10) NULL,
    Pedido_Documento BOOLEAN NOT NULL DEFAULT 0,
    Pedido_Documento_Observacoes VARCHAR(255) NULL,
    Forma_Irregular BOOLEAN NOT NULL DEFAULT 0,
    Valor_Forma_Irregular DECIMAL(12,2) NOT NULL DEFAULT 0,
    Seguro BOOLEAN NOT NULL DEFAULT 0,
    Valor_Mercadoria DECIMAL(12,2) NOT NULL DEFAULT 0,
    Seguro_Valor DECIMAL(12,2) NOT NULL DEFAULT 0,
    Seguro_Desconto DECIMAL(12,4) NOT NULL DEFAULT 0,
    Recolha_Entrega BOOLEAN NOT NULL DEFAULT 0,
    Recolha_Pacotes INT NOT NULL DEFAULT 0,
    Recolha_Exportada BOOLEAN NOT NULL DEFAULT 0,
    Recolha_Efetuada BOOLEAN NOT NULL DEFAULT 0,
    Seguimento_Observacoes TEXT NULL,
    Erro_Faturacao BOOLEAN NOT NULL DEFAULT 0,
    AcompanhamentoManual BOOLEAN NOT NULL DEFAULT 0,
    CartaPorteRecolha VARCHAR(20) NULL,
    N_Recolha INT NULL,
    Data_Recolha DATETIME NULL,
    DataRecolhaFinal DATETIME NULL,
    DataRecolhaInicial2 DATETIME NULL,
    DataRecolhaFinal2 DATETIME NULL,
    N_Carta_Porte_Recolha VARCHAR(20) NULL,
    Data_Chegada_Recolha DATETIME NULL,
    Prova_Entrega VARCHAR(255) NULL,
    ReferenciaCliente VARCHAR(50) NULL,
    PagamentoPortes INT NOT NULL DEFAULT 1,
    ContaTerceiros VARCHAR(20) NULL,
    ContaTerceirosCodigoPostal VARCHAR(20) NULL,
    ContaTerceirosPais VARCHAR(3) NULL,
    EntregaSabado BOOLEAN NOT NULL DEFAULT 0,
    AgenciaEnvialia VARCHAR(20) NULL,
    CodigoClienteEnvialia VARCHAR(20) NULL,
    DAC BOOLEAN NOT NULL DEFAULT 0,
    PagamentoDespesasAlfandegarias INT NULL,
    PagamentoDespesasAlfandegariasConta VARCHAR(20) NULL,
    PagamentoDespesasAlfandegariasCodigoPostal VARCHAR(20) NULL,
    PagamentoDespesasAlfandegariasPais VARCHAR(3) NULL,
    ServicoFaturacao VARCHAR(10) NULL,
    DataEntregaInicial DATETIME NULL,
    DataEntregaFinal DATETIME NULL,
    GoExpressAccountCode VARCHAR(50) NULL,
    CTTExpressoAuthenticationID VARCHAR(50) NULL,
    CTTExpressoClientId VARCHAR(50) NULL,
    CTTExpressoContractId VARCHAR(50) NULL,
    CTTExpressoUserId VARCHAR(50) NULL,
    UPSCustosExpedicao BOOLEAN NOT NULL DEFAULT 0,
    CodigoAT VARCHAR(50) NULL,
    CentroCustos VARCHAR(50) NULL,
    PrecoManual DECIMAL(12,2) NOT NULL DEFAULT 0,
    PrecoManualFornecedor DECIMAL(12,2) NOT NULL DEFAULT 0,
    PrecoManualTaxaCombustivel DECIMAL(12,2) NOT NULL DEFAULT 0,
    PesoAuditado DECIMAL(10,3) NULL,
    TrackingURL VARCHAR(255) NULL,
    FemaPro BOOLEAN NOT NULL DEFAULT 0,
    Pedido_Expedicao CHAR(36) NULL,
    AccessPointID VARCHAR(50) NULL,
    AccessPointMoradaID CHAR(36) NULL,
    Verificada BOOLEAN NOT NULL DEFAULT 0,
    Operador VARCHAR(20) NULL,
    Volumetria DECIMAL(12,4) NULL,
    PRIMARY KEY (Carta_Porte, Serie),
    UNIQUE KEY (ID),
    KEY (CartaPorte)
);

-- Its packages; PesoV is the volumetric weight, Preco the package's price.
CREATE TABLE Cartas_Porte_Pacotes (
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    Id_Pacote SMALLINT NOT NULL,
    Tipo_Pacote VARCHAR(10) NULL,
    Descricao VARCHAR(255) NULL,
    Peso DECIMAL(10,3) NOT NULL DEFAULT 0,
    Comprimento DECIMAL(10,2) NOT NULL DEFAULT 0,
    Largura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Altura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Preco DECIMAL(12,2) NOT NULL DEFAULT 0,
    PesoV DECIMAL(10,3) NOT NULL DEFAULT 0,
    Carta_Porte_Ext VARCHAR(50) NULL,
    Estado VARCHAR(50) NULL,
    BarCode VARCHAR(50) NULL,
    PRIMARY KEY (Carta_Porte, Serie, Id_Pacote)
);

-- The states a waybill went through; Notificado marks a row the client was told of.
CREATE TABLE Cartas_Porte_Estados (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    Estado VARCHAR(50) NULL,
    observacoes VARCHAR(255) NULL,
    data DATETIME NOT NULL,
    Operador VARCHAR(20) NULL,
    Notificado BOOLEAN NOT NULL DEFAULT 0,
    KEY (Carta_Porte, Serie)
);

-- Cash on delivery (COD) and documents returned (DAC) of a waybill.
CREATE TABLE Cartas_Porte_CODs (
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    Data_Entrada DATETIME NULL,
    Meio_Pagamento_Entrada VARCHAR(20) NULL,
    Meio_Pagamento_Saida VARCHAR(20) NULL,
    Caso VARCHAR(50) NULL,
    Observacoes VARCHAR(255) NULL,
    Documento_Assinado BOOLEAN NOT NULL DEFAULT 0,
    Data_Entrega_Cliente DATETIME NULL,
    Assinatura VARCHAR(100) NULL,
    ID_Envio CHAR(36) NULL,
    Valor DECIMAL(12,2) NULL,
    PRIMARY KEY (Carta_Porte, Serie)
);

CREATE TABLE Cartas_Porte_DACs (
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    Data_Entrada DATETIME NULL,
    Caso VARCHAR(50) NULL,
    Observacoes VARCHAR(255) NULL,
    Documento_Assinado BOOLEAN NOT NULL DEFAULT 0,
    Data_Entrega_Cliente DATETIME NULL,
    Assinatura VARCHAR(100) NULL,
    ID_Envio CHAR(36) NULL,
    PRIMARY KEY (Carta_Porte, Serie)
);

-- Extra charges billed with a waybill.
CREATE TABLE Cartas_Porte_Extras (
    Carta_Porte INT NOT NULL,
    Serie VARCHAR(10) NOT NULL,
    Extra VARCHAR(10) NOT NULL,
    Descricao VARCHAR(100) NULL,
    Valor DECIMAL(12,2) NOT NULL DEFAULT 0,
    ValorFornecedor DECIMAL(12,2) NOT NULL DEFAULT 0,
    TaxaCombustivel DECIMAL(12,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Carta_Porte, Serie, Extra)
);

-- The labels printed for a waybill's packages, by the waybill's ID.
CREATE TABLE Cartas_Porte_Etiquetas (
    Etiqueta_ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Carta_Porte_ID CHAR(36) NULL,
    Pacote SMALLINT NULL,
    Etiqueta TEXT NULL,
    Carta_Porte_Ext VARCHAR(50) NULL,
    Tipo VARCHAR(10) NULL,
    KEY (Carta_Porte_ID)
);

-- Shipment addresses (a pickup point's, for one), by their Guid.
CREATE TABLE Moradas (
    Morada CHAR(36) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Contacto VARCHAR(100) NULL,
    Telefone VARCHAR(30) NULL,
    Telemovel VARCHAR(30) NULL,
    Morada1 VARCHAR(100) NULL,
    Morada2 VARCHAR(100) NULL,
    CodigoPostal VARCHAR(20) NULL,
    Cidade VARCHAR(100) NULL,
    Pais VARCHAR(3) NULL,
    Estado VARCHAR(10) NULL,
    Email VARCHAR(255) NULL
);

CREATE TABLE TiposMorada (
    Tipo VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- The least of a customer that the waybills need; the users' area completes it.
CREATE TABLE Utilizadores (
    Username VARCHAR(20) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Filial VARCHAR(10) NULL,
    Pais VARCHAR(3) NULL,
    Conta_Faturacao VARCHAR(20) NULL,
    Desconto_Seguro_Nacional DECIMAL(12,4) NOT NULL DEFAULT 0,
    Desconto_Seguro_Internacional DECIMAL(12,4) NOT NULL DEFAULT 0
);

-- The waybill's columns as the callers read them: ID as text, as clsCartas_Porte holds it.
CREATE VIEW vCartas_Porte AS
SELECT c.Carta_Porte,
    c.Serie,
    CAST(c.ID AS VARCHAR(36)) AS ID,
    c.CartaPorte,
    c.Utilizador,
    c.Cliente,
    c.Servico,
    c.De,
    c.NomeRemetente,
    c.TelefoneRemetente,
    c.Morada1Remetente,
    c.Morada2Remetente,
    c.CodigoPostalRemetente,
    c.CidadeRemetente,
    c.PaisRemetente,
    c.USA_EstadoRemetente,
    c.EmailRemetente,
    c.Para,
    c.NomeDestinatario,
    c.TelefoneDestinatario,
    c.Morada1Destinatario,
    c.Morada2Destinatario,
    c.CodigoPostalDestinatario,
    c.CidadeDestinatario,
    c.PaisDestinatario,
    c.USA_EstadoDestinatario,
    c.EmailDestinatario,
    c.Tipo_Destinatario,
    c.Contra_Reembolso,
    c.Valor,
    c.Contra_Reembolso_Valor,
    c.Contra_Reembolso_Percentagem,
    c.CobrancaDinheiro,
    c.paga_observacoes,
    c.Empresa_Externa,
    c.Num_Carta_Porte_Ext,
    c.Servico_Ext,
    c.Total_Pacotes,
    c.Total_Kgs,
    c.Relacao,
    c.Taxa_Combustivel,
    c.Taxa_Combustivel_Desconto,
    c.Total,
    c.Data,
    c.Estado,
    c.Hora_Fecho,
    c.validacao,
    c.Tipo,
    c.Pri_NumDoc,
    c.Pri_TipoDoc,
    c.Pri_Serie,
    c.Pri_Filial,
    c.Filial,
    c.FilialDestino,
    c.Tipo_Pacote,
    c.Pedido_Documento,
    c.Pedido_Documento_Observacoes,
    c.Forma_Irregular,
    c.Valor_Forma_Irregular,
    c.Seguro,
    c.Valor_Mercadoria,
    c.Seguro_Valor,
    c.Seguro_Desconto,
    c.Recolha_Entrega,
    c.Recolha_Pacotes,
    c.Recolha_Exportada,
    c.Recolha_Efetuada,
    c.Seguimento_Observacoes,
    c.Erro_Faturacao,
    c.AcompanhamentoManual,
    c.CartaPorteRecolha,
    c.N_Recolha,
    c.Data_Recolha,
    c.DataRecolhaFinal,
    c.DataRecolhaInicial2,
    c.DataRecolhaFinal2,
    c.N_Carta_Porte_Recolha,
    c.Data_Chegada_Recolha,
    c.Prova_Entrega,
    c.ReferenciaCliente,
    c.PagamentoPortes,
    c.ContaTerceiros,
    c.ContaTerceirosCodigoPostal,
    c.ContaTerceirosPais,
    c.EntregaSabado,
    c.AgenciaEnvialia,
    c.CodigoClienteEnvialia,
    c.DAC,
    c.PagamentoDespesasAlfandegarias,
    c.PagamentoDespesasAlfandegariasConta,
    c.PagamentoDespesasAlfandegariasCodigoPostal,
    c.PagamentoDespesasAlfandegariasPais,
    c.ServicoFaturacao,
    c.DataEntregaInicial,
    c.DataEntregaFinal,
    c.GoExpressAccountCode,
    c.CTTExpressoAuthenticationID,
    c.CTTExpressoClientId,
    c.CTTExpressoContractId,
    c.CTTExpressoUserId,
    c.UPSCustosExpedicao,
    c.CodigoAT,
    c.CentroCustos,
    c.PrecoManual,
    c.PrecoManualFornecedor,
    c.PrecoManualTaxaCombustivel,
    c.PesoAuditado,
    c.TrackingURL,
    c.FemaPro,
    c.Pedido_Expedicao,
    c.AccessPointID,
    c.AccessPointMoradaID,
    c.Verificada
FROM Cartas_Porte c;

DELIMITER //

-- Stores the packages of a waybill as sent: <Pacotes><Pacote><Id_Pacote/>...</Pacote></Pacotes>
-- (an empty list sends one empty Pacote); numbers may come with a decimal comma.
CREATE PROCEDURE gravarPacotesCartaPorte(Carta_Porte INT, Serie VARCHAR(10), Pacotes TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(Pacotes, 'count(/Pacotes/Pacote)');
    DELETE FROM Cartas_Porte_Pacotes WHERE Cartas_Porte_Pacotes.Carta_Porte = Carta_Porte AND Cartas_Porte_Pacotes.Serie = Serie;
    WHILE i <= n DO
        IF ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Id_Pacote')) <> '' THEN
            INSERT INTO Cartas_Porte_Pacotes (Carta_Porte, Serie, Id_Pacote, Tipo_Pacote, Descricao, Peso, Comprimento, Largura, Altura)
            VALUES (Carta_Porte, Serie, ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Id_Pacote')),
                NULLIF(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Tipo_Pacote')), ''),
                NULLIF(TextoXML(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Descricao'))), ''),
                REPLACE(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Peso')), ',', '.'),
                REPLACE(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Comprimento')), ',', '.'),
                REPLACE(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Largura')), ',', '.'),
                REPLACE(ExtractValue(Pacotes, CONCAT('/Pacotes/Pacote[', i, ']/Altura')), ',', '.'));
        END IF;
        SET i = i + 1;
    END WHILE;
END //

-- A new waybill: the default series when none is given, the next number of the series when none
-- is given, its code, a new ID, the date, the first state and its packages.
CREATE PROCEDURE Inserir_Carta_Porte(INOUT CartaPorte VARCHAR(20), INOUT Carta_Porte INT, INOUT Serie VARCHAR(10), OUT ID CHAR(36), Utilizador VARCHAR(20), Cliente VARCHAR(20), Servico VARCHAR(10), De VARCHAR(20), NomeRemetente VARCHAR(100), TelefoneRemetente VARCHAR(30), Morada1Remetente VARCHAR(100), Morada2Remetente VARCHAR(100), CodigoPostalRemetente VARCHAR(20), CidadeRemetente VARCHAR(100), PaisRemetente VARCHAR(3), USA_EstadoRemetente VARCHAR(10), Para VARCHAR(20), NomeDestinatario VARCHAR(100), TelefoneDestinatario VARCHAR(30), Morada1Destinatario VARCHAR(100), Morada2Destinatario VARCHAR(100), CodigoPostalDestinatario VARCHAR(20), CidadeDestinatario VARCHAR(100), PaisDestinatario VARCHAR(3), USA_EstadoDestinatario VARCHAR(10), Tipo_Destinatario VARCHAR(10), Contra_Reembolso BOOLEAN, Valor DECIMAL(12,2), paga_observacoes VARCHAR(255), Tipo VARCHAR(10), Tipo_Pacote VARCHAR(10), Pedido_Documento BOOLEAN, Pedido_Documento_Observacoes VARCHAR(255), Forma_Irregular BOOLEAN, Seguro BOOLEAN, Valor_Mercadoria DECIMAL(12,2), Recolha_Entrega BOOLEAN, Recolha_Pacotes INT, EmailRemetente VARCHAR(255), EmailDestinatario VARCHAR(255), ReferenciaCliente VARCHAR(50), PagamentoPortes INT, ContaTerceiros VARCHAR(20), EntregaSabado BOOLEAN, AgenciaEnvialia VARCHAR(20), ContaTerceirosCodigoPostal VARCHAR(20), ContaTerceirosPais VARCHAR(3), PagamentoDespesasAlfandegarias INT, PagamentoDespesasAlfandegariasConta VARCHAR(20), PagamentoDespesasAlfandegariasCodigoPostal VARCHAR(20), PagamentoDespesasAlfandegariasPais VARCHAR(3), CobrancaDinheiro BOOLEAN, Pacotes TEXT, Pedido_Expedicao CHAR(36), Num_Carta_Porte_Ext VARCHAR(50), ServicoFaturacao VARCHAR(10), CodigoClienteEnvialia VARCHAR(20), DataEntregaInicial DATETIME, DataEntregaFinal DATETIME, GoExpressAccountCode VARCHAR(50), CTTExpressoAuthenticationID VARCHAR(50), CTTExpressoClientId VARCHAR(50), CTTExpressoContractId VARCHAR(50), CTTExpressoUserId VARCHAR(50), FilialDestino VARCHAR(10), Filial VARCHAR(10), CartaPorteRecolha VARCHAR(20), N_Recolha INT, Data_Recolha DATETIME, DataRecolhaFinal DATETIME, DataRecolhaInicial2 DATETIME, DataRecolhaFinal2 DATETIME, UPSCustosExpedicao BOOLEAN, CodigoAT VARCHAR(50), CentroCustos VARCHAR(50), AccessPointID VARCHAR(50), AccessPointMoradaID CHAR(36))
BEGIN
    SET Serie = IFNULL(Serie, (SELECT s.Serie FROM Series s ORDER BY s.Por_Defeito DESC, s.Serie LIMIT 1));
    IF IFNULL(Carta_Porte, 0) = 0 THEN
        SET Carta_Porte = Serie_Proximo_Numero(Serie);
    END IF;
    SET CartaPorte = IFNULL(CartaPorte, CONCAT(Serie, LPAD(Carta_Porte, 5, '0')));
    SET ID = UUID();
    INSERT INTO Cartas_Porte (Carta_Porte, Serie, ID, CartaPorte, Data, Estado, validacao, Utilizador, Cliente, Servico, De, NomeRemetente, TelefoneRemetente, Morada1Remetente, Morada2Remetente, CodigoPostalRemetente, CidadeRemetente, PaisRemetente, USA_EstadoRemetente, Para, NomeDestinatario, TelefoneDestinatario, Morada1Destinatario, Morada2Destinatario, CodigoPostalDestinatario, CidadeDestinatario, PaisDestinatario, USA_EstadoDestinatario, Tipo_Destinatario, Contra_Reembolso, Valor, paga_observacoes, Tipo, Tipo_Pacote, Pedido_Documento, Pedido_Documento_Observacoes, Forma_Irregular, Seguro, Valor_Mercadoria, Recolha_Entrega, Recolha_Pacotes, EmailRemetente, EmailDestinatario, ReferenciaCliente, PagamentoPortes, ContaTerceiros, EntregaSabado, AgenciaEnvialia, ContaTerceirosCodigoPostal, ContaTerceirosPais, PagamentoDespesasAlfandegarias, PagamentoDespesasAlfandegariasConta, PagamentoDespesasAlfandegariasCodigoPostal, PagamentoDespesasAlfandegariasPais, CobrancaDinheiro, Pedido_Expedicao, Num_Carta_Porte_Ext, ServicoFaturacao, CodigoClienteEnvialia, DataEntregaInicial, DataEntregaFinal, GoExpressAccountCode, CTTExpressoAuthenticationID, CTTExpressoClientId, CTTExpressoContractId, CTTExpressoUserId, FilialDestino, Filial, CartaPorteRecolha, N_Recolha, Data_Recolha, DataRecolhaFinal, DataRecolhaInicial2, DataRecolhaFinal2, UPSCustosExpedicao, CodigoAT, CentroCustos, AccessPointID, AccessPointMoradaID)
    VALUES (Carta_Porte, Serie, ID, CartaPorte, NOW(), 'Registada', UPPER(LEFT(REPLACE(UUID(), '-', ''), 8)), Utilizador, Cliente, Servico, De, NomeRemetente, TelefoneRemetente, Morada1Remetente, Morada2Remetente, CodigoPostalRemetente, CidadeRemetente, PaisRemetente, USA_EstadoRemetente, Para, NomeDestinatario, TelefoneDestinatario, Morada1Destinatario, Morada2Destinatario, CodigoPostalDestinatario, CidadeDestinatario, PaisDestinatario, USA_EstadoDestinatario, Tipo_Destinatario, IFNULL(Contra_Reembolso, 0), IFNULL(Valor, 0), paga_observacoes, Tipo, Tipo_Pacote, IFNULL(Pedido_Documento, 0), Pedido_Documento_Observacoes, IFNULL(Forma_Irregular, 0), IFNULL(Seguro, 0), IFNULL(Valor_Mercadoria, 0), IFNULL(Recolha_Entrega, 0), IFNULL(Recolha_Pacotes, 0), EmailRemetente, EmailDestinatario, ReferenciaCliente, IFNULL(PagamentoPortes, 0), ContaTerceiros, IFNULL(EntregaSabado, 0), AgenciaEnvialia, ContaTerceirosCodigoPostal, ContaTerceirosPais, PagamentoDespesasAlfandegarias, PagamentoDespesasAlfandegariasConta, PagamentoDespesasAlfandegariasCodigoPostal, PagamentoDespesasAlfandegariasPais, CobrancaDinheiro, Pedido_Expedicao, Num_Carta_Porte_Ext, ServicoFaturacao, CodigoClienteEnvialia, DataEntregaInicial, DataEntregaFinal, GoExpressAccountCode, CTTExpressoAuthenticationID, CTTExpressoClientId, CTTExpressoContractId, CTTExpressoUserId, FilialDestino, Filial, CartaPorteRecolha, N_Recolha, Data_Recolha, DataRecolhaFinal, DataRecolhaInicial2, DataRecolhaFinal2, IFNULL(UPSCustosExpedicao, 0), CodigoAT, CentroCustos, AccessPointID, AccessPointMoradaID);
    UPDATE Series s SET s.Ultimo_Numero = GREATEST(s.Ultimo_Numero, Carta_Porte) WHERE s.Serie = Serie;
    CALL gravarPacotesCartaPorte(Carta_Porte, Serie, Pacotes);
    UPDATE Cartas_Porte c SET
        c.Total_Pacotes = (SELECT COUNT(*) FROM Cartas_Porte_Pacotes p WHERE p.Carta_Porte = c.Carta_Porte AND p.Serie = c.Serie),
        c.Total_Kgs = (SELECT IFNULL(SUM(p.Peso), 0) FROM Cartas_Porte_Pacotes p WHERE p.Carta_Porte = c.Carta_Porte AND p.Serie = c.Serie)
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    INSERT INTO Cartas_Porte_Estados (Carta_Porte, Serie, Estado, data, Operador) VALUES (Carta_Porte, Serie, 'Registada', NOW(), Utilizador);
END //

-- Saves the waybill as the caller priced it and replaces its packages.
CREATE PROCEDURE Alterar_Carta_Porte(Carta_Porte INT, Serie VARCHAR(10), Utilizador VARCHAR(20), Cliente VARCHAR(20), Servico VARCHAR(10), De VARCHAR(20), NomeRemetente VARCHAR(100), TelefoneRemetente VARCHAR(30), Morada1Remetente VARCHAR(100), Morada2Remetente VARCHAR(100), CodigoPostalRemetente VARCHAR(20), CidadeRemetente VARCHAR(100), PaisRemetente VARCHAR(3), USA_EstadoRemetente VARCHAR(10), Para VARCHAR(20), NomeDestinatario VARCHAR(100), TelefoneDestinatario VARCHAR(30), Morada1Destinatario VARCHAR(100), Morada2Destinatario VARCHAR(100), CodigoPostalDestinatario VARCHAR(20), CidadeDestinatario VARCHAR(100), PaisDestinatario VARCHAR(3), USA_EstadoDestinatario VARCHAR(10), Tipo_Destinatario VARCHAR(10), Contra_Reembolso BOOLEAN, Valor DECIMAL(12,2), Contra_Reembolso_Valor DECIMAL(12,2), Contra_Reembolso_Percentagem DECIMAL(12,4), paga_observacoes VARCHAR(255), Empresa_Externa VARCHAR(10), Num_Carta_Porte_Ext VARCHAR(50), Servico_Ext VARCHAR(20), Total_Pacotes INT, Total_Kgs DECIMAL(10,3), Relacao DECIMAL(14,8), Taxa_Combustivel DECIMAL(12,4), Taxa_Combustivel_Desconto DECIMAL(12,4), Total DECIMAL(12,2), Data DATETIME, Tipo VARCHAR(10), Tipo_Pacote VARCHAR(10), Pedido_Documento BOOLEAN, Pedido_Documento_Observacoes VARCHAR(255), Forma_Irregular BOOLEAN, Valor_Forma_Irregular DECIMAL(12,2), Seguro BOOLEAN, Valor_Mercadoria DECIMAL(12,2), Seguro_Valor DECIMAL(12,2), Seguro_Desconto DECIMAL(12,4), Recolha_Entrega BOOLEAN, Recolha_Pacotes INT, EmailRemetente VARCHAR(255), EmailDestinatario VARCHAR(255), ReferenciaCliente VARCHAR(50), PagamentoPortes INT, ContaTerceiros VARCHAR(20), EntregaSabado BOOLEAN, AgenciaEnvialia VARCHAR(20), ContaTerceirosCodigoPostal VARCHAR(20), ContaTerceirosPais VARCHAR(3), PagamentoDespesasAlfandegarias INT, PagamentoDespesasAlfandegariasConta VARCHAR(20), PagamentoDespesasAlfandegariasCodigoPostal VARCHAR(20), PagamentoDespesasAlfandegariasPais VARCHAR(3), CobrancaDinheiro BOOLEAN, ServicoFaturacao VARCHAR(10), Operador VARCHAR(20), CodigoClienteEnvialia VARCHAR(20), DataEntregaInicial DATETIME, DataEntregaFinal DATETIME, GoExpressAccountCode VARCHAR(50), CTTExpressoAuthenticationID VARCHAR(50), CTTExpressoClientId VARCHAR(50), CTTExpressoContractId VARCHAR(50), CTTExpressoUserId VARCHAR(50), FilialDestino VARCHAR(10), Filial VARCHAR(10), CartaPorteRecolha VARCHAR(20), N_Recolha INT, Data_Recolha DATETIME, DataRecolhaFinal DATETIME, DataRecolhaInicial2 DATETIME, DataRecolhaFinal2 DATETIME, UPSCustosExpedicao BOOLEAN, CodigoAT VARCHAR(50), CentroCustos VARCHAR(50), AccessPointID VARCHAR(50), AccessPointMoradaID CHAR(36), Pacotes TEXT)
BEGIN
    UPDATE Cartas_Porte c SET
        c.Utilizador = Utilizador,
        c.Cliente = Cliente,
        c.Servico = Servico,
        c.De = De,
        c.NomeRemetente = NomeRemetente,
        c.TelefoneRemetente = TelefoneRemetente,
        c.Morada1Remetente = Morada1Remetente,
        c.Morada2Remetente = Morada2Remetente,
        c.CodigoPostalRemetente = CodigoPostalRemetente,
        c.CidadeRemetente = CidadeRemetente,
        c.PaisRemetente = PaisRemetente,
        c.USA_EstadoRemetente = USA_EstadoRemetente,
        c.Para = Para,
        c.NomeDestinatario = NomeDestinatario,
        c.TelefoneDestinatario = TelefoneDestinatario,
        c.Morada1Destinatario = Morada1Destinatario,
        c.Morada2Destinatario = Morada2Destinatario,
        c.CodigoPostalDestinatario = CodigoPostalDestinatario,
        c.CidadeDestinatario = CidadeDestinatario,
        c.PaisDestinatario = PaisDestinatario,
        c.USA_EstadoDestinatario = USA_EstadoDestinatario,
        c.Tipo_Destinatario = Tipo_Destinatario,
        c.Contra_Reembolso = IFNULL(Contra_Reembolso, 0),
        c.Valor = IFNULL(Valor, 0),
        c.Contra_Reembolso_Valor = IFNULL(Contra_Reembolso_Valor, 0),
        c.Contra_Reembolso_Percentagem = IFNULL(Contra_Reembolso_Percentagem, 0),
        c.paga_observacoes = paga_observacoes,
        c.Empresa_Externa = Empresa_Externa,
        c.Num_Carta_Porte_Ext = Num_Carta_Porte_Ext,
        c.Servico_Ext = Servico_Ext,
        c.Total_Pacotes = IFNULL(Total_Pacotes, 0),
        c.Total_Kgs = Total_Kgs,
        c.Relacao = IFNULL(Relacao, 0),
        c.Taxa_Combustivel = IFNULL(Taxa_Combustivel, 0),
        c.Taxa_Combustivel_Desconto = IFNULL(Taxa_Combustivel_Desconto, 0),
        c.Total = IFNULL(Total, 0),
        c.Data = Data,
        c.Tipo = Tipo,
        c.Tipo_Pacote = Tipo_Pacote,
        c.Pedido_Documento = IFNULL(Pedido_Documento, 0),
        c.Pedido_Documento_Observacoes = Pedido_Documento_Observacoes,
        c.Forma_Irregular = IFNULL(Forma_Irregular, 0),
        c.Valor_Forma_Irregular = IFNULL(Valor_Forma_Irregular, 0),
        c.Seguro = IFNULL(Seguro, 0),
        c.Valor_Mercadoria = IFNULL(Valor_Mercadoria, 0),
        c.Seguro_Valor = IFNULL(Seguro_Valor, 0),
        c.Seguro_Desconto = IFNULL(Seguro_Desconto, 0),
        c.Recolha_Entrega = IFNULL(Recolha_Entrega, 0),
        c.Recolha_Pacotes = IFNULL(Recolha_Pacotes, 0),
        c.EmailRemetente = EmailRemetente,
        c.EmailDestinatario = EmailDestinatario,
        c.ReferenciaCliente = ReferenciaCliente,
        c.PagamentoPortes = IFNULL(PagamentoPortes, 0),
        c.ContaTerceiros = ContaTerceiros,
        c.EntregaSabado = IFNULL(EntregaSabado, 0),
        c.AgenciaEnvialia = AgenciaEnvialia,
        c.ContaTerceirosCodigoPostal = ContaTerceirosCodigoPostal,
        c.ContaTerceirosPais = ContaTerceirosPais,
        c.PagamentoDespesasAlfandegarias = PagamentoDespesasAlfandegarias,
        c.PagamentoDespesasAlfandegariasConta = PagamentoDespesasAlfandegariasConta,
        c.PagamentoDespesasAlfandegariasCodigoPostal = PagamentoDespesasAlfandegariasCodigoPostal,
        c.PagamentoDespesasAlfandegariasPais = PagamentoDespesasAlfandegariasPais,
        c.CobrancaDinheiro = CobrancaDinheiro,
        c.ServicoFaturacao = ServicoFaturacao,
        c.Operador = Operador,
        c.CodigoClienteEnvialia = CodigoClienteEnvialia,
        c.DataEntregaInicial = DataEntregaInicial,
        c.DataEntregaFinal = DataEntregaFinal,
        c.GoExpressAccountCode = GoExpressAccountCode,
        c.CTTExpressoAuthenticationID = CTTExpressoAuthenticationID,
        c.CTTExpressoClientId = CTTExpressoClientId,
        c.CTTExpressoContractId = CTTExpressoContractId,
        c.CTTExpressoUserId = CTTExpressoUserId,
        c.FilialDestino = FilialDestino,
        c.Filial = Filial,
        c.CartaPorteRecolha = CartaPorteRecolha,
        c.N_Recolha = N_Recolha,
        c.Data_Recolha = Data_Recolha,
        c.DataRecolhaFinal = DataRecolhaFinal,
        c.DataRecolhaInicial2 = DataRecolhaInicial2,
        c.DataRecolhaFinal2 = DataRecolhaFinal2,
        c.UPSCustosExpedicao = IFNULL(UPSCustosExpedicao, 0),
        c.CodigoAT = CodigoAT,
        c.CentroCustos = CentroCustos,
        c.AccessPointID = AccessPointID,
        c.AccessPointMoradaID = AccessPointMoradaID
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    CALL gravarPacotesCartaPorte(Carta_Porte, Serie, Pacotes);
END //

CREATE PROCEDURE Eliminar_Carta_Porte(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    DELETE FROM Cartas_Porte_Etiquetas WHERE Cartas_Porte_Etiquetas.Carta_Porte_ID = (SELECT c.ID FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie);
    DELETE FROM Cartas_Porte_Pacotes WHERE Cartas_Porte_Pacotes.Carta_Porte = Carta_Porte AND Cartas_Porte_Pacotes.Serie = Serie;
    DELETE FROM Cartas_Porte_Estados WHERE Cartas_Porte_Estados.Carta_Porte = Carta_Porte AND Cartas_Porte_Estados.Serie = Serie;
    DELETE FROM Cartas_Porte_CODs WHERE Cartas_Porte_CODs.Carta_Porte = Carta_Porte AND Cartas_Porte_CODs.Serie = Serie;
    DELETE FROM Cartas_Porte_DACs WHERE Cartas_Porte_DACs.Carta_Porte = Carta_Porte AND Cartas_Porte_DACs.Serie = Serie;
    DELETE FROM Cartas_Porte_Extras WHERE Cartas_Porte_Extras.Carta_Porte = Carta_Porte AND Cartas_Porte_Extras.Serie = Serie;
    DELETE FROM Cartas_Porte WHERE Cartas_Porte.Carta_Porte = Carta_Porte AND Cartas_Porte.Serie = Serie;
END //

-- Sets a waybill's state and records it in its history (by the operator, at the date given or now).
CREATE PROCEDURE mudarEstadoCartaPorte(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), Observacoes VARCHAR(255), Operador VARCHAR(20), Data DATETIME)
BEGIN
    UPDATE Cartas_Porte c SET c.Estado = Estado WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    IF ROW_COUNT() > 0 THEN
        INSERT INTO Cartas_Porte_Estados (Carta_Porte, Serie, Estado, observacoes, data, Operador)
        VALUES (Carta_Porte, Serie, Estado, Observacoes, IFNULL(Data, NOW()), Operador);
    END IF;
END //

-- Cancels a waybill of the client (any client's when none is given).
CREATE PROCEDURE Anular_CP(Carta_Porte INT, Serie VARCHAR(10), Cliente VARCHAR(20), Operador VARCHAR(20))
BEGIN
    IF EXISTS (SELECT 1 FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie AND (Cliente IS NULL OR c.Cliente = Cliente)) THEN
        CALL mudarEstadoCartaPorte(Carta_Porte, Serie, 'Anulada', NULL, Operador, NULL);
    END IF;
END //

-- A client cancels one of its own waybills, found by ID or by code, while its day is still open.
CREATE PROCEDURE AnularCPCliente(ID CHAR(36), Numero VARCHAR(20), Cliente VARCHAR(20))
BEGIN
    DECLARE n INT;
    DECLARE s VARCHAR(10);
    SELECT c.Carta_Porte, c.Serie INTO n, s FROM Cartas_Porte c
    WHERE (c.ID = ID OR c.CartaPorte = Numero) AND c.Cliente = Cliente AND c.Hora_Fecho IS NULL AND c.Estado <> 'Anulada' LIMIT 1;
    IF n IS NULL THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Carta de porte inexistente ou já fechada';
    END IF;
    CALL mudarEstadoCartaPorte(n, s, 'Anulada', NULL, Cliente, NULL);
END //

-- The whole waybill, in eleven sets: the waybill, packages, extras, COD, DAC, states, billing
-- alerts, volume audits, claim, claim attachments and the
-- pickup point's address.
CREATE PROCEDURE verFichaCartaPorte(ID CHAR(36))
BEGIN
    SELECT v.*, u.Nome AS NomeCliente, s.Nome AS NomeServico, sf.Nome AS NomeServicoFaturacao
    FROM vCartas_Porte v
    LEFT JOIN Utilizadores u ON u.Username = v.Cliente
    LEFT JOIN Servicos s ON s.Servico = v.Servico
    LEFT JOIN Servicos sf ON sf.Servico = v.ServicoFaturacao
    WHERE v.ID = ID;
    SELECT p.* FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie WHERE c.ID = ID ORDER BY p.Id_Pacote;
    SELECT e.Extra, e.Descricao, e.Valor, e.ValorFornecedor, e.TaxaCombustivel, c.ID AS CartaPorte
    FROM Cartas_Porte_Extras e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.ID = ID;
    SELECT d.* FROM Cartas_Porte_CODs d JOIN Cartas_Porte c ON c.Carta_Porte = d.Carta_Porte AND c.Serie = d.Serie WHERE c.ID = ID;
    SELECT d.* FROM Cartas_Porte_DACs d JOIN Cartas_Porte c ON c.Carta_Porte = d.Carta_Porte AND c.Serie = d.Serie WHERE c.ID = ID;
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes AS Observacoes, e.data AS Data, e.Operador
    FROM Cartas_Porte_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.ID = ID ORDER BY e.data, e.ID;
    -- Its billing alerts and volume audits (06_faturacao.sql), and its complaint, which bears the
    -- waybill's ID, with the complaint's type and packaging, and the attachments (12_recolhas.sql).
    SELECT a.CartaPorte, a.Alerta, a.Operador, a.Observacoes FROM Cartas_Porte_Alertas a WHERE a.CartaPorte = ID ORDER BY a.Alerta;
    SELECT a.Operador, a.Barcode, a.Peso, a.Comprimento, a.Largura, a.Altura
    FROM Cartas_Porte_Auditorias a JOIN Cartas_Porte c ON c.Carta_Porte = a.Carta_Porte AND c.Serie = a.Serie WHERE c.ID = ID ORDER BY a.Barcode;
    SELECT r.Id, r.Numero, r.ObservacoesFecho, r.Operador, t.Tipo AS TiposReclamacaoTipo, t.Descricao AS TiposReclamacaoDescricao,
        p.Pacote AS Tipos_PacotePacote, p.Descricao AS Tipos_PacoteDescricao, p.Codigo_UPS AS Tipos_PacoteCodigo_UPS
    FROM Reclamacoes r LEFT JOIN TiposReclamacao t ON t.Tipo = r.Tipo LEFT JOIN Tipos_Pacote p ON p.Pacote = r.TipoEmbalagem WHERE r.Id = ID;
    SELECT a.Anexo, a.Reclamacao, a.Nome, a.Caminho, a.Operador FROM Reclamacoes_Anexos a WHERE a.Reclamacao = ID ORDER BY a.Anexo;
    SELECT m.* FROM Moradas m JOIN Cartas_Porte c ON c.AccessPointMoradaID = m.Morada WHERE c.ID = ID;
END //

CREATE PROCEDURE ver_Carta_Porte(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    CALL verFichaCartaPorte(IFNULL((SELECT c.ID FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie), ''));
END //

CREATE PROCEDURE verCartaPorteNumero(CartaPorte VARCHAR(20))
BEGIN
    CALL verFichaCartaPorte(IFNULL((SELECT c.ID FROM Cartas_Porte c WHERE c.CartaPorte = CartaPorte LIMIT 1), ''));
END //

-- The waybill by ID in four sets: the waybill, its packages, its states, the pickup point's address.
CREATE PROCEDURE ver_Carta_Porte_ID(ID CHAR(36))
BEGIN
    SELECT v.* FROM vCartas_Porte v WHERE v.ID = ID;
    SELECT p.* FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie WHERE c.ID = ID ORDER BY p.Id_Pacote;
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes AS Observacoes, e.data AS Data, e.Operador
    FROM Cartas_Porte_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.ID = ID ORDER BY e.data, e.ID;
    SELECT m.* FROM Moradas m JOIN Cartas_Porte c ON c.AccessPointMoradaID = m.Morada WHERE c.ID = ID;
END //

-- The waybill by its code (what a public tracking page is given).
CREATE PROCEDURE ver_Carta_Porte_Validacao(Carta_Porte VARCHAR(20))
BEGIN
    SELECT v.* FROM vCartas_Porte v WHERE v.CartaPorte = Carta_Porte;
END //

CREATE PROCEDURE ver_Carta_Porte_COD(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    SELECT d.* FROM Cartas_Porte_CODs d WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

CREATE PROCEDURE ver_Carta_Porte_DAC(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    SELECT d.* FROM Cartas_Porte_DACs d WHERE d.Carta_Porte = Carta_Porte AND d.Serie = Serie;
END //

-- Lists and history.
CREATE PROCEDURE ver_Cartas_Porte()
BEGIN
    SELECT v.* FROM vCartas_Porte v ORDER BY v.Data, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE Ver_CP_Data(DataInicio DATETIME, DataFim DATETIME)
BEGIN
    SELECT v.* FROM vCartas_Porte v WHERE v.Data BETWEEN DataInicio AND DataFim ORDER BY v.Data, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE Ver_CP_Data_Cliente(Cliente VARCHAR(20), DataInicio DATETIME, DataFim DATETIME)
BEGIN
    SELECT v.* FROM vCartas_Porte v WHERE v.Cliente = Cliente AND v.Data BETWEEN DataInicio AND DataFim ORDER BY v.Data, v.Serie, v.Carta_Porte;
END //

-- Page Pagina (from 1) of Numero_Registos rows of the above.
CREATE PROCEDURE Ver_CP_Data_Cliente_Pag(Cliente VARCHAR(20), DataInicio DATETIME, DataFim DATETIME, Pagina SMALLINT, Numero_Registos SMALLINT)
BEGIN
    DECLARE inicio INT DEFAULT (GREATEST(IFNULL(Pagina, 1), 1) - 1) * Numero_Registos;
    SELECT v.* FROM vCartas_Porte v WHERE v.Cliente = Cliente AND v.Data BETWEEN DataInicio AND DataFim
    ORDER BY v.Data, v.Serie, v.Carta_Porte LIMIT inicio, Numero_Registos;
END //

-- A client's waybills whose day is not closed yet (cancelled ones apart).
CREATE PROCEDURE Ver_CP_Abertas_Cliente(Cliente VARCHAR(20))
BEGIN
    SELECT v.* FROM vCartas_Porte v WHERE v.Cliente = Cliente AND v.Hora_Fecho IS NULL AND v.Estado <> 'Anulada' ORDER BY v.Data, v.Serie, v.Carta_Porte;
END //

CREATE PROCEDURE ver_numero_cp_abertas(Cliente VARCHAR(20))
BEGIN
    SELECT CAST(COUNT(*) AS INT) FROM Cartas_Porte c WHERE c.Cliente = Cliente AND c.Hora_Fecho IS NULL AND c.Estado <> 'Anulada';
END //

-- Closes the client's day: its open waybills get the closing time.
CREATE PROCEDURE Fechar_Dia(Cliente VARCHAR(20), Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Hora_Fecho = NOW(), c.Operador = Operador
    WHERE c.Cliente = Cliente AND c.Hora_Fecho IS NULL AND c.Estado <> 'Anulada';
END //

-- The day-close report: the client's waybills closed on that day.
CREATE PROCEDURE Ver_Carta_Porte_Fecho(Cliente VARCHAR(20), Data DATETIME)
BEGIN
    SELECT v.*, u.Nome AS Cliente_Nome FROM vCartas_Porte v LEFT JOIN Utilizadores u ON u.Username = v.Cliente
    WHERE v.Cliente = Cliente AND DATE(v.Hora_Fecho) = DATE(Data) ORDER BY v.Serie, v.Carta_Porte;
END //

-- A waybill's state.
CREATE PROCEDURE Alterar_Carta_Porte_Estado(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), Observacoes VARCHAR(255))
BEGIN
    CALL mudarEstadoCartaPorte(Carta_Porte, Serie, Estado, Observacoes, NULL, NULL);
END //

CREATE PROCEDURE Alterar_Carta_Porte_Estado_Operador(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), Observacoes VARCHAR(255), Operador VARCHAR(20))
BEGIN
    CALL mudarEstadoCartaPorte(Carta_Porte, Serie, Estado, Observacoes, Operador, NULL);
END //

CREATE PROCEDURE Alterar_Carta_Porte_Estado_Operador_Data(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), Observacoes VARCHAR(255), Operador VARCHAR(20), Data DATETIME)
BEGIN
    CALL mudarEstadoCartaPorte(Carta_Porte, Serie, Estado, Observacoes, Operador, Data);
END //

CREATE PROCEDURE Alterar_Carta_Porte_Estado_Validacao(Carta_Porte INT, Serie VARCHAR(10), Validacao VARCHAR(20), Estado VARCHAR(50), Observacoes VARCHAR(255))
BEGIN
    UPDATE Cartas_Porte c SET c.validacao = Validacao WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    CALL mudarEstadoCartaPorte(Carta_Porte, Serie, Estado, Observacoes, NULL, NULL);
END //

-- A waybill's state rows.
CREATE PROCEDURE Inserir_CP_Estado(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), observacoes VARCHAR(255), data DATETIME)
BEGIN
    INSERT INTO Cartas_Porte_Estados (Carta_Porte, Serie, Estado, observacoes, data) VALUES (Carta_Porte, Serie, Estado, observacoes, data);
END //

CREATE PROCEDURE Alterar_CP_Estado(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), observacoes VARCHAR(255), data DATETIME)
BEGIN
    UPDATE Cartas_Porte_Estados e SET e.observacoes = observacoes
    WHERE e.Carta_Porte = Carta_Porte AND e.Serie = Serie AND e.Estado = Estado AND e.data = data;
END //

CREATE PROCEDURE Eliminar_CP_Estado(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), data DATETIME, Operador VARCHAR(20))
BEGIN
    DELETE FROM Cartas_Porte_Estados
    WHERE Cartas_Porte_Estados.Carta_Porte = Carta_Porte AND Cartas_Porte_Estados.Serie = Serie AND Cartas_Porte_Estados.Estado = Estado AND Cartas_Porte_Estados.data = data;
    UPDATE Cartas_Porte c SET c.Operador = Operador WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
END //

CREATE PROCEDURE ver_CP_Estado(Carta_Porte INT, Serie VARCHAR(10), Estado VARCHAR(50), data DATETIME)
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes, e.data, e.Operador FROM Cartas_Porte_Estados e
    WHERE e.Carta_Porte = Carta_Porte AND e.Serie = Serie AND e.Estado = Estado AND e.data = data;
END //

CREATE PROCEDURE ver_Carta_Porte_Estados(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes, e.data, e.Operador FROM Cartas_Porte_Estados e
    WHERE e.Carta_Porte = Carta_Porte AND e.Serie = Serie ORDER BY e.data, e.ID;
END //

-- Public tracking: the states only for the waybill's validation code.
CREATE PROCEDURE ver_Carta_Porte_Estados_Validacao(Carta_Porte INT, Serie VARCHAR(10), Validacao VARCHAR(20))
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes, e.data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie AND c.validacao = Validacao ORDER BY e.data, e.ID;
END //

CREATE PROCEDURE ver_Carta_Porte_Estados_Cliente(Cliente VARCHAR(20), CartaPorte VARCHAR(20))
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes, e.data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.CartaPorte = CartaPorte AND c.Cliente = Cliente ORDER BY e.data, e.ID;
END //

CREATE PROCEDURE ver_Carta_Porte_Estados_ID(ID CHAR(36))
BEGIN
    SELECT c.CartaPorte, e.Estado, e.observacoes, e.data, e.Operador FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.ID = ID ORDER BY e.data, e.ID;
END //

-- The client's state rows not notified yet, and their marking: <Estados><Estado>id</Estado>...</Estados>.
CREATE PROCEDURE getEstadosPorNotificarCliente(Cliente VARCHAR(20))
BEGIN
    SELECT e.ID, c.CartaPorte, e.Estado, e.data AS Data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.Cliente = Cliente AND e.Notificado = 0 ORDER BY e.data, e.ID;
END //

CREATE PROCEDURE RegistarNotificacaoEstado(Estados TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT DEFAULT ExtractValue(Estados, 'count(/Estados/Estado)');
    WHILE i <= n DO
        UPDATE Cartas_Porte_Estados e SET e.Notificado = 1 WHERE e.ID = ExtractValue(Estados, CONCAT('/Estados/Estado[', i, ']'));
        SET i = i + 1;
    END WHILE;
END //

-- A waybill's packages, one by one.
CREATE PROCEDURE Inserir_CP_Pacotes(Carta_Porte INT, Serie VARCHAR(10), Id_Pacote SMALLINT, Tipo_Pacote VARCHAR(10), Descricao VARCHAR(255), Peso DECIMAL(10,3), Comprimento DECIMAL(10,2), Largura DECIMAL(10,2), Altura DECIMAL(10,2), Preco DECIMAL(12,2), Peso_V DECIMAL(10,3))
BEGIN
    INSERT INTO Cartas_Porte_Pacotes (Carta_Porte, Serie, Id_Pacote, Tipo_Pacote, Descricao, Peso, Comprimento, Largura, Altura, Preco, PesoV)
    VALUES (Carta_Porte, Serie, Id_Pacote, Tipo_Pacote, Descricao, IFNULL(Peso, 0), IFNULL(Comprimento, 0), IFNULL(Largura, 0), IFNULL(Altura, 0), IFNULL(Preco, 0), IFNULL(Peso_V, 0));
END //

CREATE PROCEDURE Alterar_CP_Pacote(Carta_Porte INT, Serie VARCHAR(10), Id_Pacote SMALLINT, Tipo_Pacote VARCHAR(10), Descricao VARCHAR(255), Peso DECIMAL(10,3), Comprimento DECIMAL(10,2), Largura DECIMAL(10,2), Altura DECIMAL(10,2), Preco DECIMAL(12,2), Peso_V DECIMAL(10,3))
BEGIN
    UPDATE Cartas_Porte_Pacotes p SET p.Tipo_Pacote = Tipo_Pacote, p.Descricao = Descricao, p.Peso = IFNULL(Peso, 0), p.Comprimento = IFNULL(Comprimento, 0),
        p.Largura = IFNULL(Largura, 0), p.Altura = IFNULL(Altura, 0), p.Preco = IFNULL(Preco, 0), p.PesoV = IFNULL(Peso_V, 0)
    WHERE p.Carta_Porte = Carta_Porte AND p.Serie = Serie AND p.Id_Pacote = Id_Pacote;
END //

CREATE PROCEDURE Eliminar_CP_Pacote(Carta_Porte INT, Serie VARCHAR(10), Id_Pacote SMALLINT)
BEGIN
    DELETE FROM Cartas_Porte_Pacotes WHERE Cartas_Porte_Pacotes.Carta_Porte = Carta_Porte AND Cartas_Porte_Pacotes.Serie = Serie AND Cartas_Porte_Pacotes.Id_Pacote = Id_Pacote;
END //

CREATE PROCEDURE Eliminar_CP_Pacotes(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    DELETE FROM Cartas_Porte_Pacotes WHERE Cartas_Porte_Pacotes.Carta_Porte = Carta_Porte AND Cartas_Porte_Pacotes.Serie = Serie;
END //

CREATE PROCEDURE ver_CP_Pacotes(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    SELECT p.* FROM Cartas_Porte_Pacotes p WHERE p.Carta_Porte = Carta_Porte AND p.Serie = Serie ORDER BY p.Id_Pacote;
END //

CREATE PROCEDURE ver_CP_Pacote(Carta_Porte INT, Serie VARCHAR(10), Id_Pacote SMALLINT)
BEGIN
    SELECT p.* FROM Cartas_Porte_Pacotes p WHERE p.Carta_Porte = Carta_Porte AND p.Serie = Serie AND p.Id_Pacote = Id_Pacote;
END //

-- Labels.
CREATE PROCEDURE Inserir_Carta_Porte_Etiqueta_2(Carta_Porte_ID CHAR(36), Pacote SMALLINT, Etiqueta TEXT, Carta_Porte_Ext VARCHAR(50), Tipo VARCHAR(10))
BEGIN
    INSERT INTO Cartas_Porte_Etiquetas (Carta_Porte_ID, Pacote, Etiqueta, Carta_Porte_Ext, Tipo) VALUES (Carta_Porte_ID, Pacote, Etiqueta, Carta_Porte_Ext, Tipo);
END //

CREATE PROCEDURE verEtiquetas(ID CHAR(36), Cliente VARCHAR(20))
BEGIN
    SELECT c.CartaPorte, c.Carta_Porte, c.Serie, c.Cliente, e.Pacote, e.Etiqueta, e.Carta_Porte_Ext, e.Tipo, c.NomeDestinatario, c.CidadeDestinatario
    FROM Cartas_Porte_Etiquetas e JOIN Cartas_Porte c ON c.ID = e.Carta_Porte_ID
    WHERE c.ID = ID AND (Cliente IS NULL OR c.Cliente = Cliente) ORDER BY e.Pacote, e.Etiqueta_ID;
END //

CREATE PROCEDURE ver_Carta_Porte_Etiqueta(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    CALL verEtiquetas((SELECT c.ID FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie), NULL);
END //

CREATE PROCEDURE ver_Carta_Porte_Etiqueta_Cliente(Cliente VARCHAR(20), Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    CALL verEtiquetas((SELECT c.ID FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie), IFNULL(Cliente, ''));
END //

CREATE PROCEDURE ver_Carta_Porte_Etiqueta_ID(ID CHAR(36))
BEGIN
    CALL verEtiquetas(ID, NULL);
END //

CREATE PROCEDURE ver_Carta_Porte_Etiqueta_ID_Cliente(ID CHAR(36), Cliente VARCHAR(20))
BEGIN
    CALL verEtiquetas(ID, IFNULL(Cliente, ''));
END //

-- The summary printed with the labels.
CREATE PROCEDURE ver_Carta_Porte_Etiqueta_Resumo(ID CHAR(36))
BEGIN
    SELECT c.CartaPorte, c.Carta_Porte, c.Serie, c.Cliente, c.Servico, c.NomeRemetente, c.NomeDestinatario, c.Morada1Destinatario, c.CodigoPostalDestinatario,
        c.CidadeDestinatario, c.PaisDestinatario, c.Total_Pacotes, c.Total_Kgs, c.Valor, c.Data
    FROM Cartas_Porte c WHERE c.ID = ID;
END //

CREATE PROCEDURE ver_Carta_Porte_Etiqueta_Resumo_2(CartaPorte VARCHAR(20))
BEGIN
    CALL ver_Carta_Porte_Etiqueta_Resumo((SELECT c.ID FROM Cartas_Porte c WHERE CONCAT(c.Serie, c.Carta_Porte) = CartaPorte));
END //

-- Billing: the waybills (of a list of codes <Cartas_Porte><Carta_Porte>code</Carta_Porte>...,
-- or of a period) in three sets: waybills, their packages, their extra charges.
CREATE PROCEDURE verFaturacao(Lista TEXT, DataInicio DATETIME, DataFim DATETIME)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpFaturacao;
    CREATE TEMPORARY TABLE tmpFaturacao AS
    SELECT c.Carta_Porte, c.Serie FROM Cartas_Porte c
    WHERE IF(Lista IS NULL, c.Data BETWEEN DataInicio AND DataFim, FIND_IN_SET(c.CartaPorte, REPLACE(ExtractValue(Lista, '/Cartas_Porte/Carta_Porte'), ' ', ',')) > 0);
    SELECT v.* FROM vCartas_Porte v JOIN tmpFaturacao t ON t.Carta_Porte = v.Carta_Porte AND t.Serie = v.Serie ORDER BY v.Serie, v.Carta_Porte;
    SELECT p.* FROM Cartas_Porte_Pacotes p JOIN tmpFaturacao t ON t.Carta_Porte = p.Carta_Porte AND t.Serie = p.Serie ORDER BY p.Serie, p.Carta_Porte, p.Id_Pacote;
    SELECT e.* FROM Cartas_Porte_Extras e JOIN tmpFaturacao t ON t.Carta_Porte = e.Carta_Porte AND t.Serie = e.Serie;
    DROP TEMPORARY TABLE tmpFaturacao;
END //

CREATE PROCEDURE Ver_CP_Faturacao_Lista(Lista TEXT)
BEGIN
    CALL verFaturacao(IFNULL(Lista, ''), NULL, NULL);
END //

CREATE PROCEDURE Ver_CP_Faturacao(DataInicio DATETIME, DataFim DATETIME)
BEGIN
    CALL verFaturacao(NULL, DataInicio, DataFim);
END //

-- Waybills flagged with a billing error, and the flag cleared once checked.
CREATE PROCEDURE ver_Cartas_Porte_Erro_Faturacao()
BEGIN
    SELECT c.Carta_Porte, c.Serie, c.Utilizador, c.Cliente, u.Nome, c.Servico, c.NomeDestinatario, c.CidadeDestinatario, c.Seguimento_Observacoes, c.Data
    FROM Cartas_Porte c LEFT JOIN Utilizadores u ON u.Username = c.Cliente WHERE c.Erro_Faturacao = 1 ORDER BY c.Data;
END //

CREATE PROCEDURE Registar_Cartas_Porte_Erro_Faturacao_Verificado(Carta_Porte INT, Serie VARCHAR(10))
BEGIN
    UPDATE Cartas_Porte c SET c.Erro_Faturacao = 0 WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
END //

-- The verification backlog: the carrier's waybills not verified yet.
CREATE PROCEDURE Ver_Cartas_Porte_Verificar_Empresa(Data_Inicio DATETIME, Data_Fim DATETIME, Empresa VARCHAR(10))
BEGIN
    SELECT v.* FROM vCartas_Porte v JOIN Servicos s ON s.Servico = v.Servico
    WHERE s.Empresa = Empresa AND v.Verificada = 0 AND v.Estado <> 'Anulada' AND v.Data BETWEEN Data_Inicio AND Data_Fim ORDER BY v.Data;
END //

CREATE PROCEDURE getCartasPortePorValidar(Empresa VARCHAR(10), Filial VARCHAR(10), Dia DATETIME)
BEGIN
    SELECT c.Cliente, c.CartaPorte, c.Data, c.Total_Kgs AS TotalKgs, c.Total_Pacotes AS TotalPacotes
    FROM Cartas_Porte c JOIN Servicos s ON s.Servico = c.Servico LEFT JOIN Utilizadores u ON u.Username = c.Cliente
    WHERE s.Empresa = Empresa AND (Filial IS NULL OR u.Filial = Filial) AND DATE(c.Data) = DATE(Dia) AND c.Verificada = 0 AND c.Estado <> 'Anulada'
    ORDER BY c.Cliente, c.Data;
END //

-- Hand-off to external carriers.
CREATE PROCEDURE Ver_CP_UPS()
BEGIN
    SELECT v.*, s.Empresa_Servico FROM vCartas_Porte v JOIN Servicos s ON s.Servico = v.Servico
    WHERE s.Empresa = 'UPS' AND v.Num_Carta_Porte_Ext IS NULL AND v.Estado <> 'Anulada' ORDER BY v.Data;
END //

CREATE PROCEDURE PesquisaNumeroCartaPorteExt(Numero_Carta_Porte_Ext VARCHAR(50), Empresa VARCHAR(10))
BEGIN
    SELECT c.Serie, c.Carta_Porte, c.CartaPorte FROM Cartas_Porte c LEFT JOIN Servicos s ON s.Servico = c.Servico
    WHERE c.Num_Carta_Porte_Ext = Numero_Carta_Porte_Ext AND (Empresa IS NULL OR IFNULL(c.Empresa_Externa, s.Empresa) = Empresa);
END //

-- The waybills of a carrier (codes <CARTASPORTE><CARTAPORTE>code</CARTAPORTE>...) with their
-- clients, and the pallets of each.
CREATE PROCEDURE Ver_Cartas_Porte_N_Ext(Empresa VARCHAR(10), CartasPorte TEXT)
BEGIN
    SELECT v.*, u.Nome AS Cliente_Nome, u.Conta_Faturacao, u.Desconto_Seguro_Nacional, u.Desconto_Seguro_Internacional, u.Pais
    FROM vCartas_Porte v LEFT JOIN Utilizadores u ON u.Username = v.Cliente LEFT JOIN Servicos s ON s.Servico = v.Servico
    WHERE IFNULL(v.Empresa_Externa, s.Empresa) = Empresa AND FIND_IN_SET(v.CartaPorte, REPLACE(ExtractValue(CartasPorte, '/CARTASPORTE/CARTAPORTE'), ' ', ',')) > 0
    ORDER BY v.Serie, v.Carta_Porte;
    SELECT p.Carta_Porte, p.Serie, CAST(COUNT(*) AS INT) AS Numero_Paletes
    FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie
    WHERE p.Tipo_Pacote LIKE 'PAL%' AND FIND_IN_SET(c.CartaPorte, REPLACE(ExtractValue(CartasPorte, '/CARTASPORTE/CARTAPORTE'), ' ', ',')) > 0
    GROUP BY p.Carta_Porte, p.Serie;
END //

-- The same for UPS, by series and number (<CARTAPORTE><SERIE/><NUMERO/></CARTAPORTE>), with the
-- packages of each by the waybill's ID.
CREATE PROCEDURE Ver_Cartas_Porte_N_Ext_UPS(CartasPorte TEXT)
BEGIN
    SELECT v.*, u.Nome AS Cliente_Nome, u.Conta_Faturacao, u.Desconto_Seguro_Nacional, u.Desconto_Seguro_Internacional, u.Pais
    FROM vCartas_Porte v LEFT JOIN Utilizadores u ON u.Username = v.Cliente
    WHERE INSTR(CartasPorte, CONCAT('<SERIE>', v.Serie, '</SERIE><NUMERO>', LPAD(v.Carta_Porte, 5, '0'), '</NUMERO>')) > 0
    ORDER BY v.Serie, v.Carta_Porte;
    SELECT c.ID, p.Id_Pacote, p.Peso FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie
    WHERE INSTR(CartasPorte, CONCAT('<SERIE>', c.Serie, '</SERIE><NUMERO>', LPAD(c.Carta_Porte, 5, '0'), '</NUMERO>')) > 0;
END //

CREATE PROCEDURE Ver_Carta_Porte_N_Ext_UPS(Empresa VARCHAR(10), Cartas_Porte VARCHAR(20))
BEGIN
    SELECT v.*, u.Nome AS Cliente_Nome, u.Conta_Faturacao, u.Desconto_Seguro_Nacional, u.Desconto_Seguro_Internacional
    FROM vCartas_Porte v LEFT JOIN Utilizadores u ON u.Username = v.Cliente LEFT JOIN Servicos s ON s.Servico = v.Servico
    WHERE v.CartaPorte = Cartas_Porte AND IFNULL(v.Empresa_Externa, s.Empresa) = Empresa;
    SELECT c.ID AS CartaPorte, e.Extra, e.Descricao, e.Valor, e.ValorFornecedor, e.TaxaCombustivel
    FROM Cartas_Porte_Extras e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.CartaPorte = Cartas_Porte;
END //

-- Couriers' deliveries of a day: the rows of state 'Entregue' their code recorded; with COD,
-- the cash each collected.
CREATE PROCEDURE getEstafetaEntregasCODTodos(Data DATETIME)
BEGIN
    SELECT e.Operador AS Estafeta, c.CartaPorte, c.Valor, e.data AS Data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE e.Estado = 'Entregue' AND c.Contra_Reembolso = 1 AND DATE(e.data) = DATE(Data) ORDER BY e.Operador, e.data;
END //

CREATE PROCEDURE getEstafetaEntregasCOD(Estafeta VARCHAR(20), Data DATETIME)
BEGIN
    SELECT e.Operador AS Estafeta, c.CartaPorte, c.Valor, e.data AS Data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE e.Estado = 'Entregue' AND c.Contra_Reembolso = 1 AND e.Operador = Estafeta AND DATE(e.data) = DATE(Data) ORDER BY e.data;
END //

CREATE PROCEDURE getEstafetaEntregasTodasDia(Estafeta VARCHAR(20), Data DATETIME)
BEGIN
    SELECT c.CartaPorte, c.NomeDestinatario, c.CidadeDestinatario, e.Estado, e.data AS Data FROM Cartas_Porte_Estados e
    JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE e.Estado = 'Entregue' AND e.Operador = Estafeta AND DATE(e.data) = DATE(IFNULL(Data, NOW())) ORDER BY e.data;
END //

-- Shipment addresses.
CREATE PROCEDURE Inserir_Morada(Morada CHAR(36), Nome VARCHAR(100), Contacto VARCHAR(100), Telefone VARCHAR(30), Telemovel VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100), Pais VARCHAR(3), Estado VARCHAR(10), Email VARCHAR(255))
BEGIN
    INSERT INTO Moradas (Morada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email)
    VALUES (Morada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email);
END //

CREATE PROCEDURE Alterar_Morada(Morada CHAR(36), Nome VARCHAR(100), Contacto VARCHAR(100), Telefone VARCHAR(30), Telemovel VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100), Pais VARCHAR(3), Estado VARCHAR(10), Email VARCHAR(255))
BEGIN
    UPDATE Moradas m SET m.Nome = Nome, m.Contacto = Contacto, m.Telefone = Telefone, m.Telemovel = Telemovel, m.Morada1 = Morada1, m.Morada2 = Morada2,
        m.CodigoPostal = CodigoPostal, m.Cidade = Cidade, m.Pais = Pais, m.Estado = Estado, m.Email = Email
    WHERE m.Morada = Morada;
END //

-- Inserts the address, or changes it when it exists.
CREATE PROCEDURE GravarMorada(Morada CHAR(36), Nome VARCHAR(100), Contacto VARCHAR(100), Telefone VARCHAR(30), Telemovel VARCHAR(30), Morada1 VARCHAR(100), Morada2 VARCHAR(100), CodigoPostal VARCHAR(20), Cidade VARCHAR(100), Pais VARCHAR(3), Estado VARCHAR(10), Email VARCHAR(255))
BEGIN
    IF EXISTS (SELECT 1 FROM Moradas m WHERE m.Morada = Morada) THEN
        CALL Alterar_Morada(Morada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email);
    ELSE
        CALL Inserir_Morada(Morada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email);
    END IF;
END //

CREATE PROCEDURE Eliminar_Morada(Morada CHAR(36))
BEGIN
    DELETE FROM Moradas WHERE Moradas.Morada = Morada;
END //

CREATE PROCEDURE ver_Moradas()
BEGIN
    SELECT m.* FROM Moradas m ORDER BY m.Nome;
END //

CREATE PROCEDURE ver_Morada(Morada CHAR(36))
BEGIN
    SELECT m.* FROM Moradas m WHERE m.Morada = Morada;
END //

CREATE PROCEDURE getTiposMorada()
BEGIN
    SELECT t.Tipo, t.Descricao FROM TiposMorada t ORDER BY t.Tipo;
END //

DELIMITER ;
