-- Countries, their states, VAT rules, and the services offered in each country.

CREATE TABLE Regras_Iva (
    Codigo VARCHAR(1) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL,
    IVA VARCHAR(10) NULL
);

CREATE TABLE Paises (
    Pais VARCHAR(3) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Factura BOOLEAN NOT NULL DEFAULT 0,
    Guia BOOLEAN NOT NULL DEFAULT 0,
    Regra_Iva VARCHAR(1) NULL,
    UE BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE Paises_Estados (
    Pais VARCHAR(3) NOT NULL,
    Estado VARCHAR(10) NOT NULL,
    Nome VARCHAR(100) NULL,
    PRIMARY KEY (Pais, Estado)
);

-- Services, and the zones of a service with the countries each zone covers.
-- Servicos: Conversao is the volumetric factor (kg per cubic metre); Empresa and Empresa_Servico
-- are the carrier and its own code for the service; ServicoTaxa is the service that carries its tax.
CREATE TABLE Servicos (
    Servico VARCHAR(10) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Descricao VARCHAR(255) NULL,
    Tipo VARCHAR(1) NULL,
    Conversao DECIMAL(12,4) NULL,
    Taxa_Combustivel DECIMAL(12,4) NULL,
    Peso_Max DECIMAL(10,3) NULL,
    Largura_MAX DECIMAL(10,2) NULL,
    Altura_MAX DECIMAL(10,2) NULL,
    Comprimento_MAX DECIMAL(10,2) NULL,
    Empresa VARCHAR(10) NULL,
    Empresa_Servico VARCHAR(20) NULL,
    Recolha_Entrega BOOLEAN NOT NULL DEFAULT 0,
    N_Volumes_MAX INT NULL,
    Volumetria_MAX DECIMAL(12,4) NULL,
    Peso_Max_CP DECIMAL(10,3) NULL,
    Volumetria_Max_CP DECIMAL(12,4) NULL,
    Entrega_Sabado BOOLEAN NOT NULL DEFAULT 0,
    Cobranca BOOLEAN NOT NULL DEFAULT 0,
    ModoFaturacao INT NOT NULL DEFAULT 0,
    AgendamentoEntrega BOOLEAN NOT NULL DEFAULT 0,
    Ativo BOOLEAN NOT NULL DEFAULT 1,
    DAC BOOLEAN NOT NULL DEFAULT 0,
    AgendamentoRecolha BOOLEAN NOT NULL DEFAULT 0,
    ForcaMedidas BOOLEAN NOT NULL DEFAULT 0,
    Seguro BOOLEAN NOT NULL DEFAULT 0,
    ServicoTaxa VARCHAR(10) NULL,
    PerimetroMAX DECIMAL(10,2) NULL,
    PerimetroFormulaCalculo INT NULL,
    Perimetro DECIMAL(10,2) NULL
);

CREATE TABLE Servicos_Zonas (
    ServicoZona BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Servico VARCHAR(10) NOT NULL,
    Tipo VARCHAR(10) NULL,
    Zona VARCHAR(10) NULL
);

CREATE TABLE Servicos_Zonas_Paises (
    ServicoZona BIGINT NOT NULL,
    Pais VARCHAR(3) NOT NULL,
    PRIMARY KEY (ServicoZona, Pais)
);

DELIMITER //

CREATE PROCEDURE Inserir_Pais(Pais VARCHAR(3), Nome VARCHAR(100), Factura BOOLEAN, Guia BOOLEAN, Regra_Iva VARCHAR(1), UE BOOLEAN)
BEGIN
    INSERT INTO Paises (Pais, Nome, Factura, Guia, Regra_Iva, UE)
    VALUES (Pais, Nome, IFNULL(Factura, 0), IFNULL(Guia, 0), Regra_Iva, IFNULL(UE, 0));
END //

CREATE PROCEDURE Alterar_Pais(Pais VARCHAR(3), Nome VARCHAR(100), Factura BOOLEAN, Guia BOOLEAN, Regra_Iva VARCHAR(1), UE BOOLEAN)
BEGIN
    UPDATE Paises p
    SET p.Nome = Nome, p.Factura = IFNULL(Factura, 0), p.Guia = IFNULL(Guia, 0), p.Regra_Iva = Regra_Iva, p.UE = IFNULL(UE, 0)
    WHERE p.Pais = Pais;
END //

CREATE PROCEDURE Eliminar_Pais(Pais VARCHAR(3))
BEGIN
    DELETE FROM Paises_Estados WHERE Paises_Estados.Pais = Pais;
    DELETE FROM Paises WHERE Paises.Pais = Pais;
END //

CREATE PROCEDURE ver_paises()
BEGIN
    SELECT p.Pais, p.Nome, p.Factura, p.Guia, p.Regra_Iva, p.UE FROM Paises p ORDER BY p.Nome;
END //

CREATE PROCEDURE getPaisesUE()
BEGIN
    SELECT p.Pais, p.Nome, p.Factura, p.Guia, p.Regra_Iva, p.UE FROM Paises p WHERE p.UE = 1 ORDER BY p.Nome;
END //

CREATE PROCEDURE ver_Pais(Pais VARCHAR(3))
BEGIN
    SELECT p.Pais, p.Nome, p.Factura, p.Guia, p.Regra_Iva, p.UE FROM Paises p WHERE p.Pais = Pais;
END //

-- The services with a zone that covers the country; with no country, every service.
CREATE PROCEDURE ver_pais_servicos(Pais VARCHAR(3))
BEGIN
    SELECT s.Servico, s.Nome FROM Servicos s
    WHERE Pais IS NULL OR EXISTS (
        SELECT 1 FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises zp ON zp.ServicoZona = z.ServicoZona
        WHERE z.Servico = s.Servico AND zp.Pais = Pais)
    ORDER BY s.Nome;
END //

-- The countries that the service's zones of the given type cover; with no type, of any type.
CREATE PROCEDURE getPaisServicoDisponiveis(Servico VARCHAR(10), Tipo VARCHAR(10))
BEGIN
    SELECT p.Pais, p.Nome, p.Factura, p.Guia, p.Regra_Iva, p.UE FROM Paises p
    WHERE EXISTS (
        SELECT 1 FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises zp ON zp.ServicoZona = z.ServicoZona
        WHERE zp.Pais = p.Pais AND z.Servico = Servico AND (Tipo IS NULL OR z.Tipo = Tipo))
    ORDER BY p.Nome;
END //

CREATE PROCEDURE getPaisEstados(Pais VARCHAR(3))
BEGIN
    SELECT e.Pais, e.Estado, e.Nome FROM Paises_Estados e WHERE e.Pais = Pais ORDER BY e.Nome;
END //

CREATE PROCEDURE getPaisesEstados()
BEGIN
    SELECT e.Pais, e.Estado, e.Nome FROM Paises_Estados e ORDER BY e.Pais, e.Nome;
END //

CREATE PROCEDURE Inserir_Regra_Iva(Codigo VARCHAR(1), Descricao VARCHAR(100), IVA VARCHAR(10))
BEGIN
    INSERT INTO Regras_Iva (Codigo, Descricao, IVA) VALUES (Codigo, Descricao, IVA);
END //

CREATE PROCEDURE Alterar_Regra_Iva(Codigo VARCHAR(1), Descricao VARCHAR(100), IVA VARCHAR(10))
BEGIN
    UPDATE Regras_Iva r SET r.Descricao = Descricao, r.IVA = IVA WHERE r.Codigo = Codigo;
END //

CREATE PROCEDURE Eliminar_Regra_Iva(Codigo VARCHAR(1))
BEGIN
    DELETE FROM Regras_Iva WHERE Regras_Iva.Codigo = Codigo;
END //

CREATE PROCEDURE ver_Regras_Iva()
BEGIN
    SELECT r.Codigo, r.Descricao, r.IVA FROM Regras_Iva r ORDER BY r.Codigo;
END //

CREATE PROCEDURE ver_Regra_Iva(Codigo VARCHAR(1))
BEGIN
    SELECT r.Codigo, r.Descricao, r.IVA FROM Regras_Iva r WHERE r.Codigo = Codigo;
END //

DELIMITER ;
