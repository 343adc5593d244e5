-- Services and their prices: a service's packages with their weights (Servico_Pacotes and Pesos),
-- zones with their countries and postcodes, additional costs, extra volume types and billing
-- modes; the clients' price tables; the price of a shipment; a waybill's weights.
-- A client's price table is the service's rows of Zonas_Precos (the price of each weight) and
-- Zona_Preco_KG (the price of each kilo beyond the last weight) under the client's code; the rows
-- with no client are the service's own table. Preco_E is the export price, Preco_R the import one.
-- Objects and lists arrive as XmlSerializer XML; an empty code is stored as NULL.

ALTER TABLE Servico_Pacotes ADD ServicoPacote BIGINT NOT NULL AUTO_INCREMENT UNIQUE;

ALTER TABLE Zona_Preco_KG ADD ValorMinimoVolume DECIMAL(12,4) NOT NULL DEFAULT 0;

CREATE TABLE Servicos_Zonas_CodigosPostais (
    ServicoZona BIGINT NOT NULL,
    CodigoPostal VARCHAR(10) NOT NULL,
    PRIMARY KEY (ServicoZona, CodigoPostal)
);

CREATE TABLE ModosFaturacao (
    ModoFaturacao INT NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE CustosAdicionais (
    CustoAdicional VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- A service's additional costs and their values; a client's own values and who set them last.
CREATE TABLE Servicos_CustosAdicionais (
    Servico VARCHAR(10) NOT NULL,
    CustoAdicional VARCHAR(10) NOT NULL,
    Valor DECIMAL(12,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Servico, CustoAdicional)
);

CREATE TABLE Clientes_CustosAdicionais (
    Cliente VARCHAR(20) NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    CustoAdicional VARCHAR(10) NOT NULL,
    Valor DECIMAL(12,4) NOT NULL DEFAULT 0,
    Operador VARCHAR(50) NULL,
    PRIMARY KEY (Cliente, Servico, CustoAdicional)
);

-- An extra volume type a service takes, priced from a base package type; a client's own values.
CREATE TABLE Servicos_TiposVolumesExtras (
    Servico VARCHAR(10) NOT NULL,
    TipoVolume VARCHAR(10) NOT NULL,
    TipoVolumeBase VARCHAR(10) NULL,
    Valor DECIMAL(12,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Servico, TipoVolume)
);

CREATE TABLE Clientes_TiposVolumesExtras (
    Cliente VARCHAR(20) NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    TipoVolume VARCHAR(10) NOT NULL,
    Valor DECIMAL(12,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Cliente, Servico, TipoVolume)
);

-- A client's volumetric factor for a service, in place of the service's Conversao.
CREATE TABLE Clientes_Volumetria (
    Cliente VARCHAR(20) NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    Valor DECIMAL(12,4) NOT NULL,
    PRIMARY KEY (Cliente, Servico)
);

DELIMITER //

-- The client's zone for the country, else the service's zone of the type that covers it.
CREATE FUNCTION zonaServico(Cliente VARCHAR(20), Servico VARCHAR(10), Pais VARCHAR(3), Tipo VARCHAR(10)) RETURNS VARCHAR(10)
BEGIN
    RETURN COALESCE(
        (SELECT zp.Zona FROM Zonas_Paises zp WHERE zp.Servico = Servico AND zp.Pais = Pais AND zp.Cliente = Cliente),
        (SELECT zp.Zona FROM Zonas_Paises zp WHERE zp.Servico = Servico AND zp.Pais = Pais AND zp.Cliente IS NULL),
        (SELECT z.Zona FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises p ON p.ServicoZona = z.ServicoZona
         WHERE z.Servico = Servico AND p.Pais = Pais AND (Tipo IS NULL OR z.Tipo = Tipo) ORDER BY z.ServicoZona LIMIT 1));
END //

-- The price of the least weight that holds Peso, from the client's table or else the service's;
-- beyond the last weight, its price plus each kilo more. Tipo R reads the import price. NULL: none.
CREATE FUNCTION precoServico(Cliente VARCHAR(20), Servico VARCHAR(10), Pais VARCHAR(3), Pacote VARCHAR(10), Peso DECIMAL(10,3), Tipo VARCHAR(10)) RETURNS DECIMAL(12,4)
BEGIN
    DECLARE vZona VARCHAR(10) DEFAULT zonaServico(Cliente, Servico, Pais, NULL);
    DECLARE vCliente VARCHAR(20) DEFAULT (SELECT p.Cliente FROM Zonas_Precos p
        WHERE p.Servico = Servico AND p.Zona = vZona AND (p.Cliente = Cliente OR p.Cliente IS NULL)
        ORDER BY p.Cliente IS NULL LIMIT 1);
    DECLARE vPreco DECIMAL(12,4);
    DECLARE vUltimo DECIMAL(10,3);
    SELECT IF(Tipo = 'R', p.Preco_R, p.Preco_E) INTO vPreco FROM Zonas_Precos p
    WHERE p.Servico = Servico AND p.Zona = vZona AND p.Cliente <=> vCliente AND IFNULL(p.Pacote, '') = IFNULL(Pacote, '') AND p.Peso >= Peso
    ORDER BY p.Peso LIMIT 1;
    IF vPreco IS NULL THEN
        SELECT IF(Tipo = 'R', p.Preco_R, p.Preco_E), p.Peso INTO vPreco, vUltimo FROM Zonas_Precos p
        WHERE p.Servico = Servico AND p.Zona = vZona AND p.Cliente <=> vCliente AND IFNULL(p.Pacote, '') = IFNULL(Pacote, '')
        ORDER BY p.Peso DESC LIMIT 1;
        SET vPreco = vPreco + (Peso - vUltimo) * IFNULL((SELECT IF(Tipo = 'R', k.Preco_R, k.Preco_E) FROM Zona_Preco_KG k
            WHERE k.Servico = Servico AND k.Zona = vZona AND k.Cliente <=> vCliente AND IFNULL(k.Pacote, '') = IFNULL(Pacote, '')), 0);
    END IF;
    RETURN vPreco;
END //

-- Inserts when Novo is true, else changes; a CustosAdicionais list sent replaces the service's.
CREATE PROCEDURE gravarServico(umServico TEXT)
BEGIN
    DECLARE vServico VARCHAR(10) DEFAULT NULLIF(ExtractValue(umServico, '/clsServicos/Servico'), '');
    DECLARE i INT DEFAULT 1;
    IF ExtractValue(umServico, '/clsServicos/Novo') = 'true' THEN
        INSERT INTO Servicos (Servico) VALUES (vServico);
    END IF;
    UPDATE Servicos s SET
        s.Nome = NULLIF(TextoXML(ExtractValue(umServico, '/clsServicos/Nome')), ''),
        s.Descricao = NULLIF(TextoXML(ExtractValue(umServico, '/clsServicos/Descricao')), ''),
        s.Tipo = NULLIF(ExtractValue(umServico, '/clsServicos/Tipo'), ''),
        s.Conversao = NULLIF(ExtractValue(umServico, '/clsServicos/Conversao'), ''),
        s.Taxa_Combustivel = NULLIF(ExtractValue(umServico, '/clsServicos/Taxa_Combustivel'), ''),
        s.Peso_Max = NULLIF(ExtractValue(umServico, '/clsServicos/Peso_Max'), ''),
        s.Largura_MAX = NULLIF(ExtractValue(umServico, '/clsServicos/Largura_MAX'), ''),
        s.Altura_MAX = NULLIF(ExtractValue(umServico, '/clsServicos/Altura_MAX'), ''),
        s.Comprimento_MAX = NULLIF(ExtractValue(umServico, '/clsServicos/Comprimento_MAX'), ''),
        s.Empresa = NULLIF(ExtractValue(umServico, '/clsServicos/Empresa'), ''),
        s.Empresa_Servico = NULLIF(ExtractValue(umServico, '/clsServicos/Empresa_Servico'), ''),
        s.Recolha_Entrega = ExtractValue(umServico, '/clsServicos/Recolha_Entrega') = 'true',
        s.N_Volumes_MAX = NULLIF(ExtractValue(umServico, '/clsServicos/N_Volumes_MAX'), ''),
        s.Volumetria_MAX = NULLIF(ExtractValue(umServico, '/clsServicos/Volumetria_MAX'), ''),
        s.Peso_Max_CP = NULLIF(ExtractValue(umServico, '/clsServicos/Peso_Max_CP'), ''),
        s.Volumetria_Max_CP = NULLIF(ExtractValue(umServico, '/clsServicos/Volumetria_Max_CP'), ''),
        s.Entrega_Sabado = ExtractValue(umServico, '/clsServicos/Entrega_Sabado') = 'true',
        s.Cobranca = ExtractValue(umServico, '/clsServicos/Cobranca') = 'true',
        s.ModoFaturacao = IFNULL(NULLIF(ExtractValue(umServico, '/clsServicos/ModoFaturacao'), ''), 0),
        s.AgendamentoEntrega = ExtractValue(umServico, '/clsServicos/AgendamentoEntrega') = 'true',
        s.AgendamentoRecolha = ExtractValue(umServico, '/clsServicos/AgendamentoRecolha') = 'true',
        s.Ativo = ExtractValue(umServico, '/clsServicos/Ativo') = 'true',
        s.DAC = ExtractValue(umServico, '/clsServicos/DAC') = 'true',
        s.ForcaMedidas = ExtractValue(umServico, '/clsServicos/ForcaMedidas') = 'true',
        s.Seguro = ExtractValue(umServico, '/clsServicos/Seguro') = 'true',
        s.ServicoTaxa = NULLIF(ExtractValue(umServico, '/clsServicos/ServicoTaxa'), ''),
        s.PerimetroMAX = NULLIF(ExtractValue(umServico, '/clsServicos/PerimetroMAX'), ''),
        s.PerimetroFormulaCalculo = NULLIF(ExtractValue(umServico, '/clsServicos/PerimetroFormulaCalculo'), ''),
        s.Perimetro = NULLIF(ExtractValue(umServico, '/clsServicos/Perimetro'), '')
    WHERE s.Servico = vServico;
    IF ExtractValue(umServico, 'count(/clsServicos/CustosAdicionais)') > 0 THEN
        DELETE FROM Servicos_CustosAdicionais WHERE Servicos_CustosAdicionais.Servico = vServico;
        WHILE i <= ExtractValue(umServico, 'count(/clsServicos/CustosAdicionais/ServicoCustoAdicional)') DO
            INSERT INTO Servicos_CustosAdicionais (Servico, CustoAdicional, Valor)
            VALUES (vServico, ExtractValue(umServico, '/clsServicos/CustosAdicionais/ServicoCustoAdicional[$i]/CustoAdicional'),
                IFNULL(NULLIF(ExtractValue(umServico, '/clsServicos/CustosAdicionais/ServicoCustoAdicional[$i]/Valor'), ''), 0));
            SET i = i + 1;
        END WHILE;
    END IF;
END //

CREATE PROCEDURE Eliminar_Servico(Servico VARCHAR(10))
BEGIN
    DELETE zc FROM Servicos_Zonas_CodigosPostais zc JOIN Servicos_Zonas z ON z.ServicoZona = zc.ServicoZona WHERE z.Servico = Servico;
    DELETE zp FROM Servicos_Zonas_Paises zp JOIN Servicos_Zonas z ON z.ServicoZona = zp.ServicoZona WHERE z.Servico = Servico;
    DELETE FROM Servicos_Zonas WHERE Servicos_Zonas.Servico = Servico;
    DELETE FROM Pesos WHERE Pesos.Servico = Servico;
    DELETE FROM Servico_Pacotes WHERE Servico_Pacotes.Servico = Servico;
    DELETE FROM Servicos_CustosAdicionais WHERE Servicos_CustosAdicionais.Servico = Servico;
    DELETE FROM Servicos_TiposVolumesExtras WHERE Servicos_TiposVolumesExtras.Servico = Servico;
    DELETE FROM Servicos WHERE Servicos.Servico = Servico;
END //

CREATE PROCEDURE ver_Servicos()
BEGIN
    SELECT s.* FROM Servicos s ORDER BY s.Nome;
END //

-- With no company, every service.
CREATE PROCEDURE verServicosEmpresa(Empresa VARCHAR(10))
BEGIN
    SELECT s.* FROM Servicos s WHERE Empresa IS NULL OR s.Empresa = Empresa ORDER BY s.Nome;
END //

-- A page of any table for a grid: the total count first, then the table's columns. The table and
-- column names must be the database's own; the search text is bound as a value. Condicao takes
-- the grid's operators: eq, ne, bw (begins with), ew (ends with), nc (does not contain), else
-- contains. Ordem 1 sorts ascending.
CREATE PROCEDURE Lista_Jq(Tabela VARCHAR(64), Chave VARCHAR(64), Pagina SMALLINT, Tamanho SMALLINT, Campo_Ordenacao VARCHAR(64), Ordem BOOLEAN,
    Pesquisa_Campo VARCHAR(64), Pesquisa_Texto VARCHAR(255), Pesquisa_Condicao VARCHAR(10))
BEGIN
    DECLARE vOrdem VARCHAR(64) DEFAULT IFNULL(NULLIF(Campo_Ordenacao, ''), Chave);
    DECLARE vFiltro VARCHAR(200) DEFAULT '';
    IF NOT EXISTS (SELECT 1 FROM information_schema.TABLES t WHERE t.TABLE_SCHEMA = DATABASE() AND t.TABLE_NAME = Tabela)
        OR (SELECT COUNT(*) FROM information_schema.COLUMNS c WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = Tabela
            AND c.COLUMN_NAME IN (Chave, vOrdem, IFNULL(NULLIF(Pesquisa_Campo, ''), Chave))) < (SELECT COUNT(DISTINCT n) FROM
            (SELECT Chave AS n UNION SELECT vOrdem UNION SELECT IFNULL(NULLIF(Pesquisa_Campo, ''), Chave)) x) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Lista_Jq: unknown table or column';
    END IF;
    IF IFNULL(Pesquisa_Campo, '') <> '' AND Pesquisa_Texto IS NOT NULL THEN
        SET vFiltro = CONCAT(' WHERE t.`', Pesquisa_Campo, '` ', CASE Pesquisa_Condicao
            WHEN 'eq' THEN '= ?' WHEN 'ne' THEN '<> ?' WHEN 'bw' THEN 'LIKE CONCAT(?, ''%'')'
            WHEN 'ew' THEN 'LIKE CONCAT(''%'', ?)' WHEN 'nc' THEN 'NOT LIKE CONCAT(''%'', ?, ''%'')'
            ELSE 'LIKE CONCAT(''%'', ?, ''%'')' END);
    END IF;
    SET @Lista_Jq_Sql = CONCAT('SELECT COUNT(*) OVER () AS Total, t.* FROM `', Tabela, '` t', vFiltro,
        ' ORDER BY t.`', vOrdem, '` ', IF(Ordem, 'ASC', 'DESC'), ', t.`', Chave, '` LIMIT ', Tamanho, ' OFFSET ', (GREATEST(Pagina, 1) - 1) * Tamanho);
    SET @Lista_Jq_Texto = Pesquisa_Texto;
    PREPARE stmt FROM @Lista_Jq_Sql;
    IF vFiltro = '' THEN
        EXECUTE stmt;
    ELSE
        EXECUTE stmt USING @Lista_Jq_Texto;
    END IF;
    DEALLOCATE PREPARE stmt;
END //

CREATE PROCEDURE verServicosAtivos()
BEGIN
    SELECT s.* FROM Servicos s WHERE s.Ativo = 1 ORDER BY s.Nome;
END //

CREATE PROCEDURE verServicosAtivosETiposDeVolumes()
BEGIN
    SELECT s.* FROM Servicos s WHERE s.Ativo = 1 ORDER BY s.Nome;
    SELECT e.Servico, e.TipoVolume, t.Descricao AS TipoVolumeNome, e.TipoVolumeBase, e.Valor
    FROM Servicos_TiposVolumesExtras e JOIN Servicos s ON s.Servico = e.Servico LEFT JOIN Tipos_Pacote t ON t.Pacote = e.TipoVolume
    WHERE s.Ativo = 1 ORDER BY e.Servico, e.TipoVolume;
END //

-- The active services that reach the country, with the client's zone there; with no country,
-- every active service.
CREATE PROCEDURE Ver_pais_servico(Pais VARCHAR(3), Cliente VARCHAR(20))
BEGIN
    SELECT x.Servico, x.Nome, x.Zona FROM (
        SELECT s.Servico, s.Nome, zonaServico(Cliente, s.Servico, Pais, NULL) AS Zona FROM Servicos s WHERE s.Ativo = 1) x
    WHERE Pais IS NULL OR x.Zona IS NOT NULL
    ORDER BY x.Nome;
END //

CREATE PROCEDURE verServicoNome(Servico VARCHAR(10))
BEGIN
    SELECT s.Nome FROM Servicos s WHERE s.Servico = Servico;
END //

CREATE PROCEDURE ver_Servico(Servico VARCHAR(10))
BEGIN
    SELECT s.* FROM Servicos s WHERE s.Servico = Servico;
    SELECT sp.ServicoPacote, sp.Servico, sp.Pacotes AS Pacote FROM Servico_Pacotes sp WHERE sp.Servico = Servico ORDER BY sp.Pacotes;
    SELECT sp.ServicoPacote, p.Peso FROM Servico_Pacotes sp JOIN Pesos p ON p.Servico = sp.Servico AND p.Pacote = sp.Pacotes
    WHERE sp.Servico = Servico ORDER BY sp.ServicoPacote, p.Peso;
    SELECT z.ServicoZona, z.Servico, z.Tipo, z.Zona FROM Servicos_Zonas z WHERE z.Servico = Servico ORDER BY z.Tipo, z.Zona;
    SELECT zp.ServicoZona, zp.Pais, IFNULL(p.Nome, zp.Pais) AS Nome
    FROM Servicos_Zonas_Paises zp JOIN Servicos_Zonas z ON z.ServicoZona = zp.ServicoZona LEFT JOIN Paises p ON p.Pais = zp.Pais
    WHERE z.Servico = Servico ORDER BY zp.ServicoZona, zp.Pais;
    SELECT zc.ServicoZona, zc.CodigoPostal
    FROM Servicos_Zonas_CodigosPostais zc JOIN Servicos_Zonas z ON z.ServicoZona = zc.ServicoZona
    WHERE z.Servico = Servico ORDER BY zc.ServicoZona, zc.CodigoPostal;
    SELECT c.Servico, c.CustoAdicional, a.Descricao, c.Valor
    FROM Servicos_CustosAdicionais c LEFT JOIN CustosAdicionais a ON a.CustoAdicional = c.CustoAdicional
    WHERE c.Servico = Servico ORDER BY c.CustoAdicional;
    SELECT e.Servico, e.TipoVolume, t.Descricao AS TipoVolumeNome, e.TipoVolumeBase, e.Valor
    FROM Servicos_TiposVolumesExtras e LEFT JOIN Tipos_Pacote t ON t.Pacote = e.TipoVolume
    WHERE e.Servico = Servico ORDER BY e.TipoVolume;
END //

-- No row when the service has no price there.
CREATE PROCEDURE ver_Servico_Preco(Cliente VARCHAR(20), Servico VARCHAR(10), Pais VARCHAR(3), Pacote VARCHAR(10), Peso DECIMAL(10,3), Tipo VARCHAR(10))
BEGIN
    SELECT x.Preco FROM (SELECT precoServico(NULLIF(Cliente, ''), Servico, Pais, NULLIF(Pacote, ''), Peso, Tipo) AS Preco) x WHERE x.Preco IS NOT NULL;
END //

-- The clients with a zone of their own for the service.
CREATE PROCEDURE getServicoClientesZonas(Servico VARCHAR(10))
BEGIN
    SELECT DISTINCT zp.Zona, zp.Cliente FROM Zonas_Paises zp WHERE zp.Servico = Servico AND zp.Cliente IS NOT NULL ORDER BY zp.Cliente, zp.Zona;
END //

-- Saves a package type of the service and replaces its weights; returns its key.
CREATE PROCEDURE GravarServicoPacotePesos(umRegisto TEXT)
BEGIN
    DECLARE vId BIGINT DEFAULT NULLIF(ExtractValue(umRegisto, '/ServicoPacotesPesos/ServicoPacote'), '');
    DECLARE vServico VARCHAR(10) DEFAULT NULLIF(ExtractValue(umRegisto, '/ServicoPacotesPesos/Servico'), '');
    DECLARE vPacote VARCHAR(10) DEFAULT NULLIF(ExtractValue(umRegisto, '/ServicoPacotesPesos/Pacote'), '');
    DECLARE i INT DEFAULT 1;
    IF IFNULL(vId, 0) = 0 THEN
        INSERT INTO Servico_Pacotes (Servico, Pacotes) VALUES (vServico, vPacote);
        SET vId = LAST_INSERT_ID();
    ELSE
        DELETE p FROM Pesos p JOIN Servico_Pacotes sp ON sp.Servico = p.Servico AND sp.Pacotes = p.Pacote WHERE sp.ServicoPacote = vId;
        UPDATE Servico_Pacotes sp SET sp.Servico = vServico, sp.Pacotes = vPacote WHERE sp.ServicoPacote = vId;
    END IF;
    DELETE FROM Pesos WHERE Pesos.Servico = vServico AND Pesos.Pacote = vPacote;
    WHILE i <= ExtractValue(umRegisto, 'count(/ServicoPacotesPesos/Pesos/decimal)') DO
        INSERT INTO Pesos (Servico, Pacote, Peso) VALUES (vServico, vPacote, ExtractValue(umRegisto, '/ServicoPacotesPesos/Pesos/decimal[$i]'));
        SET i = i + 1;
    END WHILE;
    SELECT vId AS ServicoPacote;
END //

CREATE PROCEDURE deleteServicoPacote(ServicoPacote BIGINT)
BEGIN
    DELETE p FROM Pesos p JOIN Servico_Pacotes sp ON sp.Servico = p.Servico AND sp.Pacotes = p.Pacote WHERE sp.ServicoPacote = ServicoPacote;
    DELETE FROM Servico_Pacotes WHERE Servico_Pacotes.ServicoPacote = ServicoPacote;
END //

-- Saves a zone of the service and replaces its countries and postcodes; returns its key.
CREATE PROCEDURE GravarServicoZona(umRegisto TEXT)
BEGIN
    DECLARE vId BIGINT DEFAULT NULLIF(ExtractValue(umRegisto, '/ServicoZona/ServicoZona'), '');
    DECLARE i INT DEFAULT 1;
    IF IFNULL(vId, 0) = 0 THEN
        INSERT INTO Servicos_Zonas (Servico) VALUES (NULLIF(ExtractValue(umRegisto, '/ServicoZona/Servico'), ''));
        SET vId = LAST_INSERT_ID();
    END IF;
    UPDATE Servicos_Zonas z SET z.Servico = NULLIF(ExtractValue(umRegisto, '/ServicoZona/Servico'), ''),
        z.Tipo = NULLIF(ExtractValue(umRegisto, '/ServicoZona/Tipo'), ''), z.Zona = NULLIF(ExtractValue(umRegisto, '/ServicoZona/Zona'), '')
    WHERE z.ServicoZona = vId;
    DELETE FROM Servicos_Zonas_Paises WHERE Servicos_Zonas_Paises.ServicoZona = vId;
    WHILE i <= ExtractValue(umRegisto, 'count(/ServicoZona/Paises/clsPaises)') DO
        INSERT INTO Servicos_Zonas_Paises (ServicoZona, Pais) VALUES (vId, ExtractValue(umRegisto, '/ServicoZona/Paises/clsPaises[$i]/Pais'));
        SET i = i + 1;
    END WHILE;
    DELETE FROM Servicos_Zonas_CodigosPostais WHERE Servicos_Zonas_CodigosPostais.ServicoZona = vId;
    SET i = 1;
    WHILE i <= ExtractValue(umRegisto, 'count(/ServicoZona/CodigosPostais/string)') DO
        INSERT INTO Servicos_Zonas_CodigosPostais (ServicoZona, CodigoPostal) VALUES (vId, ExtractValue(umRegisto, '/ServicoZona/CodigosPostais/string[$i]'));
        SET i = i + 1;
    END WHILE;
    SELECT vId AS ServicoZona;
END //

CREATE PROCEDURE deleteServicoZona(ServicoZona BIGINT)
BEGIN
    DELETE FROM Servicos_Zonas_CodigosPostais WHERE Servicos_Zonas_CodigosPostais.ServicoZona = ServicoZona;
    DELETE FROM Servicos_Zonas_Paises WHERE Servicos_Zonas_Paises.ServicoZona = ServicoZona;
    DELETE FROM Servicos_Zonas WHERE Servicos_Zonas.ServicoZona = ServicoZona;
END //

CREATE PROCEDURE getModosFaturacao()
BEGIN
    SELECT m.ModoFaturacao, m.Descricao FROM ModosFaturacao m ORDER BY m.ModoFaturacao;
END //

CREATE PROCEDURE getCustosAdicionais()
BEGIN
    SELECT a.CustoAdicional, a.Descricao FROM CustosAdicionais a ORDER BY a.CustoAdicional;
END //

-- The active services with a zone that covers the destination country and, where the zone lists
-- postcodes, the destination postcode; with no destination, every active service. The service
-- the caller already holds is always among them. Then their extra volume types.
CREATE PROCEDURE getServicosDisponiveisClienteOrigemDestino(Cliente VARCHAR(20), PaisOrigem VARCHAR(3), CodigoPostalOrigem VARCHAR(10),
    PaisDestino VARCHAR(3), CodigoPostalDestino VARCHAR(10), ServicoAtual VARCHAR(10))
BEGIN
    CREATE OR REPLACE TEMPORARY TABLE tmpServicosDisponiveis AS
    SELECT s.Servico FROM Servicos s
    WHERE s.Servico = ServicoAtual OR (s.Ativo = 1 AND (PaisDestino IS NULL
        OR (SELECT zp.Zona FROM Zonas_Paises zp WHERE zp.Servico = s.Servico AND zp.Pais = PaisDestino AND (zp.Cliente = Cliente OR zp.Cliente IS NULL) LIMIT 1) IS NOT NULL
        OR EXISTS (SELECT 1 FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises p ON p.ServicoZona = z.ServicoZona
            WHERE z.Servico = s.Servico AND p.Pais = PaisDestino
            AND (NOT EXISTS (SELECT 1 FROM Servicos_Zonas_CodigosPostais c WHERE c.ServicoZona = z.ServicoZona)
                OR EXISTS (SELECT 1 FROM Servicos_Zonas_CodigosPostais c WHERE c.ServicoZona = z.ServicoZona AND c.CodigoPostal = CodigoPostalDestino)))));
    SELECT s.* FROM Servicos s JOIN tmpServicosDisponiveis d ON d.Servico = s.Servico ORDER BY s.Nome;
    SELECT e.Servico, e.TipoVolume, t.Descricao AS TipoVolumeNome, e.TipoVolumeBase, e.Valor
    FROM Servicos_TiposVolumesExtras e JOIN tmpServicosDisponiveis d ON d.Servico = e.Servico LEFT JOIN Tipos_Pacote t ON t.Pacote = e.TipoVolume
    ORDER BY e.Servico, e.TipoVolume;
    DROP TEMPORARY TABLE tmpServicosDisponiveis;
END //

-- The client's table for the service (with no client, the service's own): each zone, package
-- and weight with its price, then the additional costs, the volumetric factor and the extra
-- volume types; each the client's value where set, else the service's.
CREATE PROCEDURE getServicoPesosECustosAdicionais(Servico VARCHAR(10), Cliente VARCHAR(20))
BEGIN
    SELECT s.Servico, s.Nome AS ServicoNome, z.Tipo, tz.Descricao AS TipoNome, z.Zona, zn.Descricao AS ZonaNome, z.ServicoZona,
        sp.Pacotes AS Pacote, tp.Descricao AS PacoteNome, sp.ServicoPacote,
        COALESCE(k.Preco_E, kg.Preco_E, 0) AS PrecoAdicional, COALESCE(k.ValorMinimoVolume, kg.ValorMinimoVolume, 0) AS ValorMinimoVolume,
        p.Peso, COALESCE(zp.Preco_E, zg.Preco_E, 0) AS Valor
    FROM Servicos s
    JOIN Servicos_Zonas z ON z.Servico = s.Servico
    JOIN Servico_Pacotes sp ON sp.Servico = s.Servico
    JOIN Pesos p ON p.Servico = sp.Servico AND p.Pacote = sp.Pacotes
    LEFT JOIN Tipos_Zona tz ON tz.Tipo = z.Tipo
    LEFT JOIN Zonas zn ON zn.Zona = z.Zona
    LEFT JOIN Tipos_Pacote tp ON tp.Pacote = sp.Pacotes
    LEFT JOIN Zonas_Precos zp ON zp.Servico = s.Servico AND zp.Zona = z.Zona AND zp.Pacote = sp.Pacotes AND zp.Peso = p.Peso AND zp.Cliente <=> NULLIF(Cliente, '')
    LEFT JOIN Zonas_Precos zg ON zg.Servico = s.Servico AND zg.Zona = z.Zona AND zg.Pacote = sp.Pacotes AND zg.Peso = p.Peso AND zg.Cliente IS NULL
    LEFT JOIN Zona_Preco_KG k ON k.Servico = s.Servico AND k.Zona = z.Zona AND k.Pacote = sp.Pacotes AND k.Cliente <=> NULLIF(Cliente, '')
    LEFT JOIN Zona_Preco_KG kg ON kg.Servico = s.Servico AND kg.Zona = z.Zona AND kg.Pacote = sp.Pacotes AND kg.Cliente IS NULL
    WHERE s.Servico = Servico
    ORDER BY z.Tipo, z.Zona, sp.Pacotes, p.Peso;
    SELECT c.Servico, c.CustoAdicional, IFNULL(cc.Valor, c.Valor) AS Valor
    FROM Servicos_CustosAdicionais c
    LEFT JOIN Clientes_CustosAdicionais cc ON cc.Servico = c.Servico AND cc.CustoAdicional = c.CustoAdicional AND cc.Cliente = Cliente
    WHERE c.Servico = Servico ORDER BY c.CustoAdicional;
    SELECT v.Valor FROM Clientes_Volumetria v WHERE v.Servico = Servico AND v.Cliente = Cliente;
    SELECT e.Servico, e.TipoVolume, t.Descricao AS TipoVolumeNome, e.TipoVolumeBase, IFNULL(ce.Valor, e.Valor) AS Valor
    FROM Servicos_TiposVolumesExtras e
    LEFT JOIN Clientes_TiposVolumesExtras ce ON ce.Servico = e.Servico AND ce.TipoVolume = e.TipoVolume AND ce.Cliente = Cliente
    LEFT JOIN Tipos_Pacote t ON t.Pacote = e.TipoVolume
    WHERE e.Servico = Servico ORDER BY e.TipoVolume;
END //

-- Saves the client's table for one service, as getServicoPesosECustosAdicionais gives it, in one
-- transaction. With no client, the service's own table. The rows rewritten keep their import prices.
CREATE PROCEDURE gravarServicoClientePesosECustosAdicionaisPrecos(Precos TEXT, Operador VARCHAR(50))
BEGIN
    DECLARE vCliente VARCHAR(20) DEFAULT NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Cliente'), '');
    DECLARE vServico VARCHAR(10) DEFAULT NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Servico'), '');
    DECLARE vZona VARCHAR(10);
    DECLARE vPacote VARCHAR(10);
    DECLARE t, z, p, w, i INT DEFAULT 1;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    CREATE OR REPLACE TEMPORARY TABLE tmpPrecosR AS
    SELECT zp.Zona, zp.Pacote, zp.Peso, zp.Preco_R FROM Zonas_Precos zp WHERE zp.Servico = vServico AND zp.Cliente <=> vCliente
    UNION ALL SELECT k.Zona, k.Pacote, NULL, k.Preco_R FROM Zona_Preco_KG k WHERE k.Servico = vServico AND k.Cliente <=> vCliente;
    WHILE t <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/Tipos/TipoZona)') DO
        SET z = 1;
        WHILE z <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes)') DO
            SET vZona = (SELECT sz.Zona FROM Servicos_Zonas sz WHERE sz.ServicoZona = ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/ServicoZona'));
            SET p = 1;
            WHILE p <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos)') DO
                SET vPacote = (SELECT sp.Pacotes FROM Servico_Pacotes sp
                    WHERE sp.ServicoPacote = ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/ServicoPacote'));
                DELETE FROM Zona_Preco_KG
                WHERE Zona_Preco_KG.Servico = vServico AND Zona_Preco_KG.Zona = vZona AND Zona_Preco_KG.Pacote = vPacote AND Zona_Preco_KG.Cliente <=> vCliente;
                INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco_E, ValorMinimoVolume, Preco_R)
                VALUES (vServico, vZona, vCliente, vPacote,
                    IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/PrecoAdicional'), ''), 0),
                    IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/ValorMinimoVolume'), ''), 0),
                    IFNULL((SELECT r.Preco_R FROM tmpPrecosR r WHERE r.Zona = vZona AND r.Pacote = vPacote AND r.Peso IS NULL), 0));
                DELETE FROM Zonas_Precos
                WHERE Zonas_Precos.Servico = vServico AND Zonas_Precos.Zona = vZona AND Zonas_Precos.Pacote = vPacote AND Zonas_Precos.Cliente <=> vCliente;
                SET w = 1;
                WHILE w <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/Pesos/PesoPreco)') DO
                    INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E, Preco_R)
                    VALUES (vServico, vZona, vCliente, vPacote,
                        ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/Pesos/PesoPreco[$w]/Peso'),
                        IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/Pesos/PesoPreco[$w]/Valor'), ''), 0),
                        IFNULL((SELECT r.Preco_R FROM tmpPrecosR r WHERE r.Zona = vZona AND r.Pacote = vPacote
                            AND r.Peso = ExtractValue(Precos, '/ClienteServicoPrecos/Tipos/TipoZona[$t]/Zonas/ZonaPacotes[$z]/Pacotes/PacotePesos[$p]/Pesos/PesoPreco[$w]/Peso')), 0));
                    SET w = w + 1;
                END WHILE;
                SET p = p + 1;
            END WHILE;
            SET z = z + 1;
        END WHILE;
        SET t = t + 1;
    END WHILE;
    IF vCliente IS NULL THEN
        WHILE i <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco)') DO
            UPDATE Servicos_CustosAdicionais c SET c.Valor = IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco[$i]/Valor'), ''), 0)
            WHERE c.Servico = vServico AND c.CustoAdicional = ExtractValue(Precos, '/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco[$i]/CustoAdicional');
            SET i = i + 1;
        END WHILE;
        UPDATE Servicos s SET s.Conversao = IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Volumetria'), ''), s.Conversao) WHERE s.Servico = vServico;
        SET i = 1;
        WHILE i <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra)') DO
            UPDATE Servicos_TiposVolumesExtras e SET e.Valor = IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra[$i]/Valor'), ''), 0)
            WHERE e.Servico = vServico AND e.TipoVolume = ExtractValue(Precos, '/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra[$i]/TipoVolume');
            SET i = i + 1;
        END WHILE;
    ELSE
        DELETE FROM Clientes_CustosAdicionais WHERE Clientes_CustosAdicionais.Cliente = vCliente AND Clientes_CustosAdicionais.Servico = vServico;
        WHILE i <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco)') DO
            INSERT INTO Clientes_CustosAdicionais (Cliente, Servico, CustoAdicional, Valor, Operador)
            VALUES (vCliente, vServico, ExtractValue(Precos, '/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco[$i]/CustoAdicional'),
                IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/CustosAdicionais/CustoAdicionalPreco[$i]/Valor'), ''), 0), Operador);
            SET i = i + 1;
        END WHILE;
        DELETE FROM Clientes_Volumetria WHERE Clientes_Volumetria.Cliente = vCliente AND Clientes_Volumetria.Servico = vServico;
        INSERT INTO Clientes_Volumetria (Cliente, Servico, Valor)
        SELECT vCliente, vServico, x.Valor FROM (SELECT NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/Volumetria'), '') AS Valor) x WHERE x.Valor IS NOT NULL;
        DELETE FROM Clientes_TiposVolumesExtras WHERE Clientes_TiposVolumesExtras.Cliente = vCliente AND Clientes_TiposVolumesExtras.Servico = vServico;
        SET i = 1;
        WHILE i <= ExtractValue(Precos, 'count(/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra)') DO
            INSERT INTO Clientes_TiposVolumesExtras (Cliente, Servico, TipoVolume, Valor)
            VALUES (vCliente, vServico, ExtractValue(Precos, '/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra[$i]/TipoVolume'),
                IFNULL(NULLIF(ExtractValue(Precos, '/ClienteServicoPrecos/TipoVolumesExtras/ServicoTipoVolumeExtra[$i]/Valor'), ''), 0));
            SET i = i + 1;
        END WHILE;
    END IF;
    DROP TEMPORARY TABLE tmpPrecosR;
    COMMIT;
END //

-- The client's price of each weight for the services listed, for export; Tipo R gives the import
-- prices, else the export ones.
CREATE PROCEDURE getEmpresaClienteTabelaPrecos(Cliente VARCHAR(20), Servicos TEXT, Tipo VARCHAR(10))
BEGIN
    SELECT zp.Servico, s.Nome AS ServicoNome, zp.Zona, zn.Descricao AS ZonaNome, zp.Pacote, zp.Peso, IF(Tipo = 'R', zp.Preco_R, zp.Preco_E) AS Valor
    FROM Zonas_Precos zp JOIN Servicos s ON s.Servico = zp.Servico LEFT JOIN Zonas zn ON zn.Zona = zp.Zona
    WHERE zp.Cliente = Cliente AND ExtractValue(Servicos, 'count(/ArrayOfString/string)') > 0
        AND FIND_IN_SET(zp.Servico, REPLACE(ExtractValue(Servicos, '/ArrayOfString/string'), ' ', ',')) > 0
    ORDER BY zp.Servico, zp.Zona, zp.Pacote, zp.Peso;
END //

CREATE PROCEDURE getServicosTaxas()
BEGIN
    SELECT s.Servico, s.Nome FROM Servicos s WHERE s.ServicoTaxa IS NOT NULL ORDER BY s.Nome;
END //

-- Each active service's price for the parcels, by the greater of their weight and their
-- volumetric weight (centimetres, the client's factor or else the service's, in kg per m3).
CREATE PROCEDURE getPaisPrecoCliente(Cliente VARCHAR(20), Pacote VARCHAR(10), Pais VARCHAR(3), Peso DECIMAL(10,3),
    comprimento DECIMAL(10,2), largura DECIMAL(10,2), altura DECIMAL(10,2), Volumes INT)
BEGIN
    SELECT x.Servico, x.Nome, x.Peso, precoServico(NULLIF(Cliente, ''), x.Servico, Pais, NULLIF(Pacote, ''), x.Peso, 'E') AS Valor
    FROM (SELECT s.Servico, s.Nome, CAST(GREATEST(IFNULL(Peso, 0), IFNULL(comprimento * largura * altura / 1000000 * IFNULL(Volumes, 1)
            * IFNULL((SELECT v.Valor FROM Clientes_Volumetria v WHERE v.Servico = s.Servico AND v.Cliente = Cliente), s.Conversao), 0)) AS DECIMAL(10,3)) AS Peso
        FROM Servicos s WHERE s.Ativo = 1) x
    WHERE precoServico(NULLIF(Cliente, ''), x.Servico, Pais, NULLIF(Pacote, ''), x.Peso, 'E') IS NOT NULL
    ORDER BY Valor;
END //

-- The volumetric factor of the service (with none, of each) for the client, else the service's own.
CREATE PROCEDURE getVolumetriaServico(Codigo VARCHAR(20), Servico VARCHAR(10))
BEGIN
    SELECT s.Servico, IFNULL((SELECT v.Valor FROM Clientes_Volumetria v WHERE v.Servico = s.Servico AND v.Cliente = Codigo), s.Conversao) AS Valor
    FROM Servicos s WHERE Servico IS NULL OR s.Servico = Servico ORDER BY s.Servico;
END //

-- Sets the waybill's weight and volumetric factor, and works its packages' volumetric weights out
-- again with that factor.
CREATE PROCEDURE SetVolumetriaServico(CartaPorte VARCHAR(20), ValorVolumetria DECIMAL(12,4), Peso DECIMAL(10,3))
BEGIN
    UPDATE Cartas_Porte c SET c.Volumetria = ValorVolumetria, c.Total_Kgs = Peso WHERE c.CartaPorte = CartaPorte;
    UPDATE Cartas_Porte_Pacotes p JOIN Cartas_Porte c ON c.Carta_Porte = p.Carta_Porte AND c.Serie = p.Serie
    SET p.PesoV = p.Comprimento * p.Largura * p.Altura / 1000000 * ValorVolumetria WHERE c.CartaPorte = CartaPorte;
END //

CREATE PROCEDURE setVolumetriaServicoCpPacotes(CartaPorte VARCHAR(20), Serie VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    UPDATE Cartas_Porte_Pacotes p SET p.Peso = Peso WHERE p.Carta_Porte = CartaPorte AND p.Serie = Serie;
END //

CREATE PROCEDURE GravarServicoTipoVolumesExtras(Novo BOOLEAN, Servico VARCHAR(10), TipoVolume VARCHAR(10), TipoVolumeBase VARCHAR(10), Valor DECIMAL(12,4))
BEGIN
    IF Novo THEN
        INSERT INTO Servicos_TiposVolumesExtras (Servico, TipoVolume, TipoVolumeBase, Valor) VALUES (Servico, TipoVolume, TipoVolumeBase, IFNULL(Valor, 0));
    ELSE
        UPDATE Servicos_TiposVolumesExtras e SET e.TipoVolumeBase = TipoVolumeBase, e.Valor = IFNULL(Valor, 0)
        WHERE e.Servico = Servico AND e.TipoVolume = TipoVolume;
    END IF;
END //

CREATE PROCEDURE EliminarServicoTipoVolumesExtras(Servico VARCHAR(10), TipoVolume VARCHAR(10))
BEGIN
    DELETE FROM Servicos_TiposVolumesExtras WHERE Servicos_TiposVolumesExtras.Servico = Servico AND Servicos_TiposVolumesExtras.TipoVolume = TipoVolume;
    DELETE FROM Clientes_TiposVolumesExtras WHERE Clientes_TiposVolumesExtras.Servico = Servico AND Clientes_TiposVolumesExtras.TipoVolume = TipoVolume;
END //

-- Every client whose table holds the cost gets the new value.
CREATE PROCEDURE AlterarCustoAdicionalValorTodosClientes(Servico VARCHAR(10), CustoAdicional VARCHAR(10), Valor DECIMAL(12,4), Operador VARCHAR(50))
BEGIN
    UPDATE Clientes_CustosAdicionais c SET c.Valor = IFNULL(Valor, 0), c.Operador = Operador
    WHERE c.Servico = Servico AND c.CustoAdicional = CustoAdicional;
END //

-- Copies the parts chosen of the origin client's tables, for the services listed, to the
-- destination client, the export prices raised by PercentagemExportacao and the import prices by
-- PercentagemImportacao (percent). EliminarTabelas first clears the destination's tables of those
-- services. Pesos: the weights' prices; PesosAdicionais: the prices per kilo beyond them.
-- Desconto: the destination client gets the origin client's discounts.
CREATE PROCEDURE CopiarTabelas(ClienteOrigem VARCHAR(20), ClienteDestino VARCHAR(20), Servicos TEXT, EliminarTabelas BOOLEAN,
    PercentagemImportacao DECIMAL(12,4), PercentagemExportacao DECIMAL(12,4), TiposVolumesExtras BOOLEAN, CustosAdicionais BOOLEAN,
    Pesos BOOLEAN, PesosAdicionais BOOLEAN, Desconto BOOLEAN)
BEGIN
    DECLARE vLista TEXT DEFAULT REPLACE(ExtractValue(Servicos, '/ArrayOfString/string'), ' ', ',');
    DECLARE fE DECIMAL(12,6) DEFAULT 1 + IFNULL(PercentagemExportacao, 0) / 100;
    DECLARE fI DECIMAL(12,6) DEFAULT 1 + IFNULL(PercentagemImportacao, 0) / 100;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    IF EliminarTabelas THEN
        DELETE FROM Zonas_Precos WHERE Zonas_Precos.Cliente = ClienteDestino AND FIND_IN_SET(Zonas_Precos.Servico, vLista) > 0;
        DELETE FROM Zona_Preco_KG WHERE Zona_Preco_KG.Cliente = ClienteDestino AND FIND_IN_SET(Zona_Preco_KG.Servico, vLista) > 0;
        DELETE FROM Clientes_CustosAdicionais WHERE Clientes_CustosAdicionais.Cliente = ClienteDestino AND FIND_IN_SET(Clientes_CustosAdicionais.Servico, vLista) > 0;
        DELETE FROM Clientes_TiposVolumesExtras WHERE Clientes_TiposVolumesExtras.Cliente = ClienteDestino AND FIND_IN_SET(Clientes_TiposVolumesExtras.Servico, vLista) > 0;
        DELETE FROM Clientes_Volumetria WHERE Clientes_Volumetria.Cliente = ClienteDestino AND FIND_IN_SET(Clientes_Volumetria.Servico, vLista) > 0;
    END IF;
    IF Pesos THEN
        INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E, Preco_R)
        SELECT o.Servico, o.Zona, ClienteDestino, o.Pacote, o.Peso, o.Preco_E * fE, o.Preco_R * fI FROM Zonas_Precos o
        WHERE o.Cliente = ClienteOrigem AND FIND_IN_SET(o.Servico, vLista) > 0
        ON DUPLICATE KEY UPDATE Preco_E = VALUES(Preco_E), Preco_R = VALUES(Preco_R);
    END IF;
    IF PesosAdicionais THEN
        INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco_E, Preco_R, ValorMinimoVolume)
        SELECT o.Servico, o.Zona, ClienteDestino, o.Pacote, o.Preco_E * fE, o.Preco_R * fI, o.ValorMinimoVolume FROM Zona_Preco_KG o
        WHERE o.Cliente = ClienteOrigem AND FIND_IN_SET(o.Servico, vLista) > 0
        ON DUPLICATE KEY UPDATE Preco_E = VALUES(Preco_E), Preco_R = VALUES(Preco_R), ValorMinimoVolume = VALUES(ValorMinimoVolume);
    END IF;
    IF CustosAdicionais THEN
        INSERT INTO Clientes_CustosAdicionais (Cliente, Servico, CustoAdicional, Valor, Operador)
        SELECT ClienteDestino, o.Servico, o.CustoAdicional, o.Valor, o.Operador FROM Clientes_CustosAdicionais o
        WHERE o.Cliente = ClienteOrigem AND FIND_IN_SET(o.Servico, vLista) > 0
        ON DUPLICATE KEY UPDATE Valor = VALUES(Valor);
    END IF;
    IF TiposVolumesExtras THEN
        INSERT INTO Clientes_TiposVolumesExtras (Cliente, Servico, TipoVolume, Valor)
        SELECT ClienteDestino, o.Servico, o.TipoVolume, o.Valor FROM Clientes_TiposVolumesExtras o
        WHERE o.Cliente = ClienteOrigem AND FIND_IN_SET(o.Servico, vLista) > 0
        ON DUPLICATE KEY UPDATE Valor = VALUES(Valor);
    END IF;
    IF Desconto THEN
        UPDATE Utilizadores d JOIN Utilizadores o ON o.Username = ClienteOrigem
        SET d.Desconto_Taxa_Combustivel = o.Desconto_Taxa_Combustivel, d.Desconto_Contra_Reembolso_Nacional = o.Desconto_Contra_Reembolso_Nacional,
            d.Desconto_Contra_Reembolso_Internacional = o.Desconto_Contra_Reembolso_Internacional,
            d.Desconto_Seguro_Nacional = o.Desconto_Seguro_Nacional, d.Desconto_Seguro_Internacional = o.Desconto_Seguro_Internacional
        WHERE d.Username = ClienteDestino;
    END IF;
    COMMIT;
END //

DELIMITER ;
