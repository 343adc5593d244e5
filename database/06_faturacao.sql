-- Waybills' billing and after-sale: invoicing and export to the ERP, extra charges and manual
-- prices, billing alerts, tracking and the customers' feed, depot scans and volume audits,
-- deliveries and proofs of delivery (PODs), COD and DAC marks, the UPS import, search, the
-- waybill's log and pre-shipment warnings. The waybill tables are 05_cartas_porte.sql's.

-- Faturada: invoiced; Exportada: sent to the ERP; DataNotificacao: when the client was last told
-- of its states; Data_Prova_Entrega and Assinatura_Prova_Entrega: when the POD came and who signed.
ALTER TABLE Cartas_Porte
    ADD COLUMN IF NOT EXISTS Faturada BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS DataFaturacao DATETIME NULL,
    ADD COLUMN IF NOT EXISTS Exportada BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS DataExportacao DATETIME NULL,
    ADD COLUMN IF NOT EXISTS DataNotificacao DATETIME NULL,
    ADD COLUMN IF NOT EXISTS Data_Prova_Entrega DATETIME NULL,
    ADD COLUMN IF NOT EXISTS Assinatura_Prova_Entrega VARCHAR(100) NULL;

-- The customer's contacts, as the ERP export reads them, and its UPS account.
ALTER TABLE Utilizadores
    ADD COLUMN IF NOT EXISTS Morada VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Codigo_Postal VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS Localidade VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS Telefone VARCHAR(30) NULL,
    ADD COLUMN IF NOT EXISTS Email VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Contacto VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS UPS_Conta VARCHAR(20) NULL;

-- What was done to a waybill, by whom and when, by the waybill's ID.
CREATE TABLE Cartas_Porte_Logs (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CartaPorte CHAR(36) NOT NULL,
    Data DATETIME NOT NULL,
    Operador VARCHAR(50) NULL,
    Descricao TEXT NULL,
    KEY (CartaPorte)
);

-- The kinds of billing alert, and the alerts raised on waybills: handled (Tratado), then approved
-- or refused by the administration (Aprovado, NULL while it waits).
CREATE TABLE AlertasFaturacao (
    Alerta TINYINT UNSIGNED NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Cartas_Porte_Alertas (
    CartaPorte CHAR(36) NOT NULL,
    Alerta TINYINT UNSIGNED NOT NULL,
    Observacoes TEXT NULL,
    Operador VARCHAR(20) NULL,
    Data DATETIME NOT NULL,
    Tratado BOOLEAN NOT NULL DEFAULT 0,
    OperadorTratamento VARCHAR(20) NULL,
    DataTratamento DATETIME NULL,
    Aprovado BOOLEAN NULL,
    OperadorAprovacao VARCHAR(20) NULL,
    DataAprovacao DATETIME NULL,
    PRIMARY KEY (CartaPorte, Alerta)
);

-- The last measure taken of each package's barcode in the depot.
CREATE TABLE Cartas_Porte_Auditorias (
    Barcode VARCHAR(70) NOT NULL PRIMARY KEY,
    Carta_Porte INT NULL,
    Serie VARCHAR(10) NULL,
    Id_Pacote SMALLINT NULL,
    Operador VARCHAR(20) NULL,
    Peso DECIMAL(10,3) NOT NULL DEFAULT 0,
    Comprimento DECIMAL(10,2) NOT NULL DEFAULT 0,
    Largura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Altura DECIMAL(10,2) NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL,
    KEY (Carta_Porte, Serie)
);

-- Digital PODs received and not yet handled, by the waybill's code.
CREATE TABLE PODsDigitais (
    ID CHAR(36) NOT NULL PRIMARY KEY,
    CartaPorte VARCHAR(20) NULL,
    URL VARCHAR(255) NULL,
    Data DATETIME NOT NULL
);

-- Postcodes (by prefix, and locality when given) that bring a warning: Tipo EXTRA (an extra
-- charge), REDUR (a remote area) or UPS (UPS's extended area).
CREATE TABLE CodigosPostais_Avisos (
    Aviso BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Tipo VARCHAR(10) NOT NULL,
    Pais VARCHAR(3) NOT NULL,
    CodigoPostal VARCHAR(20) NOT NULL,
    Localidade VARCHAR(100) NULL,
    Extra VARCHAR(100) NULL
);

-- A package's barcode: its own, else the waybill's code and the package's number on three digits.
CREATE VIEW vFaturacao_Pacotes_BarCode AS
SELECT c.ID, c.CartaPorte, c.Carta_Porte, c.Serie, p.Id_Pacote, IFNULL(p.BarCode, CONCAT(c.CartaPorte, LPAD(p.Id_Pacote, 3, '0'))) AS BarCode
FROM Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie;

DELIMITER //

-- An element's text from XML, escapes undone; NULL when empty.
CREATE FUNCTION Faturacao_XML(x LONGTEXT, caminho VARCHAR(255)) RETURNS TEXT DETERMINISTIC
    RETURN NULLIF(TextoXML(ExtractValue(x, caminho)), '') //

-- The ID of the waybill of that number and series.
CREATE FUNCTION Faturacao_ID(n INT, s VARCHAR(10)) RETURNS CHAR(36) READS SQL DATA
    RETURN (SELECT c.ID FROM Cartas_Porte c WHERE c.Carta_Porte = n AND c.Serie = s) //

CREATE PROCEDURE Faturacao_RegistarLog(ID CHAR(36), Operador VARCHAR(50), Descricao TEXT)
BEGIN
    IF ID IS NOT NULL THEN
        INSERT INTO Cartas_Porte_Logs (CartaPorte, Data, Operador, Descricao) VALUES (ID, NOW(), Operador, Descricao);
    END IF;
END //

-- Invoicing: the day's waybills still to invoice (their codes), those of a list
-- (<CARTASPORTE><CARTAPORTE>code</CARTAPORTE>...) that are cancelled, and the marking as invoiced
-- (<cartas_porte><carta_porte><numero/><serie/></carta_porte>...).
CREATE PROCEDURE Ver_Cartas_Porte_Por_Faturar(Dia DATE)
BEGIN
    SELECT c.CartaPorte FROM Cartas_Porte c
    WHERE DATE(c.Data) = Dia AND c.Faturada = 0 AND IFNULL(c.Estado, '') <> 'Anulada' ORDER BY c.Serie, c.Carta_Porte;
END //

CREATE PROCEDURE verCartasPorteAnulasFaturacao(CartasPorte TEXT)
BEGIN
    SELECT c.CartaPorte FROM Cartas_Porte c
    WHERE c.Estado = 'Anulada' AND INSTR(CartasPorte, CONCAT('<CARTAPORTE>', c.CartaPorte, '</CARTAPORTE>')) > 0 ORDER BY c.CartaPorte;
END //

CREATE PROCEDURE RegistarFaturacao(Cartas_Porte TEXT)
BEGIN
    UPDATE Cartas_Porte c SET c.Faturada = 1, c.DataFaturacao = NOW()
    WHERE INSTR(Cartas_Porte, CONCAT('<numero>', c.Carta_Porte, '</numero><serie>', c.Serie, '</serie>')) > 0;
END //

CREATE PROCEDURE AlterarCartaPorteObservacoes(CartaPorte CHAR(36), Observacoes TEXT, ErroFaturacao BOOLEAN, AcompanhamentoManual BOOLEAN, ServicoFaturacao VARCHAR(10), Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Seguimento_Observacoes = Observacoes, c.Erro_Faturacao = IFNULL(ErroFaturacao, 0),
        c.AcompanhamentoManual = IFNULL(AcompanhamentoManual, 0), c.ServicoFaturacao = ServicoFaturacao, c.Operador = Operador
    WHERE c.ID = CartaPorte;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, 'Observações alteradas');
END //

-- Extra charges, by the waybill's ID; the kinds of extra are the additional costs.
CREATE PROCEDURE InserirCartaPorteCustoExtra(CartaPorte CHAR(36), Extra VARCHAR(10), Descricao VARCHAR(100), Valor DECIMAL(12,2), ValorFornecedor DECIMAL(12,2), TaxaCombustivel DECIMAL(12,4), Operador VARCHAR(20))
BEGIN
    INSERT INTO Cartas_Porte_Extras (Carta_Porte, Serie, Extra, Descricao, Valor, ValorFornecedor, TaxaCombustivel)
    SELECT c.Carta_Porte, c.Serie, Extra, Descricao, IFNULL(Valor, 0), IFNULL(ValorFornecedor, 0), IFNULL(TaxaCombustivel, 0) FROM Cartas_Porte c WHERE c.ID = CartaPorte
    ON DUPLICATE KEY UPDATE Descricao = VALUES(Descricao), Valor = VALUES(Valor), ValorFornecedor = VALUES(ValorFornecedor), TaxaCombustivel = VALUES(TaxaCombustivel);
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Extra ', Extra, ' inserido'));
END //

CREATE PROCEDURE EliminarCartaPorteCustoExtra(CartaPorte CHAR(36), Extra VARCHAR(10), Descricao VARCHAR(100), Operador VARCHAR(20))
BEGIN
    DELETE e FROM Cartas_Porte_Extras e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.ID = CartaPorte AND e.Extra = Extra AND (Descricao IS NULL OR e.Descricao = Descricao);
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Extra ', Extra, ' eliminado'));
END //

CREATE PROCEDURE getExtras()
BEGIN
    SELECT a.CustoAdicional AS Extra, a.Descricao FROM CustosAdicionais a ORDER BY a.CustoAdicional;
END //

CREATE PROCEDURE RegistarPrecoManual(CartaPorte CHAR(36), Valor DECIMAL(12,2), ValorFornecedor DECIMAL(12,2), ValorTaxaCombustivel DECIMAL(12,2), Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.PrecoManual = IFNULL(Valor, 0), c.PrecoManualFornecedor = IFNULL(ValorFornecedor, 0),
        c.PrecoManualTaxaCombustivel = IFNULL(ValorTaxaCombustivel, 0), c.Operador = Operador
    WHERE c.ID = CartaPorte;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Preço manual ', Valor));
END //

-- Billing alerts: raised, removed, handled, then decided by the administration.
CREATE PROCEDURE getAlertasFaturacao()
BEGIN
    SELECT a.Alerta, a.Descricao FROM AlertasFaturacao a ORDER BY a.Alerta;
END //

CREATE PROCEDURE gravarCartaPorteAlerta(CartaPorte CHAR(36), Alerta TINYINT UNSIGNED, Operador VARCHAR(20), Observacoes TEXT)
BEGIN
    INSERT INTO Cartas_Porte_Alertas (CartaPorte, Alerta, Observacoes, Operador, Data) VALUES (CartaPorte, Alerta, Observacoes, Operador, NOW())
    ON DUPLICATE KEY UPDATE Observacoes = VALUES(Observacoes), Operador = VALUES(Operador), Data = VALUES(Data), Tratado = 0, Aprovado = NULL;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Alerta ', Alerta, ' registado'));
END //

CREATE PROCEDURE EliminarCartaPorteAlerta(CartaPorte CHAR(36), Alerta TINYINT UNSIGNED, Operador VARCHAR(20))
BEGIN
    DELETE FROM Cartas_Porte_Alertas WHERE Cartas_Porte_Alertas.CartaPorte = CartaPorte AND Cartas_Porte_Alertas.Alerta = Alerta;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Alerta ', Alerta, ' eliminado'));
END //

CREATE PROCEDURE getCartaPorteAlertaFaturacaoPorAprovarAdministracao()
BEGIN
    SELECT a.CartaPorte, a.Alerta, c.CartaPorte AS Numero, a.Observacoes, a.OperadorTratamento, a.DataTratamento
    FROM Cartas_Porte_Alertas a JOIN Cartas_Porte c ON c.ID = a.CartaPorte
    WHERE a.Tratado = 1 AND a.Aprovado IS NULL ORDER BY a.DataTratamento;
END //

CREATE PROCEDURE getCartaPorteAlertaFaturacaoPorTratar(Alerta TINYINT UNSIGNED)
BEGIN
    SELECT a.CartaPorte, a.Alerta, c.CartaPorte AS Numero, a.Observacoes, a.Operador, a.Data
    FROM Cartas_Porte_Alertas a JOIN Cartas_Porte c ON c.ID = a.CartaPorte
    WHERE a.Alerta = Alerta AND a.Tratado = 0 ORDER BY a.Data;
END //

CREATE PROCEDURE RegistarAlertaTratado(CartaPorte CHAR(36), Alerta TINYINT UNSIGNED, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte_Alertas a SET a.Tratado = 1, a.OperadorTratamento = Operador, a.DataTratamento = NOW()
    WHERE a.CartaPorte = CartaPorte AND a.Alerta = Alerta;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Alerta ', Alerta, ' tratado'));
END //

CREATE PROCEDURE RegistarAlertaAprovarAdministracao(CartaPorte CHAR(36), Alerta TINYINT UNSIGNED, Aprovador BOOLEAN, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte_Alertas a SET a.Aprovado = IFNULL(Aprovador, 0), a.OperadorAprovacao = Operador, a.DataAprovacao = NOW()
    WHERE a.CartaPorte = CartaPorte AND a.Alerta = Alerta;
    CALL Faturacao_RegistarLog(CartaPorte, Operador, CONCAT('Alerta ', Alerta, IF(Aprovador, ' aprovado', ' recusado')));
END //

-- Export to the ERP: the customers (filial, contacts) with waybills not exported yet, of the
-- carrier Empresa and the services <Servicos><Servico>s</Servico>... when given, in three sets:
-- customers, their waybills, the waybills' packages.
CREATE PROCEDURE ver_Cartas_Porte_Exportar(Empresa VARCHAR(10), Servico TEXT)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpFaturacaoExportar;
    CREATE TEMPORARY TABLE tmpFaturacaoExportar AS
    SELECT c.Carta_Porte, c.Serie, c.Cliente FROM Cartas_Porte c JOIN Utilizadores u ON u.Username = c.Cliente LEFT JOIN Servicos s ON s.Servico = c.Servico
    WHERE c.Exportada = 0 AND IFNULL(c.Estado, '') <> 'Anulada' AND (Empresa IS NULL OR s.Empresa = Empresa)
        AND (Servico IS NULL OR INSTR(Servico, CONCAT('<Servico>', c.Servico, '</Servico>')) > 0);
    SELECT u.Username AS UID, u.Username, u.Nome, u.Morada, u.Codigo_Postal, u.Localidade, p.Nome AS PaisNome, u.Telefone, u.Email, u.Contacto, u.Filial
    FROM Utilizadores u LEFT JOIN Paises p ON p.Pais = u.Pais
    WHERE u.Username IN (SELECT t.Cliente FROM tmpFaturacaoExportar t) ORDER BY u.Username;
    SELECT v.*, pr.Nome AS PaisNomeRemetente, pd.Nome AS PaisNomeDestinatario, 1 AS EnviarExportacao, s.Nome AS ServicoNome
    FROM vCartas_Porte v JOIN tmpFaturacaoExportar t ON t.Carta_Porte = v.Carta_Porte AND t.Serie = v.Serie
    LEFT JOIN Paises pr ON pr.Pais = v.PaisRemetente LEFT JOIN Paises pd ON pd.Pais = v.PaisDestinatario LEFT JOIN Servicos s ON s.Servico = v.Servico
    ORDER BY v.Serie, v.Carta_Porte;
    SELECT p.* FROM Cartas_Porte_Pacotes p JOIN tmpFaturacaoExportar t ON t.Carta_Porte = p.Carta_Porte AND t.Serie = p.Serie ORDER BY p.Serie, p.Carta_Porte, p.Id_Pacote;
    DROP TEMPORARY TABLE tmpFaturacaoExportar;
END //

-- Marks the waybills <IDS><ID>id</ID>... as exported, or their pickups; undoes an export.
CREATE PROCEDURE RegistarCartaPorteExportacao(IDs TEXT)
BEGIN
    UPDATE Cartas_Porte c SET c.Exportada = 1, c.DataExportacao = NOW() WHERE INSTR(IDs, CONCAT('<ID>', c.ID, '</ID>')) > 0;
END //

CREATE PROCEDURE RegistarCartaPorteRecolhaExportacao(IDs TEXT)
BEGIN
    UPDATE Cartas_Porte c SET c.Recolha_Exportada = 1 WHERE INSTR(IDs, CONCAT('<ID>', c.ID, '</ID>')) > 0;
END //

CREATE PROCEDURE Anular_Exportacao(Serie VARCHAR(10), Carta_Porte INT, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Exportada = 0, c.DataExportacao = NULL, c.Pri_NumDoc = NULL, c.Pri_TipoDoc = NULL, c.Pri_Serie = NULL, c.Pri_Filial = NULL
    WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Operador, 'Exportação anulada');
END //

-- Tracking: the states of the waybills that match every filter given (AWB: the code or the
-- carrier's number; CodigoPostal: the destination's).
CREATE PROCEDURE Faturacao_Tracking(Cliente VARCHAR(20), AWB VARCHAR(50), Referencia VARCHAR(50), CodigoPostal VARCHAR(20))
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes AS Observacoes, e.data AS Data, e.Operador
    FROM Cartas_Porte_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE (Cliente IS NULL OR c.Cliente = Cliente) AND (AWB IS NULL OR c.CartaPorte = AWB OR c.Num_Carta_Porte_Ext = AWB)
        AND (Referencia IS NULL OR c.ReferenciaCliente = Referencia) AND (CodigoPostal IS NULL OR c.CodigoPostalDestinatario = CodigoPostal)
    ORDER BY c.Serie, c.Carta_Porte, e.data, e.ID;
END //

CREATE PROCEDURE TrackingClienteReferencia(Cliente VARCHAR(20), Referencia VARCHAR(50))
BEGIN
    CALL Faturacao_Tracking(IFNULL(Cliente, ''), NULL, IFNULL(Referencia, ''), NULL);
END //

CREATE PROCEDURE TrackingClienteAWB(Cliente VARCHAR(20), AWB VARCHAR(50))
BEGIN
    CALL Faturacao_Tracking(IFNULL(Cliente, ''), IFNULL(AWB, ''), NULL, NULL);
END //

CREATE PROCEDURE TrackingAWBCodigoPostal(AWB VARCHAR(50), CodigoPostal VARCHAR(20))
BEGIN
    CALL Faturacao_Tracking(NULL, IFNULL(AWB, ''), NULL, IFNULL(CodigoPostal, ''));
END //

CREATE PROCEDURE TrackingAWB(AWB VARCHAR(50))
BEGIN
    CALL Faturacao_Tracking(NULL, IFNULL(AWB, ''), NULL, NULL);
END //

CREATE PROCEDURE TrackingAWBReferencia(AWB VARCHAR(50), Referencia VARCHAR(50))
BEGIN
    CALL Faturacao_Tracking(NULL, IFNULL(AWB, ''), IFNULL(Referencia, ''), NULL);
END //

-- The first waybill that matches the filters given: its header, then its states.
CREATE PROCEDURE TrackingAWB2(CP VARCHAR(50), CodigoPostal VARCHAR(20), Referencia VARCHAR(50), Cliente VARCHAR(20))
BEGIN
    DECLARE vID CHAR(36);
    SELECT c.ID INTO vID FROM Cartas_Porte c
    WHERE (CP IS NULL OR c.CartaPorte = CP OR c.Num_Carta_Porte_Ext = CP) AND (CodigoPostal IS NULL OR c.CodigoPostalDestinatario = CodigoPostal)
        AND (Referencia IS NULL OR c.ReferenciaCliente = Referencia) AND (Cliente IS NULL OR c.Cliente = Cliente)
    ORDER BY c.Data DESC LIMIT 1;
    SELECT c.CartaPorte, c.ReferenciaCliente, c.Data, c.Estado FROM Cartas_Porte c WHERE c.ID = vID;
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes AS Observacoes, e.data AS Data, e.Operador
    FROM Cartas_Porte_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.ID = vID ORDER BY e.data, e.ID;
END //

-- The client's waybills of the references <REFERENCIAS><REFERENCIA>r</REFERENCIA>..., each r XML-escaped.
CREATE PROCEDURE getClienteReferenciaCartasPorte(Cliente VARCHAR(20), Referencias TEXT)
BEGIN
    CALL Logistica_ValoresXML(Referencias, '/REFERENCIAS/REFERENCIA');
    SELECT c.ReferenciaCliente AS Referencia, c.CartaPorte FROM Cartas_Porte c
    WHERE c.Cliente = Cliente AND c.ReferenciaCliente IN (SELECT v.Valor FROM Logistica_Valores v)
    ORDER BY c.ReferenciaCliente, c.CartaPorte;
END //

-- The state of each waybill of <CARTAS_PORTE><CARTA_PORTE>code</CARTA_PORTE>..., and when it came.
CREATE PROCEDURE verificaCartasPorteEstado(Cartas_Porte TEXT)
BEGIN
    SELECT c.CartaPorte, c.Estado, IFNULL((SELECT MAX(e.data) FROM Cartas_Porte_Estados e WHERE e.Carta_Porte = c.Carta_Porte AND e.Serie = c.Serie), c.Data) AS Data
    FROM Cartas_Porte c WHERE INSTR(Cartas_Porte, CONCAT('<CARTA_PORTE>', c.CartaPorte, '</CARTA_PORTE>')) > 0 ORDER BY c.CartaPorte;
END //

CREATE PROCEDURE getCartaPorteID(Cliente VARCHAR(20), CartaPorte VARCHAR(20))
BEGIN
    SELECT c.ID FROM Cartas_Porte c WHERE c.Cliente = Cliente AND c.CartaPorte = CartaPorte;
END //

CREATE PROCEDURE getCartaPorteFilialBrarotra(CartaPorte VARCHAR(50))
BEGIN
    SELECT c.Filial FROM Cartas_Porte c WHERE c.CartaPorte = CartaPorte OR c.Num_Carta_Porte_Ext = CartaPorte LIMIT 1;
END //

-- The customers' feed: waybills whose state changed since the client was last told, and the
-- marking (<Cartas_Porte><Carta_Porte>id</Carta_Porte>...); states, DAC documents and PODs since a date.
CREATE PROCEDURE getCartasPortePorNotificarCliente(Cliente VARCHAR(20))
BEGIN
    SELECT c.ID, c.CartaPorte, c.Estado, MAX(e.data) AS Data
    FROM Cartas_Porte c JOIN Cartas_Porte_Estados e ON e.Carta_Porte = c.Carta_Porte AND e.Serie = c.Serie
    WHERE c.Cliente = Cliente
    GROUP BY c.ID, c.CartaPorte, c.Estado, c.DataNotificacao
    HAVING MAX(e.data) > IFNULL(c.DataNotificacao, '1000-01-01')
    ORDER BY c.CartaPorte;
END //

CREATE PROCEDURE RegistarNotificacaoCartasPorte(Cartas_Porte TEXT)
BEGIN
    UPDATE Cartas_Porte c SET c.DataNotificacao = NOW() WHERE INSTR(Cartas_Porte, CONCAT('<Carta_Porte>', c.ID, '</Carta_Porte>')) > 0;
END //

CREATE PROCEDURE getListaAtualizacaoEstados(Cliente VARCHAR(20), Data DATETIME)
BEGIN
    SELECT e.Carta_Porte, e.Serie, e.Estado, e.observacoes AS Observacoes, e.data AS Data, e.Operador
    FROM Cartas_Porte_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie
    WHERE c.Cliente = Cliente AND e.data >= Data ORDER BY e.data, e.ID;
END //

CREATE PROCEDURE getListaAtualizacaoDACs(Cliente VARCHAR(20), Data DATETIME)
BEGIN
    SELECT c.CartaPorte, c.Prova_Entrega AS URL FROM Cartas_Porte c JOIN Cartas_Porte_DACs d ON d.Carta_Porte = c.Carta_Porte AND d.Serie = c.Serie
    WHERE c.Cliente = Cliente AND c.Prova_Entrega IS NOT NULL AND d.Data_Entrega_Cliente >= Data ORDER BY d.Data_Entrega_Cliente;
END //

CREATE PROCEDURE getListaAtualizacaoPODs(Cliente VARCHAR(20), Data DATETIME)
BEGIN
    SELECT c.CartaPorte, c.Prova_Entrega AS URL FROM Cartas_Porte c
    WHERE c.Cliente = Cliente AND c.Prova_Entrega IS NOT NULL AND c.Data_Prova_Entrega >= Data ORDER BY c.Data_Prova_Entrega;
END //

-- Depot scans: one scan; the day's collected waybills in four sets (waybills, their scanned
-- packages, scans that match no package, packages not scanned); the waybills of a list of
-- barcodes (ArrayOfString, of packages or waybills) and their packages.
CREATE PROCEDURE RegistarPicagem(Barcode VARCHAR(70), Operador VARCHAR(20))
BEGIN
    INSERT INTO Picagens (Barcode, Operador, Data) VALUES (Barcode, Operador, NOW());
END //

CREATE PROCEDURE getCartasPorteRecolhidas(Dia DATETIME)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpFaturacaoPicados;
    DROP TEMPORARY TABLE IF EXISTS tmpFaturacaoRecolhidas;
    CREATE TEMPORARY TABLE tmpFaturacaoPicados AS
    SELECT DISTINCT b.ID, b.Id_Pacote FROM vFaturacao_Pacotes_BarCode b JOIN Picagens p ON p.Barcode = b.BarCode WHERE DATE(p.Data) = DATE(Dia);
    CREATE TEMPORARY TABLE tmpFaturacaoRecolhidas AS SELECT DISTINCT t.ID FROM tmpFaturacaoPicados t;
    SELECT c.ID, c.CartaPorte FROM Cartas_Porte c JOIN tmpFaturacaoRecolhidas r ON r.ID = c.ID ORDER BY c.CartaPorte;
    SELECT t.ID AS Carta_Porte, t.Id_Pacote FROM tmpFaturacaoPicados t ORDER BY t.ID, t.Id_Pacote;
    SELECT p.Barcode, p.Operador, p.Data FROM Picagens p
    WHERE DATE(p.Data) = DATE(Dia) AND NOT EXISTS (SELECT 1 FROM vFaturacao_Pacotes_BarCode b WHERE b.BarCode = p.Barcode) ORDER BY p.Data;
    SELECT b.ID AS Carta_Porte, CONCAT('Volume ', b.Id_Pacote, ' não picado') AS Erro FROM vFaturacao_Pacotes_BarCode b JOIN tmpFaturacaoRecolhidas r ON r.ID = b.ID
    WHERE NOT EXISTS (SELECT 1 FROM tmpFaturacaoPicados t WHERE t.ID = b.ID AND t.Id_Pacote = b.Id_Pacote)
    ORDER BY b.ID, b.Id_Pacote;
    DROP TEMPORARY TABLE tmpFaturacaoPicados;
    DROP TEMPORARY TABLE tmpFaturacaoRecolhidas;
END //

CREATE PROCEDURE verCartasPorteBarCode(BarCodes LONGTEXT)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpFaturacaoBarCodes;
    CREATE TEMPORARY TABLE tmpFaturacaoBarCodes AS
    SELECT DISTINCT b.Carta_Porte, b.Serie FROM vFaturacao_Pacotes_BarCode b
    WHERE INSTR(BarCodes, CONCAT('<string>', b.BarCode, '</string>')) > 0 OR INSTR(BarCodes, CONCAT('<string>', b.CartaPorte, '</string>')) > 0;
    SELECT v.* FROM vCartas_Porte v JOIN tmpFaturacaoBarCodes t ON t.Carta_Porte = v.Carta_Porte AND t.Serie = v.Serie ORDER BY v.Serie, v.Carta_Porte;
    SELECT CAST(c.ID AS VARCHAR(36)) AS ID, p.* FROM Cartas_Porte_Pacotes p JOIN tmpFaturacaoBarCodes t ON t.Carta_Porte = p.Carta_Porte AND t.Serie = p.Serie
    JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie ORDER BY p.Serie, p.Carta_Porte, p.Id_Pacote;
    DROP TEMPORARY TABLE tmpFaturacaoBarCodes;
END //

-- A package measured in the depot (the last measure of a barcode stands); the waybill's audited
-- weight is the sum of its packages'. Many at once: ArrayOfAuditoriaVolume.
CREATE PROCEDURE registarAuditoriaVolume(Operador VARCHAR(20), Barcode VARCHAR(70), Peso DECIMAL(10,3), Comprimento DECIMAL(10,2), Largura DECIMAL(10,2), Altura DECIMAL(10,2))
BEGIN
    DECLARE n INT;
    DECLARE s VARCHAR(10);
    DECLARE pacote SMALLINT;
    SELECT b.Carta_Porte, b.Serie, b.Id_Pacote INTO n, s, pacote FROM vFaturacao_Pacotes_BarCode b WHERE b.BarCode = Barcode LIMIT 1;
    REPLACE INTO Cartas_Porte_Auditorias (Barcode, Carta_Porte, Serie, Id_Pacote, Operador, Peso, Comprimento, Largura, Altura, Data)
    VALUES (Barcode, n, s, pacote, Operador, IFNULL(Peso, 0), IFNULL(Comprimento, 0), IFNULL(Largura, 0), IFNULL(Altura, 0), NOW());
    UPDATE Cartas_Porte c SET c.PesoAuditado = (SELECT SUM(a.Peso) FROM Cartas_Porte_Auditorias a WHERE a.Carta_Porte = c.Carta_Porte AND a.Serie = c.Serie)
    WHERE c.Carta_Porte = n AND c.Serie = s;
END //

CREATE PROCEDURE registarAuditoriaVolumes(Volumes LONGTEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    WHILE i <= ExtractValue(Volumes, 'count(/ArrayOfAuditoriaVolume/AuditoriaVolume)') DO
        CALL registarAuditoriaVolume(Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Operador')),
            Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Barcode')),
            Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Peso')),
            Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Comprimento')),
            Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Largura')),
            Faturacao_XML(Volumes, CONCAT('/ArrayOfAuditoriaVolume/AuditoriaVolume[', i, ']/Altura')));
        SET i = i + 1;
    END WHILE;
END //

-- Deliveries: the states couriers report (ArrayOfRegistoEntrega, by the waybill's code); the
-- PODs, by the carrier's number or by series and number, which also wait in PODsDigitais until
-- handled (ArrayOfGuid); a guide's waybills (<CartasPorte><CartaPorte>id</CartaPorte>...).
CREATE PROCEDURE RegistarEntregas(Entregas LONGTEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE n INT;
    DECLARE s VARCHAR(10);
    DECLARE d VARCHAR(40);
    WHILE i <= ExtractValue(Entregas, 'count(/ArrayOfRegistoEntrega/RegistoEntrega)') DO
        SET n = NULL;
        SELECT c.Carta_Porte, c.Serie INTO n, s FROM Cartas_Porte c
        WHERE c.CartaPorte = ExtractValue(Entregas, CONCAT('/ArrayOfRegistoEntrega/RegistoEntrega[', i, ']/CartaPorte')) LIMIT 1;
        SET d = Faturacao_XML(Entregas, CONCAT('/ArrayOfRegistoEntrega/RegistoEntrega[', i, ']/Data'));
        IF n IS NOT NULL THEN
            CALL mudarEstadoCartaPorte(n, s, Faturacao_XML(Entregas, CONCAT('/ArrayOfRegistoEntrega/RegistoEntrega[', i, ']/Estado')),
                Faturacao_XML(Entregas, CONCAT('/ArrayOfRegistoEntrega/RegistoEntrega[', i, ']/Observacoes')), NULL,
                IF(d IS NULL OR d < '1900', NULL, CAST(LEFT(d, 19) AS DATETIME)));
        END IF;
        SET i = i + 1;
    END WHILE;
END //

CREATE PROCEDURE Faturacao_RegistarProva(n INT, s VARCHAR(10), Assinatura VARCHAR(100), Prova_Entrega VARCHAR(255))
BEGIN
    UPDATE Cartas_Porte c SET c.Prova_Entrega = Prova_Entrega, c.Data_Prova_Entrega = NOW(), c.Assinatura_Prova_Entrega = IFNULL(Assinatura, c.Assinatura_Prova_Entrega)
    WHERE c.Carta_Porte = n AND c.Serie = s;
    INSERT INTO PODsDigitais (ID, CartaPorte, URL, Data) SELECT UUID(), c.CartaPorte, Prova_Entrega, NOW() FROM Cartas_Porte c WHERE c.Carta_Porte = n AND c.Serie = s;
END //

CREATE PROCEDURE Inserir_Prova_Entrega_2(Empresa_Externa VARCHAR(10), Num_Carta_Porte_Ext VARCHAR(50), Prova_Entrega VARCHAR(255))
BEGIN
    DECLARE n INT;
    DECLARE s VARCHAR(10);
    SELECT c.Carta_Porte, c.Serie INTO n, s FROM Cartas_Porte c LEFT JOIN Servicos sv ON sv.Servico = c.Servico
    WHERE c.Num_Carta_Porte_Ext = Num_Carta_Porte_Ext AND IFNULL(c.Empresa_Externa, sv.Empresa) = Empresa_Externa LIMIT 1;
    CALL Faturacao_RegistarProva(n, s, NULL, Prova_Entrega);
END //

CREATE PROCEDURE Inserir_Prova_Entrega_Int(Serie VARCHAR(10), Carta_Porte VARCHAR(20), Assinatura VARCHAR(100), Prova_Entrega VARCHAR(255))
BEGIN
    CALL Faturacao_RegistarProva(CAST(Carta_Porte AS INT), Serie, Assinatura, Prova_Entrega);
END //

CREATE PROCEDURE getPODsDigitais()
BEGIN
    SELECT p.ID, p.CartaPorte, p.URL FROM PODsDigitais p ORDER BY p.Data, p.CartaPorte;
END //

CREATE PROCEDURE EliminarPODsDigitais(PODs LONGTEXT)
BEGIN
    DELETE FROM PODsDigitais WHERE INSTR(PODs, CONCAT('<guid>', PODsDigitais.ID, '</guid>')) > 0;
END //

CREATE PROCEDURE Ver_Cartas_Porte_Guia(CartasPorte TEXT)
BEGIN
    SELECT v.*, u.Nome AS NomeCliente, s.Nome AS NomeServico
    FROM vCartas_Porte v LEFT JOIN Utilizadores u ON u.Username = v.Cliente LEFT JOIN Servicos s ON s.Servico = v.Servico
    WHERE INSTR(CartasPorte, CONCAT('<CartaPorte>', v.ID, '</CartaPorte>')) > 0 ORDER BY v.Serie, v.Carta_Porte;
END //

-- COD and DAC marks on a waybill, and the CODs not yet remitted.
CREATE PROCEDURE AdicionarCartaPorteCOD(Serie VARCHAR(10), Carta_Porte INT, Valor DECIMAL(12,2), Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Contra_Reembolso = 1, c.Contra_Reembolso_Valor = IFNULL(Valor, 0) WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    INSERT INTO Cartas_Porte_CODs (Carta_Porte, Serie, Valor) SELECT c.Carta_Porte, c.Serie, Valor FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie
    ON DUPLICATE KEY UPDATE Valor = VALUES(Valor);
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Operador, CONCAT('COD ', Valor));
END //

CREATE PROCEDURE AnularCartaPorteCOD(Serie VARCHAR(10), Carta_Porte INT, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Contra_Reembolso = 0, c.Contra_Reembolso_Valor = 0 WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    DELETE FROM Cartas_Porte_CODs WHERE Cartas_Porte_CODs.Carta_Porte = Carta_Porte AND Cartas_Porte_CODs.Serie = Serie;
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Operador, 'COD anulado');
END //

CREATE PROCEDURE AdicionarCartaPorteDAC(Serie VARCHAR(10), Carta_Porte INT, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.DAC = 1 WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    INSERT IGNORE INTO Cartas_Porte_DACs (Carta_Porte, Serie) SELECT c.Carta_Porte, c.Serie FROM Cartas_Porte c WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Operador, 'DAC');
END //

CREATE PROCEDURE AnularCartaPorteDAC(Serie VARCHAR(10), Carta_Porte INT, Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.DAC = 0 WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    DELETE FROM Cartas_Porte_DACs WHERE Cartas_Porte_DACs.Carta_Porte = Carta_Porte AND Cartas_Porte_DACs.Serie = Serie;
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Operador, 'DAC anulado');
END //

CREATE PROCEDURE Ver_Cartas_Porte_COD()
BEGIN
    SELECT c.Carta_Porte, c.Serie, c.CartaPorte, c.Cliente, u.Nome, c.NomeDestinatario, c.CidadeDestinatario, d.Valor, d.Data_Entrada, d.Meio_Pagamento_Entrada, c.Estado
    FROM Cartas_Porte c JOIN Cartas_Porte_CODs d ON d.Carta_Porte = c.Carta_Porte AND d.Serie = c.Serie LEFT JOIN Utilizadores u ON u.Username = c.Cliente
    WHERE c.Contra_Reembolso = 1 AND d.ID_Envio IS NULL ORDER BY c.Serie, c.Carta_Porte;
END //

-- UPS: the customers' accounts, the carrier numbers already known (ArrayOfString), and the import
-- of the shipments (ArrayOfClsCartas_Porte, each with its packages): the default series and the
-- next number when none is given.
CREATE PROCEDURE getContasUPS()
BEGIN
    SELECT u.UPS_Conta AS Conta, u.Codigo_Postal AS CodigoPostal, u.Pais, p.Nome AS PaisNome
    FROM Utilizadores u LEFT JOIN Paises p ON p.Pais = u.Pais WHERE IFNULL(u.UPS_Conta, '') <> '' ORDER BY u.UPS_Conta;
END //

CREATE PROCEDURE ExistTrackingNumbers(TrackingNumbers LONGTEXT)
BEGIN
    SELECT p.Carta_Porte_Ext FROM Cartas_Porte_Pacotes p WHERE INSTR(TrackingNumbers, CONCAT('<string>', p.Carta_Porte_Ext, '</string>')) > 0
    UNION
    SELECT c.Num_Carta_Porte_Ext FROM Cartas_Porte c WHERE INSTR(TrackingNumbers, CONCAT('<string>', c.Num_Carta_Porte_Ext, '</string>')) > 0;
END //

CREATE PROCEDURE InserirCartasPorteUPS(CartasPorte LONGTEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE j INT;
    DECLARE x VARCHAR(100);
    DECLARE y VARCHAR(150);
    DECLARE n INT;
    DECLARE s VARCHAR(10);
    DECLARE d VARCHAR(40);
    WHILE i <= ExtractValue(CartasPorte, 'count(/ArrayOfClsCartas_Porte/clsCartas_Porte)') DO
        SET x = CONCAT('/ArrayOfClsCartas_Porte/clsCartas_Porte[', i, ']/');
        SET s = IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Serie')), (SELECT r.Serie FROM Series r ORDER BY r.Por_Defeito DESC, r.Serie LIMIT 1));
        SET n = IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Carta_Porte')), 0);
        IF n = 0 THEN
            SET n = Serie_Proximo_Numero(s);
        END IF;
        SET d = Faturacao_XML(CartasPorte, CONCAT(x, 'Data'));
        INSERT INTO Cartas_Porte (Carta_Porte, Serie, ID, CartaPorte, Data, Estado, Utilizador, Cliente, Servico, NomeRemetente, TelefoneRemetente, Morada1Remetente, Morada2Remetente,
            CodigoPostalRemetente, CidadeRemetente, PaisRemetente, NomeDestinatario, TelefoneDestinatario, Morada1Destinatario, Morada2Destinatario, CodigoPostalDestinatario,
            CidadeDestinatario, PaisDestinatario, Empresa_Externa, Num_Carta_Porte_Ext, Servico_Ext, Tipo_Pacote, ReferenciaCliente, Valor, Total_Kgs, Total_Pacotes)
        VALUES (n, s, UUID(), IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'CartaPorte')), CONCAT(s, LPAD(n, 5, '0'))),
            IF(d IS NULL OR d < '1900', NOW(), CAST(LEFT(d, 19) AS DATETIME)), IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Estado')), 'Registada'),
            Faturacao_XML(CartasPorte, CONCAT(x, 'Utilizador')), Faturacao_XML(CartasPorte, CONCAT(x, 'Cliente')), Faturacao_XML(CartasPorte, CONCAT(x, 'Servico')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'NomeRemetente')), Faturacao_XML(CartasPorte, CONCAT(x, 'TelefoneRemetente')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'Morada1Remetente')), Faturacao_XML(CartasPorte, CONCAT(x, 'Morada2Remetente')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'CodigoPostalRemetente')), Faturacao_XML(CartasPorte, CONCAT(x, 'CidadeRemetente')), Faturacao_XML(CartasPorte, CONCAT(x, 'PaisRemetente')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'NomeDestinatario')), Faturacao_XML(CartasPorte, CONCAT(x, 'TelefoneDestinatario')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'Morada1Destinatario')), Faturacao_XML(CartasPorte, CONCAT(x, 'Morada2Destinatario')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'CodigoPostalDestinatario')), Faturacao_XML(CartasPorte, CONCAT(x, 'CidadeDestinatario')), Faturacao_XML(CartasPorte, CONCAT(x, 'PaisDestinatario')),
            IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Empresa_Externa')), 'UPS'), Faturacao_XML(CartasPorte, CONCAT(x, 'Num_Carta_Porte_Ext')),
            Faturacao_XML(CartasPorte, CONCAT(x, 'Servico_Ext')), Faturacao_XML(CartasPorte, CONCAT(x, 'Tipo_Pacote')), Faturacao_XML(CartasPorte, CONCAT(x, 'ReferenciaCliente')),
            IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Valor')), 0), IFNULL(Faturacao_XML(CartasPorte, CONCAT(x, 'Total_Kgs')), 0),
            ExtractValue(CartasPorte, CONCAT('count(', x, 'Pacotes/clsCP_Pacotes)')));
        UPDATE Series r SET r.Ultimo_Numero = GREATEST(r.Ultimo_Numero, n) WHERE r.Serie = s;
        SET j = 1;
        WHILE j <= ExtractValue(CartasPorte, CONCAT('count(', x, 'Pacotes/clsCP_Pacotes)')) DO
            SET y = CONCAT(x, 'Pacotes/clsCP_Pacotes[', j, ']/');
            INSERT INTO Cartas_Porte_Pacotes (Carta_Porte, Serie, Id_Pacote, Tipo_Pacote, Descricao, Peso, Comprimento, Largura, Altura, Carta_Porte_Ext)
            VALUES (n, s, IFNULL(NULLIF(Faturacao_XML(CartasPorte, CONCAT(y, 'Id_Pacote')), '0'), j), Faturacao_XML(CartasPorte, CONCAT(y, 'Tipo_Pacote')),
                Faturacao_XML(CartasPorte, CONCAT(y, 'Descricao')), IFNULL(Faturacao_XML(CartasPorte, CONCAT(y, 'Peso')), 0),
                IFNULL(Faturacao_XML(CartasPorte, CONCAT(y, 'Comprimento')), 0), IFNULL(Faturacao_XML(CartasPorte, CONCAT(y, 'Largura')), 0),
                IFNULL(Faturacao_XML(CartasPorte, CONCAT(y, 'Altura')), 0), Faturacao_XML(CartasPorte, CONCAT(y, 'Carta_Porte_Ext')));
            SET j = j + 1;
        END WHILE;
        INSERT INTO Cartas_Porte_Estados (Carta_Porte, Serie, Estado, data) VALUES (n, s, 'Registada', NOW());
        SET i = i + 1;
    END WHILE;
END //

-- The next waybill code of the default series (not reserved).
CREATE PROCEDURE getCartaPorteProximoNumero()
BEGIN
    DECLARE s VARCHAR(10);
    SET s = (SELECT r.Serie FROM Series r ORDER BY r.Por_Defeito DESC, r.Serie LIMIT 1);
    SELECT CONCAT(s, LPAD(Serie_Proximo_Numero(s), 5, '0')) AS CartaPorte;
END //

-- Search (a serialized PesquisaCartasPorte: client, part of the code, carrier number or reference,
-- dates, page), with the total and the page on every row; the log; amendments.
CREATE PROCEDURE PesquisaCartasPorte(Parametros LONGTEXT)
BEGIN
    DECLARE vCliente VARCHAR(20) DEFAULT Faturacao_XML(Parametros, '/PesquisaCartasPorte/Cliente');
    DECLARE vTexto VARCHAR(50) DEFAULT Faturacao_XML(Parametros, '/PesquisaCartasPorte/CartaPorte');
    DECLARE vInicio VARCHAR(40) DEFAULT Faturacao_XML(Parametros, '/PesquisaCartasPorte/DataInicio');
    DECLARE vFim VARCHAR(40) DEFAULT Faturacao_XML(Parametros, '/PesquisaCartasPorte/DataFim');
    DECLARE vPagina INT DEFAULT GREATEST(IFNULL(Faturacao_XML(Parametros, '/PesquisaCartasPorte/Paginacao/PageNumber'), 1), 1);
    DECLARE vTamanho INT DEFAULT IFNULL(NULLIF(Faturacao_XML(Parametros, '/PesquisaCartasPorte/Paginacao/PageSize'), '0'), 1000000);
    DECLARE vSaltar INT DEFAULT (vPagina - 1) * vTamanho;
    SELECT v.*, s.Nome AS NomeServico, u.Nome AS NomeCliente, CAST(COUNT(*) OVER () AS INT) AS TotalItems, vPagina AS PageNumber
    FROM vCartas_Porte v LEFT JOIN Servicos s ON s.Servico = v.Servico LEFT JOIN Utilizadores u ON u.Username = v.Cliente
    WHERE (vCliente IS NULL OR v.Cliente = vCliente)
        AND (vTexto IS NULL OR v.CartaPorte LIKE CONCAT('%', vTexto, '%') OR v.Num_Carta_Porte_Ext = vTexto OR v.ReferenciaCliente = vTexto)
        AND (vInicio IS NULL OR v.Data >= CAST(LEFT(vInicio, 19) AS DATETIME)) AND (vFim IS NULL OR v.Data <= CAST(LEFT(vFim, 19) AS DATETIME))
    ORDER BY v.Data DESC, v.Serie, v.Carta_Porte
    LIMIT vSaltar, vTamanho;
END //

CREATE PROCEDURE getCartaPorteLogs(Serie VARCHAR(10), Carta_Porte INT)
BEGIN
    SELECT l.Data, l.Operador, l.Descricao FROM Cartas_Porte_Logs l JOIN Cartas_Porte c ON c.ID = l.CartaPorte
    WHERE c.Serie = Serie AND c.Carta_Porte = Carta_Porte ORDER BY l.Data, l.ID;
END //

CREATE PROCEDURE getCartaPorteIDLogs(ID CHAR(36))
BEGIN
    SELECT l.Data, l.Operador, l.Descricao FROM Cartas_Porte_Logs l WHERE l.CartaPorte = ID ORDER BY l.Data, l.ID;
END //

CREATE PROCEDURE Alterar_Carta_Porte_Servico(Carta_Porte INT, Serie VARCHAR(10), Servico VARCHAR(10), Utilizador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Servico = Servico, c.Operador = Utilizador WHERE c.Carta_Porte = Carta_Porte AND c.Serie = Serie;
    CALL Faturacao_RegistarLog(Faturacao_ID(Carta_Porte, Serie), Utilizador, CONCAT('Serviço alterado para ', Servico));
END //

CREATE PROCEDURE AlterarCartaPorteCliente(ID CHAR(36), Cliente VARCHAR(20), Operador VARCHAR(20))
BEGIN
    UPDATE Cartas_Porte c SET c.Cliente = Cliente, c.Operador = Operador WHERE c.ID = ID;
    CALL Faturacao_RegistarLog(ID, Operador, CONCAT('Cliente alterado para ', Cliente));
END //

-- A client asks to cancel one of its waybills; another's waybill is refused.
CREATE PROCEDURE PedidoAnulacaoCartaPorteCliente(CartaPorte CHAR(36), Cliente VARCHAR(20))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM Cartas_Porte c WHERE c.ID = CartaPorte AND c.Cliente = Cliente) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Carta de porte inexistente ou de outro cliente';
    END IF;
    CALL Faturacao_RegistarLog(CartaPorte, Cliente, 'Pedido de anulação pelo cliente');
END //

-- Pre-shipment warnings: the extras of the service and of the origin's and destination's
-- postcodes, the remote areas, UPS's extended area, the EU, and whether the service reaches the country.
CREATE PROCEDURE getCartasPorteAvisosExtras(Cliente VARCHAR(20), Servico VARCHAR(10), CodigoPostalOrigem VARCHAR(20), LocalidadeOrigem VARCHAR(100), PaisOrigem VARCHAR(3),
    CodigoPostalDestino VARCHAR(20), LocalidadeDestino VARCHAR(100), PaisDestino VARCHAR(3), TipoPacote VARCHAR(10))
BEGIN
    SELECT ca.Descricao AS Extra FROM Servicos_CustosAdicionais sc JOIN CustosAdicionais ca ON ca.CustoAdicional = sc.CustoAdicional WHERE sc.Servico = Servico
    UNION
    SELECT a.Extra FROM CodigosPostais_Avisos a
    WHERE a.Tipo = 'EXTRA' AND ((a.Pais = PaisOrigem AND CodigoPostalOrigem LIKE CONCAT(a.CodigoPostal, '%') AND (a.Localidade IS NULL OR a.Localidade = LocalidadeOrigem))
        OR (a.Pais = PaisDestino AND CodigoPostalDestino LIKE CONCAT(a.CodigoPostal, '%') AND (a.Localidade IS NULL OR a.Localidade = LocalidadeDestino)));
END //

CREATE PROCEDURE getCartasPorteAvisosRedur(CodigoPostalDestino VARCHAR(20), PaisDestino VARCHAR(3))
BEGIN
    SELECT a.Extra FROM CodigosPostais_Avisos a WHERE a.Tipo = 'REDUR' AND a.Pais = PaisDestino AND CodigoPostalDestino LIKE CONCAT(a.CodigoPostal, '%');
END //

CREATE PROCEDURE getSeZonaExtentidaUPS(CodigoPostalDestino VARCHAR(20), LocalidadeDestino VARCHAR(100), PaisDestino VARCHAR(3))
BEGIN
    SELECT a.Aviso FROM CodigosPostais_Avisos a WHERE a.Tipo = 'UPS' AND a.Pais = PaisDestino AND CodigoPostalDestino LIKE CONCAT(a.CodigoPostal, '%')
        AND (a.Localidade IS NULL OR a.Localidade = LocalidadeDestino);
END //

CREATE PROCEDURE getSePaisUE(PaisDestino VARCHAR(3))
BEGIN
    SELECT p.Pais FROM Paises p WHERE p.Pais = PaisDestino AND p.UE = 1;
END //

CREATE PROCEDURE getSeServicoZona(Servico VARCHAR(10), PaisDestino VARCHAR(3))
BEGIN
    SELECT zonaServico(NULL, Servico, PaisDestino, NULL) AS Zona FROM DUAL WHERE zonaServico(NULL, Servico, PaisDestino, NULL) IS NOT NULL;
END //

DELIMITER ;
