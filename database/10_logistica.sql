-- Logistics: the clients' stored boxes, warehouse positions, goods-in packing lists and their
-- entries, import templates, shipping requests with their locator lines and states.
-- Clients are users (Utilizadores); a request's address is a row of Moradas; a shipped request
-- points at its waybill by the waybill's ID (Cartas_Porte).

CREATE TABLE Posicoes_Logisticas (
    Posicao_Logistica VARCHAR(20) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- A goods-in packing list, with its code PL and the number; Finalizada once closed; DataEnvio
-- once reported to the client.
CREATE TABLE PackingLists (
    ID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PackingList VARCHAR(20) NOT NULL UNIQUE,
    Cliente VARCHAR(20) NULL,
    Data DATETIME NOT NULL DEFAULT NOW(),
    Finalizada BOOLEAN NOT NULL DEFAULT 0,
    DataFinalizacao DATETIME NULL,
    BarcodeFecho VARCHAR(50) NULL,
    DataEnvio DATETIME NULL
);

-- The boxes a client announced for a packing list (goods-in entries).
CREATE TABLE Entradas_Caixas (
    PackingList VARCHAR(20) NOT NULL,
    BarCode VARCHAR(50) NOT NULL,
    Localizador VARCHAR(50) NOT NULL DEFAULT '',
    PedidoCliente VARCHAR(50) NOT NULL DEFAULT '',
    Itens INT NOT NULL DEFAULT 0,
    PRIMARY KEY (PackingList, BarCode)
);

-- A client's box in the warehouse: Numero counts the boxes of its locator; Data_Saida is set when
-- it is scanned into a shipping request (Pedido_Expedicao) and leaves; CartaPorte is the waybill
-- code it left on.
CREATE TABLE Caixas (
    Caixa CHAR(36) NOT NULL DEFAULT (UUID()) PRIMARY KEY,
    ID BIGINT NOT NULL AUTO_INCREMENT UNIQUE,
    Cliente VARCHAR(20) NULL,
    Localizador VARCHAR(50) NOT NULL DEFAULT '',
    Numero INT NOT NULL DEFAULT 0,
    Posicao_Logistica VARCHAR(20) NULL,
    Data_Entrada DATETIME NULL,
    Data_Saida DATETIME NULL,
    Encomenda VARCHAR(50) NULL,
    Fornecedor VARCHAR(100) NULL,
    Cliente_Final VARCHAR(50) NULL,
    Palete VARCHAR(50) NULL,
    PackingList VARCHAR(20) NULL,
    BarCode VARCHAR(50) NULL UNIQUE,
    PedidoCliente VARCHAR(50) NOT NULL DEFAULT '',
    Observacoes VARCHAR(255) NULL,
    Itens INT NOT NULL DEFAULT 0,
    DataPicagem DATETIME NULL,
    Pedido_Expedicao CHAR(36) NULL,
    CartaPorte VARCHAR(20) NULL,
    KEY (Cliente, Localizador)
);

-- Import-file templates, by type (the TiposModelosLogistica member name).
CREATE TABLE Logistica_Modelos (
    Tipo VARCHAR(30) NOT NULL,
    Modelo VARCHAR(50) NOT NULL,
    Descricao VARCHAR(100) NULL,
    PRIMARY KEY (Tipo, Modelo)
);

-- A shipping request: Carta_Porte is the ID of the waybill it left on (DataExpedicao);
-- DataFinalizacao closes it incomplete; DataEnvio once reported to the client.
CREATE TABLE Pedidos_Expedicao (
    Pedido_Expedicao CHAR(36) NOT NULL PRIMARY KEY,
    Numero BIGINT NOT NULL UNIQUE,
    Cliente VARCHAR(20) NULL,
    Cliente_Final VARCHAR(50) NULL,
    Morada CHAR(36) NULL,
    Referencia VARCHAR(50) NULL,
    SemExpedicao BOOLEAN NOT NULL DEFAULT 0,
    Operador VARCHAR(20) NULL,
    ValorCobranca DECIMAL(12,2) NULL,
    CobrancaDinheiro BOOLEAN NOT NULL DEFAULT 0,
    Observacoes VARCHAR(255) NULL,
    Data DATETIME NOT NULL DEFAULT NOW(),
    Carta_Porte CHAR(36) NULL,
    DataExpedicao DATETIME NULL,
    DataFinalizacao DATETIME NULL,
    OperadorFinalizacao VARCHAR(20) NULL,
    DataEnvio DATETIME NULL
);

-- The boxes asked for: NCaixas of a locator (and client order).
CREATE TABLE Pedidos_Expedicao_Localizadores (
    Pedido_Expedicao CHAR(36) NOT NULL,
    Cliente VARCHAR(20) NULL,
    Localizador VARCHAR(50) NOT NULL DEFAULT '',
    NCaixas SMALLINT NOT NULL DEFAULT 0,
    PedidoCliente VARCHAR(50) NOT NULL DEFAULT '',
    KEY (Pedido_Expedicao)
);

-- The states a request went through; DataEnvio once reported to the client.
CREATE TABLE Pedidos_Expedicao_Estados (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Pedido_Expedicao CHAR(36) NOT NULL,
    Estado VARCHAR(30) NOT NULL,
    Data DATETIME NOT NULL DEFAULT NOW(),
    DataEnvio DATETIME NULL
);

-- A box's columns as the callers read them: the request as its number, in text; the final
-- client's entry of the client's address book (Enderecos, by its code).
CREATE VIEW vCaixas AS
SELECT c.Caixa, c.Cliente, u.Nome AS ClienteNome, c.Localizador, c.Numero, c.Posicao_Logistica, p.Descricao,
    c.Data_Entrada, c.Data_Saida, c.Encomenda, c.Fornecedor, c.Cliente_Final, c.Palete, c.PackingList, c.BarCode,
    c.PedidoCliente, c.Observacoes, CAST(pe.Numero AS CHAR) AS PedidoExpedicao, pe.Referencia AS PedidoExpedicaoReferencia,
    c.Itens, c.DataPicagem, c.Pedido_Expedicao,
    e.ID_Endereco, e.Nome, e.Contacto, e.Telefone, e.Morada1, e.Morada2, e.CodigoPostal, e.Cidade, e.Pais, e.Email, e.USA_Estado
FROM Caixas c
LEFT JOIN Utilizadores u ON u.Username = c.Cliente
LEFT JOIN Enderecos e ON e.Cliente = c.Cliente AND e.Codigo = c.Cliente_Final
LEFT JOIN Posicoes_Logisticas p ON p.Posicao_Logistica = c.Posicao_Logistica
LEFT JOIN Pedidos_Expedicao pe ON pe.Pedido_Expedicao = c.Pedido_Expedicao;

DELIMITER //

-- The values at Caminho of an XML list, into the temporary table Logistica_Valores.
CREATE PROCEDURE Logistica_ValoresXML(Xml TEXT, Caminho VARCHAR(100))
BEGIN
    DECLARE i INT DEFAULT 1;
    CREATE TEMPORARY TABLE IF NOT EXISTS Logistica_Valores (Valor VARCHAR(100));
    DELETE FROM Logistica_Valores;
    WHILE i <= ExtractValue(Xml, CONCAT('count(', Caminho, ')')) DO
        INSERT INTO Logistica_Valores (Valor) VALUES (TextoXML(ExtractValue(Xml, CONCAT(Caminho, '[', i, ']'))));
        SET i = i + 1;
    END WHILE;
END //

-- Warehouse positions.
CREATE PROCEDURE Inserir_Posicao_Logistica(Posicao_Logistica VARCHAR(20), Descricao VARCHAR(100))
BEGIN
    INSERT INTO Posicoes_Logisticas (Posicao_Logistica, Descricao) VALUES (Posicao_Logistica, Descricao);
END //

CREATE PROCEDURE Alterar_Posicao_Logistica(Posicao_Logistica VARCHAR(20), Descricao VARCHAR(100))
BEGIN
    UPDATE Posicoes_Logisticas p SET p.Descricao = Descricao WHERE p.Posicao_Logistica = Posicao_Logistica;
END //

CREATE PROCEDURE Eliminar_Posicao_Logistica(Posicao_Logistica VARCHAR(20))
BEGIN
    DELETE FROM Posicoes_Logisticas WHERE Posicoes_Logisticas.Posicao_Logistica = Posicao_Logistica;
END //

CREATE PROCEDURE ver_Posicoes_Logisticas()
BEGIN
    SELECT p.Posicao_Logistica, p.Descricao FROM Posicoes_Logisticas p ORDER BY p.Posicao_Logistica;
END //

CREATE PROCEDURE ver_Posicao_Logistica(Posicao_Logistica VARCHAR(20))
BEGIN
    SELECT p.Posicao_Logistica, p.Descricao FROM Posicoes_Logisticas p WHERE p.Posicao_Logistica = Posicao_Logistica;
END //

-- Boxes. A new box is numbered within its locator, enters now and gets its barcode from its
-- sequence; the barcode is returned.
CREATE PROCEDURE Inserir_Caixa(Cliente VARCHAR(20), Localizador VARCHAR(50), Posicao_Logistica VARCHAR(20), Encomenda VARCHAR(50), Fornecedor VARCHAR(100), Cliente_Final VARCHAR(50), Palete VARCHAR(50), PackingList VARCHAR(20), PedidoCliente VARCHAR(50), Itens INT)
BEGIN
    DECLARE vCaixa CHAR(36) DEFAULT UUID();
    INSERT INTO Caixas (Caixa, Cliente, Localizador, Numero, Posicao_Logistica, Data_Entrada, Encomenda, Fornecedor, Cliente_Final, Palete, PackingList, PedidoCliente, Itens)
    SELECT vCaixa, Cliente, IFNULL(Localizador, ''), IFNULL(MAX(c.Numero), 0) + 1, Posicao_Logistica, NOW(), Encomenda, Fornecedor, Cliente_Final, Palete, PackingList,
        IFNULL(PedidoCliente, ''), IFNULL(Itens, 0)
    FROM Caixas c WHERE c.Cliente = Cliente AND c.Localizador = IFNULL(Localizador, '');
    UPDATE Caixas c SET c.BarCode = CONCAT('CX', LPAD(c.ID, 10, '0')) WHERE c.Caixa = vCaixa;
    SELECT c.BarCode FROM Caixas c WHERE c.Caixa = vCaixa;
END //

CREATE PROCEDURE Alterar_Caixa(Caixa CHAR(36), Cliente VARCHAR(20), Localizador VARCHAR(50), Numero INT, Posicao_Logistica VARCHAR(20), Data_Entrada DATETIME, Data_Saida DATETIME, Encomenda VARCHAR(50), Fornecedor VARCHAR(100), Cliente_Final VARCHAR(50), Palete VARCHAR(50), PackingList VARCHAR(20), PedidoCliente VARCHAR(50), Observacoes VARCHAR(255), Itens INT)
BEGIN
    UPDATE Caixas c SET c.Cliente = Cliente, c.Localizador = IFNULL(Localizador, ''), c.Numero = IFNULL(Numero, 0), c.Posicao_Logistica = NULLIF(Posicao_Logistica, ''),
        c.Data_Entrada = Data_Entrada, c.Data_Saida = Data_Saida, c.Encomenda = Encomenda, c.Fornecedor = Fornecedor, c.Cliente_Final = NULLIF(Cliente_Final, ''),
        c.Palete = Palete, c.PackingList = PackingList, c.PedidoCliente = IFNULL(PedidoCliente, ''), c.Observacoes = Observacoes, c.Itens = IFNULL(Itens, 0)
    WHERE c.Caixa = Caixa;
END //

CREATE PROCEDURE Eliminar_Caixa(Caixa CHAR(36))
BEGIN
    DELETE FROM Caixas WHERE Caixas.Caixa = Caixa;
END //

CREATE PROCEDURE ver_Caixa(Caixa CHAR(36))
BEGIN
    SELECT v.* FROM vCaixas v WHERE v.Caixa = Caixa;
END //

-- Boxes in stock (Saidas off) or gone (Saidas on, between the dates), by every filter given;
-- Pesquisa looks in the barcode, locator, client order, order, supplier and pallet.
CREATE PROCEDURE ver_Caixas(Cliente VARCHAR(20), Localizador VARCHAR(50), PedidoCliente VARCHAR(50), PackingList VARCHAR(20), Saidas BOOLEAN, Pesquisa VARCHAR(100), DataInicio DATETIME, DataFim DATETIME)
BEGIN
    SELECT v.* FROM vCaixas v
    WHERE (Cliente IS NULL OR v.Cliente = Cliente) AND (Localizador IS NULL OR v.Localizador = Localizador)
        AND (PedidoCliente IS NULL OR v.PedidoCliente = PedidoCliente) AND (PackingList IS NULL OR v.PackingList = PackingList)
        AND IF(IFNULL(Saidas, 0), v.Data_Saida IS NOT NULL, v.Data_Saida IS NULL)
        AND (DataInicio IS NULL OR v.Data_Saida >= DataInicio) AND (DataFim IS NULL OR v.Data_Saida < DATE(DataFim) + INTERVAL 1 DAY)
        AND (Pesquisa IS NULL OR CONCAT_WS(' ', v.BarCode, v.Localizador, v.PedidoCliente, v.Encomenda, v.Fornecedor, v.Palete) LIKE CONCAT('%', Pesquisa, '%'))
    ORDER BY v.Cliente, v.Localizador, v.Numero;
END //

-- A client's locators, client orders and packing lists of the boxes in stock or gone.
CREATE PROCEDURE verClienteLocalizadores(Cliente VARCHAR(20), Saidas BOOLEAN)
BEGIN
    SELECT DISTINCT c.Localizador FROM Caixas c
    WHERE (Cliente IS NULL OR c.Cliente = Cliente) AND IF(IFNULL(Saidas, 0), c.Data_Saida IS NOT NULL, c.Data_Saida IS NULL) AND c.Localizador <> ''
    ORDER BY c.Localizador;
END //

CREATE PROCEDURE verClientePedidosCliente(Cliente VARCHAR(20), Saidas BOOLEAN)
BEGIN
    SELECT DISTINCT c.PedidoCliente FROM Caixas c
    WHERE (Cliente IS NULL OR c.Cliente = Cliente) AND IF(IFNULL(Saidas, 0), c.Data_Saida IS NOT NULL, c.Data_Saida IS NULL) AND c.PedidoCliente <> ''
    ORDER BY c.PedidoCliente;
END //

CREATE PROCEDURE verClientePackingLists(Cliente VARCHAR(20), Saidas BOOLEAN)
BEGIN
    SELECT DISTINCT c.PackingList FROM Caixas c
    WHERE (Cliente IS NULL OR c.Cliente = Cliente) AND IF(IFNULL(Saidas, 0), c.Data_Saida IS NOT NULL, c.Data_Saida IS NULL) AND c.PackingList IS NOT NULL
    ORDER BY c.PackingList;
END //

-- The boxes of each packing list asked for, counted by locator.
CREATE PROCEDURE verClientePackingListsCaixas(Cliente VARCHAR(20), PackingLists TEXT)
BEGIN
    CALL Logistica_ValoresXML(PackingLists, '/PACKINGLISTS/PACKINGLIST');
    SELECT c.PackingList, c.Localizador, CAST(COUNT(*) AS INT) AS Caixas FROM Caixas c
    JOIN Logistica_Valores l ON l.Valor = c.PackingList
    WHERE c.Cliente = Cliente
    GROUP BY c.PackingList, c.Localizador ORDER BY c.PackingList, c.Localizador;
END //

-- The boxes in stock of a client order, counted by locator.
CREATE PROCEDURE verPedidoClienteCaixas(Cliente VARCHAR(20), PedidoCliente VARCHAR(50))
BEGIN
    SELECT c.Localizador, CAST(COUNT(*) AS INT) AS Caixas, c.PedidoCliente FROM Caixas c
    WHERE c.Cliente = Cliente AND c.PedidoCliente = PedidoCliente AND c.Data_Saida IS NULL
    GROUP BY c.Localizador, c.PedidoCliente ORDER BY c.Localizador;
END //

-- The positions holding a locator's boxes in stock; by barcode, those of the box's locator.
CREATE PROCEDURE getLocalizadorPosicoes(Cliente VARCHAR(20), Localizador VARCHAR(50))
BEGIN
    SELECT DISTINCT p.Posicao_Logistica, p.Descricao FROM Caixas c
    JOIN Posicoes_Logisticas p ON p.Posicao_Logistica = c.Posicao_Logistica
    WHERE c.Cliente = Cliente AND c.Localizador = Localizador AND c.Data_Saida IS NULL
    ORDER BY p.Posicao_Logistica;
END //

CREATE PROCEDURE getCaixaLocalizadorPosicoes(Barcode VARCHAR(50))
BEGIN
    SELECT DISTINCT p.Posicao_Logistica, p.Descricao FROM Caixas b
    JOIN Caixas c ON c.Cliente = b.Cliente AND c.Localizador = b.Localizador
    JOIN Posicoes_Logisticas p ON p.Posicao_Logistica = c.Posicao_Logistica
    WHERE b.BarCode = Barcode AND c.Data_Saida IS NULL
    ORDER BY p.Posicao_Logistica;
END //

-- Scanning: put a box away at a position, pick it; the row count tells a box not found.
CREATE PROCEDURE RegistarCaixaPosicaoLogistica(Posicao_Logistica VARCHAR(20), Barcode VARCHAR(50))
BEGIN
    UPDATE Caixas c SET c.Posicao_Logistica = Posicao_Logistica WHERE c.BarCode = Barcode;
END //

CREATE PROCEDURE PicarCaixa(Barcode VARCHAR(50))
BEGIN
    UPDATE Caixas c SET c.DataPicagem = NOW() WHERE c.BarCode = Barcode AND c.Data_Saida IS NULL;
END //

-- Goods-in: the box scanned with its barcode enters at the position, with what the packing list's
-- entry announced; none is made when the list is unknown or closed or the barcode exists.
CREATE PROCEDURE InserirCaixaBarCode(PackingList VARCHAR(20), PosicaoLogistica VARCHAR(20), Barcode VARCHAR(50))
BEGIN
    INSERT INTO Caixas (Cliente, Localizador, Numero, Posicao_Logistica, Data_Entrada, PackingList, BarCode, PedidoCliente, Itens)
    SELECT pl.Cliente, IFNULL(e.Localizador, ''),
        (SELECT IFNULL(MAX(n.Numero), 0) + 1 FROM Caixas n WHERE n.Cliente = pl.Cliente AND n.Localizador = IFNULL(e.Localizador, '')),
        NULLIF(PosicaoLogistica, ''), NOW(), pl.PackingList, Barcode, IFNULL(e.PedidoCliente, ''), IFNULL(e.Itens, 0)
    FROM PackingLists pl
    LEFT JOIN Entradas_Caixas e ON e.PackingList = pl.PackingList AND e.BarCode = Barcode
    WHERE pl.PackingList = PackingList AND pl.Finalizada = 0 AND IFNULL(Barcode, '') <> ''
        AND NOT EXISTS (SELECT 1 FROM Caixas x WHERE x.BarCode = Barcode);
END //

-- A new packing list for the client; its code is always returned.
CREATE PROCEDURE CriarPackingListCaixas(Cliente VARCHAR(20), OUT PackingList VARCHAR(20))
BEGIN
    SET PackingList = (SELECT CONCAT('PL', LPAD(IFNULL(MAX(p.ID), 0) + 1, 8, '0')) FROM PackingLists p);
    INSERT INTO PackingLists (PackingList, Cliente, Data) VALUES (PackingList, Cliente, NOW());
END //

-- Closes the packing list, with the barcode scanned to close it.
CREATE PROCEDURE FinalizarPackingList(PackingList VARCHAR(20), Barcode VARCHAR(50))
BEGIN
    UPDATE PackingLists p SET p.Finalizada = 1, p.DataFinalizacao = NOW(), p.BarcodeFecho = Barcode WHERE p.PackingList = PackingList;
END //

CREATE PROCEDURE AbrirPackingList(PackingList VARCHAR(20))
BEGIN
    UPDATE PackingLists p SET p.Finalizada = 0, p.DataFinalizacao = NULL WHERE p.PackingList = PackingList;
END //

-- A goods-in entry: a new packing list with the announced boxes; the boxes refused come back
-- with the reason.
CREATE PROCEDURE InserirEntradaCaixas(Cliente VARCHAR(20), OUT PackingList VARCHAR(20), Caixas TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE vBarCode VARCHAR(50);
    DECLARE vPackingList VARCHAR(20);
    CREATE TEMPORARY TABLE IF NOT EXISTS Logistica_Entrada_Erros (BarCode VARCHAR(50), Erro VARCHAR(100));
    DELETE FROM Logistica_Entrada_Erros;
    CALL CriarPackingListCaixas(Cliente, vPackingList);
    SET PackingList = vPackingList;
    WHILE i <= ExtractValue(Caixas, 'count(/EntradaCaixas/Caixas/EntradaCaixa)') DO
        SET vBarCode = TextoXML(ExtractValue(Caixas, '/EntradaCaixas/Caixas/EntradaCaixa[$i]/BarCode'));
        IF vBarCode = '' THEN
            INSERT INTO Logistica_Entrada_Erros (BarCode, Erro) VALUES (vBarCode, 'Caixa sem código de barras');
        ELSEIF EXISTS (SELECT 1 FROM Caixas c WHERE c.BarCode = vBarCode) OR EXISTS (SELECT 1 FROM Entradas_Caixas e WHERE e.BarCode = vBarCode) THEN
            INSERT INTO Logistica_Entrada_Erros (BarCode, Erro) VALUES (vBarCode, 'Código de barras repetido');
        ELSE
            INSERT INTO Entradas_Caixas (PackingList, BarCode, Localizador, PedidoCliente, Itens)
            VALUES (vPackingList, vBarCode, TextoXML(ExtractValue(Caixas, '/EntradaCaixas/Caixas/EntradaCaixa[$i]/Localizador')),
                TextoXML(ExtractValue(Caixas, '/EntradaCaixas/Caixas/EntradaCaixa[$i]/PedidoCliente')),
                IFNULL(NULLIF(ExtractValue(Caixas, '/EntradaCaixas/Caixas/EntradaCaixa[$i]/Itens'), ''), 0));
        END IF;
        SET i = i + 1;
    END WHILE;
    SELECT r.BarCode, r.Erro FROM Logistica_Entrada_Erros r;
END //

-- The client's open packing lists; all its packing lists; a list's announced boxes.
CREATE PROCEDURE getClientePackingListEntradaCaixas(Cliente VARCHAR(20))
BEGIN
    SELECT p.PackingList FROM PackingLists p WHERE (Cliente IS NULL OR p.Cliente = Cliente) AND p.Finalizada = 0 ORDER BY p.ID;
END //

CREATE PROCEDURE getClientePackingListsEntradaCaixas(Cliente VARCHAR(20))
BEGIN
    SELECT p.PackingList, p.Data, p.Finalizada FROM PackingLists p WHERE p.Cliente = Cliente ORDER BY p.ID;
END //

CREATE PROCEDURE getClienteCaixasEntradaCaixas(PackingList VARCHAR(20))
BEGIN
    SELECT e.BarCode, e.Localizador, e.PedidoCliente, e.Itens FROM Entradas_Caixas e WHERE e.PackingList = PackingList ORDER BY e.BarCode;
END //

-- The goods-in report: the boxes that entered with the packing list; the list's document: the
-- announced boxes and whether each came in.
CREATE PROCEDURE getEntradaStocksReport(PackingList VARCHAR(20))
BEGIN
    SELECT p.PackingList, p.Data, p.Cliente, v.ClienteNome, v.BarCode, v.Localizador, v.PedidoCliente, v.Itens, v.Posicao_Logistica, v.Data_Entrada
    FROM PackingLists p JOIN vCaixas v ON v.PackingList = p.PackingList
    WHERE p.PackingList = PackingList ORDER BY v.Localizador, v.Numero;
END //

CREATE PROCEDURE getPackingListaEntradaCaixas(PackingList VARCHAR(20))
BEGIN
    SELECT e.PackingList, e.BarCode, e.Localizador, e.PedidoCliente, e.Itens, c.Data_Entrada, c.Posicao_Logistica, c.Caixa IS NOT NULL AS Recebida
    FROM Entradas_Caixas e LEFT JOIN Caixas c ON c.BarCode = e.BarCode
    WHERE e.PackingList = PackingList ORDER BY e.BarCode;
END //

CREATE PROCEDURE getLogisticaModelos(Tipo VARCHAR(30))
BEGIN
    SELECT m.Modelo, m.Descricao FROM Logistica_Modelos m WHERE m.Tipo = Tipo ORDER BY m.Modelo;
END //

-- What the client was not yet told: closed packing lists with their boxes; then stamped sent.
CREATE PROCEDURE getPackingListNotSend(Cliente VARCHAR(20))
BEGIN
    SELECT p.PackingList, p.Data, c.BarCode FROM PackingLists p
    JOIN Caixas c ON c.PackingList = p.PackingList
    WHERE p.Cliente = Cliente AND p.Finalizada = 1 AND p.DataEnvio IS NULL
    ORDER BY p.ID, c.BarCode;
END //

CREATE PROCEDURE setPackingListsSendData(Cliente VARCHAR(20), PackingList TEXT)
BEGIN
    CALL Logistica_ValoresXML(PackingList, '/PACKINGLISTS/PACKINGLIST');
    UPDATE PackingLists p JOIN Logistica_Valores l ON l.Valor = p.PackingList SET p.DataEnvio = NOW() WHERE p.Cliente = Cliente;
END //

-- The client order of each box, by barcode.
CREATE PROCEDURE saveBarcodePedidoCliente(Cliente VARCHAR(20), BarCodesPedidosCliente TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    WHILE i <= ExtractValue(BarCodesPedidosCliente, 'count(/BarcodesPedidoCliente/BarcodePedidoCliente)') DO
        UPDATE Caixas c SET c.PedidoCliente = TextoXML(ExtractValue(BarCodesPedidosCliente, '/BarcodesPedidoCliente/BarcodePedidoCliente[$i]/PedidoCliente'))
        WHERE c.Cliente = Cliente AND c.BarCode = TextoXML(ExtractValue(BarCodesPedidosCliente, '/BarcodesPedidoCliente/BarcodePedidoCliente[$i]/Barcode'));
        SET i = i + 1;
    END WHILE;
END //

-- Shipping requests. A new one gets the next number, always returned, and its first state.
CREATE PROCEDURE Inserir_Pedido_Expedicao(Pedido_Expedicao CHAR(36), Cliente VARCHAR(20), Cliente_Final VARCHAR(50), Morada CHAR(36), Referencia VARCHAR(50), SemExpedicao BOOLEAN, Operador VARCHAR(20), ValorCobranca DECIMAL(12,2), CobrancaDinheiro BOOLEAN, Observacoes VARCHAR(255), OUT Numero BIGINT)
BEGIN
    SET Numero = (SELECT IFNULL(MAX(p.Numero), 0) + 1 FROM Pedidos_Expedicao p);
    INSERT INTO Pedidos_Expedicao (Pedido_Expedicao, Numero, Cliente, Cliente_Final, Morada, Referencia, SemExpedicao, Operador, ValorCobranca, CobrancaDinheiro, Observacoes, Data)
    VALUES (Pedido_Expedicao, Numero, Cliente, Cliente_Final, Morada, Referencia, IFNULL(SemExpedicao, 0), Operador, ValorCobranca, IFNULL(CobrancaDinheiro, 0), Observacoes, NOW());
    INSERT INTO Pedidos_Expedicao_Estados (Pedido_Expedicao, Estado, Data) VALUES (Pedido_Expedicao, 'Criado', NOW());
END //

CREATE PROCEDURE Inserir_Pedido_Expedicao_Localizador_NCaixa(Pedido_Expedicao CHAR(36), Cliente VARCHAR(20), Localizador VARCHAR(50), NCaixas SMALLINT, PedidoCliente VARCHAR(50))
BEGIN
    INSERT INTO Pedidos_Expedicao_Localizadores (Pedido_Expedicao, Cliente, Localizador, NCaixas, PedidoCliente)
    VALUES (Pedido_Expedicao, Cliente, IFNULL(Localizador, ''), IFNULL(NCaixas, 0), IFNULL(PedidoCliente, ''));
END //

-- The callers send every locator line again after this: the old ones go.
CREATE PROCEDURE Alterar_Pedido_Expedicao(Pedido_Expedicao CHAR(36), Cliente VARCHAR(20), Cliente_Final VARCHAR(50), Morada CHAR(36), Referencia VARCHAR(50), SemExpedicao BOOLEAN, ValorCobranca DECIMAL(12,2), CobrancaDinheiro BOOLEAN, Observacoes VARCHAR(255))
BEGIN
    UPDATE Pedidos_Expedicao p SET p.Cliente = Cliente, p.Cliente_Final = Cliente_Final, p.Morada = Morada, p.Referencia = Referencia,
        p.SemExpedicao = IFNULL(SemExpedicao, p.SemExpedicao), p.ValorCobranca = ValorCobranca, p.CobrancaDinheiro = IFNULL(CobrancaDinheiro, p.CobrancaDinheiro),
        p.Observacoes = Observacoes
    WHERE p.Pedido_Expedicao = Pedido_Expedicao;
    DELETE FROM Pedidos_Expedicao_Localizadores WHERE Pedidos_Expedicao_Localizadores.Pedido_Expedicao = Pedido_Expedicao;
END //

-- The request goes with its lines, states and address; its boxes are freed.
CREATE PROCEDURE Eliminar_Pedido_Expedicao(Pedido_Expedicao CHAR(36))
BEGIN
    DELETE FROM Moradas WHERE Moradas.Morada = (SELECT p.Morada FROM Pedidos_Expedicao p WHERE p.Pedido_Expedicao = Pedido_Expedicao);
    DELETE FROM Pedidos_Expedicao_Localizadores WHERE Pedidos_Expedicao_Localizadores.Pedido_Expedicao = Pedido_Expedicao;
    DELETE FROM Pedidos_Expedicao_Estados WHERE Pedidos_Expedicao_Estados.Pedido_Expedicao = Pedido_Expedicao;
    UPDATE Caixas c SET c.Pedido_Expedicao = NULL, c.Data_Saida = NULL, c.CartaPorte = NULL WHERE c.Pedido_Expedicao = Pedido_Expedicao;
    DELETE FROM Pedidos_Expedicao WHERE Pedidos_Expedicao.Pedido_Expedicao = Pedido_Expedicao;
END //

CREATE PROCEDURE ver_Pedidos_Expedicao()
BEGIN
    SELECT p.* FROM Pedidos_Expedicao p ORDER BY p.Numero;
END //

CREATE PROCEDURE ver_Pedido_Expedicao(Pedido_Expedicao CHAR(36))
BEGIN
    SELECT p.* FROM Pedidos_Expedicao p WHERE p.Pedido_Expedicao = Pedido_Expedicao;
END //

-- The requests chosen in the temporary table Logistica_Pedidos: the requests with their address
-- (Moradas_) and client (Utilizadores_), their locator lines, their boxes.
CREATE PROCEDURE Logistica_PedidosExpedicaoDados()
BEGIN
    SELECT p.*, m.Morada AS Moradas_Morada, m.Nome AS Moradas_Nome, m.Contacto AS Moradas_Contacto, m.Telefone AS Moradas_Telefone,
        m.Telemovel AS Moradas_Telemovel, m.Morada1 AS Moradas_Morada1, m.Morada2 AS Moradas_Morada2, m.CodigoPostal AS Moradas_CodigoPostal,
        m.Cidade AS Moradas_Cidade, m.Pais AS Moradas_Pais, m.Estado AS Moradas_Estado, m.Email AS Moradas_Email,
        p.Cliente AS Utilizadores_Username, u.Nome AS Utilizadores_Nome
    FROM Logistica_Pedidos s JOIN Pedidos_Expedicao p ON p.Pedido_Expedicao = s.Pedido_Expedicao
    LEFT JOIN Moradas m ON m.Morada = p.Morada
    LEFT JOIN Utilizadores u ON u.Username = p.Cliente
    ORDER BY p.Numero;
    SELECT l.Pedido_Expedicao, l.Localizador, l.NCaixas, l.PedidoCliente
    FROM Logistica_Pedidos s JOIN Pedidos_Expedicao_Localizadores l ON l.Pedido_Expedicao = s.Pedido_Expedicao
    ORDER BY l.Localizador;
    SELECT v.* FROM Logistica_Pedidos s JOIN vCaixas v ON v.Pedido_Expedicao = s.Pedido_Expedicao ORDER BY v.Localizador, v.Numero;
    DROP TEMPORARY TABLE Logistica_Pedidos;
END //

CREATE PROCEDURE ver_Pedido_Expedicao_Numero(Numero BIGINT)
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Pedidos AS
    SELECT p.Pedido_Expedicao FROM Pedidos_Expedicao p WHERE p.Numero = Numero;
    CALL Logistica_PedidosExpedicaoDados();
END //

-- The requests of a state: without shipment; to validate (not yet shipped nor closed), by the
-- day made; shipped, by the day shipped.
CREATE PROCEDURE verPedidosExpedicaoDatas(SemExpedicao BOOLEAN, PorValidar BOOLEAN, Expedidas BOOLEAN, DataInicio DATETIME, Datafim DATETIME, Cliente VARCHAR(20))
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Pedidos AS
    SELECT p.Pedido_Expedicao FROM Pedidos_Expedicao p
    WHERE (Cliente IS NULL OR p.Cliente = Cliente)
        AND ((SemExpedicao AND p.SemExpedicao = 1 AND p.Data >= DATE(DataInicio) AND p.Data < DATE(Datafim) + INTERVAL 1 DAY)
            OR (PorValidar AND p.SemExpedicao = 0 AND p.Carta_Porte IS NULL AND p.DataFinalizacao IS NULL AND p.Data >= DATE(DataInicio) AND p.Data < DATE(Datafim) + INTERVAL 1 DAY)
            OR (Expedidas AND p.DataExpedicao >= DATE(DataInicio) AND p.DataExpedicao < DATE(Datafim) + INTERVAL 1 DAY));
    CALL Logistica_PedidosExpedicaoDados();
END //

CREATE PROCEDURE verPedidosExpedicao(SemExpedicao BOOLEAN, PorValidar BOOLEAN, Expedidas BOOLEAN, Data DATETIME, Cliente VARCHAR(20))
BEGIN
    CALL verPedidosExpedicaoDatas(SemExpedicao, PorValidar, Expedidas, Data, Data, Cliente);
END //

CREATE PROCEDURE getPedidoExpedicaoNextCod()
BEGIN
    SELECT IFNULL(MAX(p.Numero), 0) + 1 AS Numero FROM Pedidos_Expedicao p;
END //

CREATE PROCEDURE getPedidoExpedicaoReferencia(Cliente VARCHAR(20), Referencia VARCHAR(50))
BEGIN
    SELECT p.Numero FROM Pedidos_Expedicao p WHERE p.Cliente = Cliente AND p.Referencia = Referencia ORDER BY p.Numero DESC LIMIT 1;
END //

-- Requests without shipment still open.
CREATE PROCEDURE NumeroPedidosSemExpedicao()
BEGIN
    SELECT CAST(COUNT(*) AS INT) FROM Pedidos_Expedicao p WHERE p.SemExpedicao = 1 AND p.DataFinalizacao IS NULL;
END //

-- A request made from a client order: the order's boxes in stock and in no request, by locator,
-- at the address given; none when a locator of the order is on an open request (not finalized,
-- not shipped). The requests made, then the locators refused.
CREATE PROCEDURE InserirPedidoExpedicaoAutomatico(umPedido TEXT)
BEGIN
    DECLARE vCliente VARCHAR(20) DEFAULT TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Cliente'));
    DECLARE vPedidoCliente VARCHAR(50) DEFAULT TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/PedidoCliente'));
    DECLARE vPedido CHAR(36) DEFAULT UUID();
    DECLARE vMorada CHAR(36) DEFAULT UUID();
    DECLARE vNumero BIGINT;
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Automatico_Pedidos (Pedido_Expedicao CHAR(36));
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Automatico_Erros (Localizador VARCHAR(50), Erro VARCHAR(100));
    INSERT INTO Logistica_Automatico_Erros (Localizador, Erro)
    SELECT DISTINCT c.Localizador, 'Caixas já noutro pedido de expedição' FROM Caixas c
    JOIN Pedidos_Expedicao_Localizadores l ON l.Cliente = c.Cliente AND l.Localizador = c.Localizador AND l.PedidoCliente = c.PedidoCliente
    JOIN Pedidos_Expedicao p ON p.Pedido_Expedicao = l.Pedido_Expedicao AND p.DataFinalizacao IS NULL AND p.Carta_Porte IS NULL
    WHERE c.Cliente = vCliente AND c.PedidoCliente = vPedidoCliente AND c.Data_Saida IS NULL;
    IF NOT EXISTS (SELECT 1 FROM Caixas c WHERE c.Cliente = vCliente AND c.PedidoCliente = vPedidoCliente AND c.Data_Saida IS NULL AND c.Pedido_Expedicao IS NULL) THEN
        INSERT INTO Logistica_Automatico_Erros (Localizador, Erro) VALUES ('', CONCAT('Pedido ', vPedidoCliente, ' sem caixas em stock'));
    ELSEIF NOT EXISTS (SELECT 1 FROM Logistica_Automatico_Erros e) THEN
        INSERT INTO Moradas (Morada, Nome, Contacto, Telefone, Telemovel, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email)
        VALUES (vMorada, NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Nome')), ''),
            NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Contacto')), ''),
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Telefone'), ''),
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Telemovel'), ''),
            NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Morada1')), ''),
            NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Morada2')), ''),
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/CodigoPostal'), ''),
            NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Cidade')), ''),
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Pais'), ''),
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Estado'), ''),
            NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Morada/Email')), ''));
        CALL Inserir_Pedido_Expedicao(vPedido, vCliente, NULL, vMorada, NULLIF(TextoXML(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Referencia')), ''), 0,
            NULLIF(ExtractValue(umPedido, '/PedidoExpedicaoAutomatico/Operador'), ''), NULL, 0, NULL, vNumero);
        INSERT INTO Pedidos_Expedicao_Localizadores (Pedido_Expedicao, Cliente, Localizador, NCaixas, PedidoCliente)
        SELECT vPedido, vCliente, c.Localizador, COUNT(*), vPedidoCliente FROM Caixas c
        WHERE c.Cliente = vCliente AND c.PedidoCliente = vPedidoCliente AND c.Data_Saida IS NULL AND c.Pedido_Expedicao IS NULL
        GROUP BY c.Localizador;
        INSERT INTO Logistica_Automatico_Pedidos (Pedido_Expedicao) VALUES (vPedido);
    END IF;
    SELECT a.Pedido_Expedicao FROM Logistica_Automatico_Pedidos a;
    SELECT e.Localizador, e.Erro FROM Logistica_Automatico_Erros e;
END //

-- Fulfilment: the box scanned goes into the request, of the same client, leaving on the waybill
-- code given; its key comes back, or no row when it is not found.
CREATE PROCEDURE RegistarPedidoExpedicaoCaixa(Pedido_Expedicao CHAR(36), Barcode VARCHAR(50), Carta_Porte VARCHAR(20))
BEGIN
    UPDATE Caixas c JOIN Pedidos_Expedicao p ON p.Pedido_Expedicao = Pedido_Expedicao AND p.Cliente = c.Cliente
    SET c.Pedido_Expedicao = p.Pedido_Expedicao, c.Data_Saida = NOW(), c.CartaPorte = Carta_Porte
    WHERE c.BarCode = Barcode AND c.Data_Saida IS NULL;
    SELECT c.Caixa FROM Caixas c WHERE c.BarCode = Barcode AND c.Pedido_Expedicao = Pedido_Expedicao;
END //

-- The request leaves on the waybill (its ID).
CREATE PROCEDURE RegistarPedidoExpedicaoCartaPorte(Pedido_Expedicao CHAR(36), Carta_Porte CHAR(36))
BEGIN
    UPDATE Pedidos_Expedicao p SET p.Carta_Porte = Carta_Porte, p.DataExpedicao = NOW() WHERE p.Pedido_Expedicao = Pedido_Expedicao;
    INSERT INTO Pedidos_Expedicao_Estados (Pedido_Expedicao, Estado, Data) VALUES (Pedido_Expedicao, 'Expedido', NOW());
END //

-- Closes a request that misses boxes.
CREATE PROCEDURE FinalizarPedidosExpedicaoIncompletos(Pedido_Expedicao CHAR(36), Operador VARCHAR(20))
BEGIN
    UPDATE Pedidos_Expedicao p SET p.DataFinalizacao = NOW(), p.OperadorFinalizacao = Operador
    WHERE p.Pedido_Expedicao = Pedido_Expedicao AND p.DataFinalizacao IS NULL;
    INSERT INTO Pedidos_Expedicao_Estados (Pedido_Expedicao, Estado, Data) VALUES (Pedido_Expedicao, 'Finalizado incompleto', NOW());
END //

-- What the client was not yet told: the boxes of its shipped requests with their waybill, and the
-- requests' states; then stamped sent.
CREATE PROCEDURE getPedidosExpedicaoNotSend(Cliente VARCHAR(20))
BEGIN
    SELECT p.Pedido_Expedicao, p.Referencia, cp.Serie, cp.Carta_Porte, c.BarCode FROM Pedidos_Expedicao p
    JOIN Cartas_Porte cp ON cp.ID = p.Carta_Porte
    JOIN Caixas c ON c.Pedido_Expedicao = p.Pedido_Expedicao
    WHERE p.Cliente = Cliente AND p.DataEnvio IS NULL
    ORDER BY p.Numero, c.BarCode;
END //

CREATE PROCEDURE setPedidosExpedicaoSendData(Cliente VARCHAR(20), PedidosExpedicao TEXT)
BEGIN
    CALL Logistica_ValoresXML(PedidosExpedicao, '/PedidosExpedicao/PedidoExpedicao');
    UPDATE Pedidos_Expedicao p JOIN Logistica_Valores l ON l.Valor = p.Pedido_Expedicao SET p.DataEnvio = NOW() WHERE p.Cliente = Cliente;
END //

CREATE PROCEDURE getEstadosNotSend(Cliente VARCHAR(20))
BEGIN
    SELECT e.ID, e.Pedido_Expedicao, e.Estado, e.Data FROM Pedidos_Expedicao_Estados e
    JOIN Pedidos_Expedicao p ON p.Pedido_Expedicao = e.Pedido_Expedicao
    WHERE p.Cliente = Cliente AND e.DataEnvio IS NULL
    ORDER BY e.ID;
END //

CREATE PROCEDURE setEstadosSendData(Estados TEXT)
BEGIN
    CALL Logistica_ValoresXML(Estados, '/Estados/Estado');
    UPDATE Pedidos_Expedicao_Estados e JOIN Logistica_Valores l ON l.Valor = e.ID SET e.DataEnvio = NOW();
END //

-- The printable request: the request with its address and client, its locator lines, its boxes.
CREATE PROCEDURE PedidoExpedicaoReport(Pedido_Expedicao CHAR(36))
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Pedidos AS
    SELECT p.Pedido_Expedicao FROM Pedidos_Expedicao p WHERE p.Pedido_Expedicao = Pedido_Expedicao;
    CALL Logistica_PedidosExpedicaoDados();
END //

-- A client's requests shipped between the dates, on the carrier and services given, then their
-- boxes.
CREATE PROCEDURE PedidosExpedicaoClienteHistorico(Cliente VARCHAR(20), Inicio DATETIME, Fim DATETIME, Empresa VARCHAR(10), Servico TEXT)
BEGIN
    CALL Logistica_ValoresXML(IFNULL(Servico, '<Servicos/>'), '/Servicos/Servico');
    CREATE OR REPLACE TEMPORARY TABLE Logistica_Historico AS
    SELECT p.Pedido_Expedicao, p.Numero, p.Referencia, p.DataExpedicao, cp.CartaPorte, cp.Servico, cp.Empresa_Externa FROM Pedidos_Expedicao p
    LEFT JOIN Cartas_Porte cp ON cp.ID = p.Carta_Porte
    WHERE p.Cliente = Cliente AND p.DataExpedicao >= Inicio AND p.DataExpedicao < Fim
        AND (Empresa IS NULL OR cp.Empresa_Externa = Empresa)
        AND (Servico IS NULL OR cp.Servico IN (SELECT l.Valor FROM Logistica_Valores l));
    SELECT h.* FROM Logistica_Historico h ORDER BY h.Numero;
    SELECT v.* FROM Logistica_Historico h JOIN vCaixas v ON v.Pedido_Expedicao = h.Pedido_Expedicao ORDER BY v.Localizador, v.Numero;
    DROP TEMPORARY TABLE Logistica_Historico;
END //

DELIMITER ;
