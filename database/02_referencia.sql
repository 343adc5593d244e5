-- Reference data: zones and their types, the zone of a country per service and client, zone prices
-- by weight and per kg, zone-client links, weight brackets, package, service and recipient types,
-- the package types of a service, the Mencad table, delivery statuses, incident types and series.
-- Saves store an empty key as NULL while lookups and deletes may send ''; a key that can be NULL is
-- matched with IFNULL(column, '') = IFNULL(parameter, ''), so the two meet the same rows.

CREATE TABLE Zonas (
    Zona VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Tipos_Zona (
    Tipo VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

-- With no client, the zone is the one every client gets.
CREATE TABLE Zonas_Paises (
    Servico VARCHAR(10) NOT NULL,
    Pais VARCHAR(3) NOT NULL,
    Cliente VARCHAR(20) NULL,
    Zona VARCHAR(10) NOT NULL,
    UNIQUE KEY (Servico, Pais, Cliente)
);

CREATE TABLE Zonas_Precos (
    Servico VARCHAR(10) NOT NULL,
    Zona VARCHAR(10) NOT NULL,
    Cliente VARCHAR(20) NULL,
    Pacote VARCHAR(10) NULL,
    Peso DECIMAL(10,3) NOT NULL,
    Preco_E DECIMAL(12,4) NOT NULL DEFAULT 0,
    Preco_R DECIMAL(12,4) NOT NULL DEFAULT 0,
    UNIQUE KEY (Servico, Zona, Cliente, Pacote, Peso)
);

CREATE TABLE Zona_Preco_KG (
    Servico VARCHAR(10) NOT NULL,
    Zona VARCHAR(10) NOT NULL,
    Cliente VARCHAR(20) NULL,
    Pacote VARCHAR(10) NULL,
    Preco_E DECIMAL(12,4) NOT NULL DEFAULT 0,
    Preco_R DECIMAL(12,4) NOT NULL DEFAULT 0,
    UNIQUE KEY (Servico, Zona, Cliente, Pacote)
);

-- A client belongs to one zone.
CREATE TABLE Zona_Clientes (
    Cliente VARCHAR(20) NOT NULL PRIMARY KEY,
    Zona VARCHAR(10) NOT NULL
);

CREATE TABLE Pesos (
    Servico VARCHAR(10) NOT NULL,
    Pacote VARCHAR(10) NULL,
    Peso DECIMAL(10,3) NOT NULL,
    UNIQUE KEY (Servico, Pacote, Peso)
);

CREATE TABLE Tipos_Pacote (
    Pacote VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL,
    Codigo_UPS VARCHAR(10) NULL
);

CREATE TABLE Tipos_Servico (
    Tipo VARCHAR(1) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE TiposDestinatario (
    TipoDestinatario VARCHAR(1) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Servico_Pacotes (
    Servico VARCHAR(10) NOT NULL,
    Pacotes VARCHAR(10) NOT NULL,
    PRIMARY KEY (Servico, Pacotes)
);

-- Country and postal code to origin, zone and terminal.
CREATE TABLE Mencad (
    Pais VARCHAR(3) NOT NULL,
    Codigo_Postal VARCHAR(10) NOT NULL,
    Procedencia VARCHAR(10) NULL,
    Zona VARCHAR(10) NULL,
    Terminal VARCHAR(10) NULL,
    PRIMARY KEY (Pais, Codigo_Postal)
);

-- PDA: usable on handheld devices; Interno: an internal status.
CREATE TABLE Estados (
    Estado VARCHAR(50) NOT NULL PRIMARY KEY,
    PDA BOOLEAN NOT NULL DEFAULT 0,
    Interno BOOLEAN NOT NULL DEFAULT 0
);

-- Incident types: Tipo P for processing, R for returns.
CREATE TABLE Incidencias (
    Tipo VARCHAR(1) NOT NULL,
    Estado VARCHAR(50) NOT NULL,
    Descricao VARCHAR(100) NULL,
    PRIMARY KEY (Tipo, Estado)
);

CREATE TABLE Series (
    Serie VARCHAR(10) NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL,
    Por_Defeito BOOLEAN NOT NULL DEFAULT 0
);

DELIMITER //

CREATE PROCEDURE Inserir_Zona(Zona VARCHAR(10), Descricao VARCHAR(100))
BEGIN
    INSERT INTO Zonas (Zona, Descricao) VALUES (Zona, Descricao);
END //

CREATE PROCEDURE Alterar_Zona(Zona VARCHAR(10), Descricao VARCHAR(100))
BEGIN
    UPDATE Zonas z SET z.Descricao = Descricao WHERE z.Zona = Zona;
END //

CREATE PROCEDURE Eliminar_Zona(Zona VARCHAR(10))
BEGIN
    DELETE FROM Zonas WHERE Zonas.Zona = Zona;
END //

CREATE PROCEDURE ver_Zonas()
BEGIN
    SELECT z.Zona, z.Descricao FROM Zonas z ORDER BY z.Zona;
END //

CREATE PROCEDURE ver_Zona(Zona VARCHAR(10))
BEGIN
    SELECT z.Zona, z.Descricao FROM Zonas z WHERE z.Zona = Zona;
END //

CREATE PROCEDURE getTiposZona()
BEGIN
    SELECT t.Tipo, t.Descricao FROM Tipos_Zona t ORDER BY t.Tipo;
END //

CREATE PROCEDURE Inserir_Zona_Pais(Servico VARCHAR(10), Zona VARCHAR(10), Pais VARCHAR(3), Cliente VARCHAR(20))
BEGIN
    INSERT INTO Zonas_Paises (Servico, Pais, Cliente, Zona) VALUES (Servico, Pais, Cliente, Zona);
END //

CREATE PROCEDURE Alterar_Zona_Pais(Servico VARCHAR(10), Zona VARCHAR(10), Pais VARCHAR(3), Cliente VARCHAR(20))
BEGIN
    UPDATE Zonas_Paises zp SET zp.Zona = Zona
    WHERE zp.Servico = Servico AND zp.Pais = Pais AND IFNULL(zp.Cliente, '') = IFNULL(Cliente, '');
END //

CREATE PROCEDURE Eliminar_Zona_Pais(Servico VARCHAR(10), Pais VARCHAR(3), Cliente VARCHAR(20))
BEGIN
    DELETE FROM Zonas_Paises
    WHERE Zonas_Paises.Servico = Servico AND Zonas_Paises.Pais = Pais AND IFNULL(Zonas_Paises.Cliente, '') = IFNULL(Cliente, '');
END //

CREATE PROCEDURE ver_Zonas_Paises()
BEGIN
    SELECT zp.Servico, zp.Zona, zp.Pais, zp.Cliente FROM Zonas_Paises zp ORDER BY zp.Servico, zp.Pais, zp.Cliente;
END //

CREATE PROCEDURE ver_Zona_Pais(Servico VARCHAR(10), Pais VARCHAR(3), Cliente VARCHAR(20))
BEGIN
    SELECT zp.Servico, zp.Zona, zp.Pais, zp.Cliente FROM Zonas_Paises zp
    WHERE zp.Servico = Servico AND zp.Pais = Pais AND IFNULL(zp.Cliente, '') = IFNULL(Cliente, '');
END //

CREATE PROCEDURE Inserir_Zona_Preco(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Peso DECIMAL(10,3), Preco_E DECIMAL(12,4), Preco_R DECIMAL(12,4))
BEGIN
    INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E, Preco_R)
    VALUES (Servico, Zona, Cliente, Pacote, Peso, IFNULL(Preco_E, 0), IFNULL(Preco_R, 0));
END //

CREATE PROCEDURE Alterar_Zona_Preco(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Peso DECIMAL(10,3), Preco_E DECIMAL(12,4), Preco_R DECIMAL(12,4))
BEGIN
    UPDATE Zonas_Precos zp SET zp.Preco_E = IFNULL(Preco_E, 0), zp.Preco_R = IFNULL(Preco_R, 0)
    WHERE zp.Servico = Servico AND zp.Zona = Zona AND IFNULL(zp.Cliente, '') = IFNULL(Cliente, '')
        AND IFNULL(zp.Pacote, '') = IFNULL(Pacote, '') AND zp.Peso = Peso;
END //

CREATE PROCEDURE Eliminar_Zona_Preco(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    DELETE FROM Zonas_Precos
    WHERE Zonas_Precos.Servico = Servico AND Zonas_Precos.Zona = Zona AND IFNULL(Zonas_Precos.Cliente, '') = IFNULL(Cliente, '')
        AND IFNULL(Zonas_Precos.Pacote, '') = IFNULL(Pacote, '') AND Zonas_Precos.Peso = Peso;
END //

-- Lista sends no values (every parameter NULL): every price. Ficha sends the five keys: that one.
CREATE PROCEDURE ver_Zonas_Precos(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    SELECT zp.Servico, zp.Zona, zp.Cliente, zp.Pacote, zp.Peso, zp.Preco_E, zp.Preco_R FROM Zonas_Precos zp
    WHERE (Servico IS NULL AND Zona IS NULL AND Cliente IS NULL AND Pacote IS NULL AND Peso IS NULL)
        OR (zp.Servico = Servico AND zp.Zona = Zona AND IFNULL(zp.Cliente, '') = IFNULL(Cliente, '')
            AND IFNULL(zp.Pacote, '') = IFNULL(Pacote, '') AND zp.Peso = Peso)
    ORDER BY zp.Servico, zp.Zona, zp.Cliente, zp.Pacote, zp.Peso;
END //

CREATE PROCEDURE Inserir_Zona_Preco_KG(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Preco_E DECIMAL(12,4), Preco_R DECIMAL(12,4))
BEGIN
    INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco_E, Preco_R)
    VALUES (Servico, Zona, Cliente, Pacote, IFNULL(Preco_E, 0), IFNULL(Preco_R, 0));
END //

CREATE PROCEDURE Alterar_Zona_Preco_KG(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10), Preco_E DECIMAL(12,4), Preco_R DECIMAL(12,4))
BEGIN
    UPDATE Zona_Preco_KG k SET k.Preco_E = IFNULL(Preco_E, 0), k.Preco_R = IFNULL(Preco_R, 0)
    WHERE k.Servico = Servico AND k.Zona = Zona AND IFNULL(k.Cliente, '') = IFNULL(Cliente, '') AND IFNULL(k.Pacote, '') = IFNULL(Pacote, '');
END //

CREATE PROCEDURE Eliminar_Zona_Preco_KG(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10))
BEGIN
    DELETE FROM Zona_Preco_KG
    WHERE Zona_Preco_KG.Servico = Servico AND Zona_Preco_KG.Zona = Zona
        AND IFNULL(Zona_Preco_KG.Cliente, '') = IFNULL(Cliente, '') AND IFNULL(Zona_Preco_KG.Pacote, '') = IFNULL(Pacote, '');
END //

-- Lista sends no values (every parameter NULL): every price. Ficha sends the four keys: that one.
CREATE PROCEDURE ver_Zona_Preco_KG(Servico VARCHAR(10), Zona VARCHAR(10), Cliente VARCHAR(20), Pacote VARCHAR(10))
BEGIN
    SELECT k.Servico, k.Zona, k.Cliente, k.Pacote, k.Preco_E, k.Preco_R FROM Zona_Preco_KG k
    WHERE (Servico IS NULL AND Zona IS NULL AND Cliente IS NULL AND Pacote IS NULL)
        OR (k.Servico = Servico AND k.Zona = Zona AND IFNULL(k.Cliente, '') = IFNULL(Cliente, '') AND IFNULL(k.Pacote, '') = IFNULL(Pacote, ''))
    ORDER BY k.Servico, k.Zona, k.Cliente, k.Pacote;
END //

CREATE PROCEDURE Inserir_Zona_Cliente(Zona VARCHAR(10), Cliente VARCHAR(20))
BEGIN
    INSERT INTO Zona_Clientes (Cliente, Zona) VALUES (Cliente, Zona);
END //

CREATE PROCEDURE Alterar_Zona_Cliente(Zona VARCHAR(10), Cliente VARCHAR(20))
BEGIN
    UPDATE Zona_Clientes zc SET zc.Zona = Zona WHERE zc.Cliente = Cliente;
END //

-- The caller sends no key: every link goes.
CREATE PROCEDURE Eliminar_Zona_Cliente()
BEGIN
    DELETE FROM Zona_Clientes;
END //

CREATE PROCEDURE ver_Zona_Clientes()
BEGIN
    SELECT zc.Zona, zc.Cliente FROM Zona_Clientes zc ORDER BY zc.Zona, zc.Cliente;
END //

-- The caller sends no key and reads the first row.
CREATE PROCEDURE ver_Zona_Cliente()
BEGIN
    SELECT zc.Zona, zc.Cliente FROM Zona_Clientes zc ORDER BY zc.Zona, zc.Cliente;
END //

CREATE PROCEDURE Inserir_Peso(Servico VARCHAR(10), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    INSERT INTO Pesos (Servico, Pacote, Peso) VALUES (Servico, Pacote, Peso);
END //

-- A bracket has no field beyond its key: the change leaves it as it is.
CREATE PROCEDURE Alterar_Peso(Servico VARCHAR(10), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    UPDATE Pesos p SET p.Peso = Peso
    WHERE p.Servico = Servico AND IFNULL(p.Pacote, '') = IFNULL(Pacote, '') AND p.Peso = Peso;
END //

CREATE PROCEDURE Eliminar_Peso(Servico VARCHAR(10), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    DELETE FROM Pesos
    WHERE Pesos.Servico = Servico AND IFNULL(Pesos.Pacote, '') = IFNULL(Pacote, '') AND Pesos.Peso = Peso;
END //

CREATE PROCEDURE ver_Pesos()
BEGIN
    SELECT p.Servico, p.Pacote, p.Peso FROM Pesos p ORDER BY p.Servico, p.Pacote, p.Peso;
END //

CREATE PROCEDURE ver_Peso(Servico VARCHAR(10), Pacote VARCHAR(10), Peso DECIMAL(10,3))
BEGIN
    SELECT p.Servico, p.Pacote, p.Peso FROM Pesos p
    WHERE p.Servico = Servico AND IFNULL(p.Pacote, '') = IFNULL(Pacote, '') AND p.Peso = Peso;
END //

CREATE PROCEDURE Inserir_Tipos_Pacote(Pacote VARCHAR(10), Descricao VARCHAR(100), Codigo_UPS VARCHAR(10))
BEGIN
    INSERT INTO Tipos_Pacote (Pacote, Descricao, Codigo_UPS) VALUES (Pacote, Descricao, Codigo_UPS);
END //

CREATE PROCEDURE Alterar_Tipos_Pacote(Pacote VARCHAR(10), Descricao VARCHAR(100), Codigo_UPS VARCHAR(10))
BEGIN
    UPDATE Tipos_Pacote t SET t.Descricao = Descricao, t.Codigo_UPS = Codigo_UPS WHERE t.Pacote = Pacote;
END //

CREATE PROCEDURE Eliminar_Tipos_Pacote(Pacote VARCHAR(10))
BEGIN
    DELETE FROM Tipos_Pacote WHERE Tipos_Pacote.Pacote = Pacote;
END //

CREATE PROCEDURE ver_Tipos_Pacotes()
BEGIN
    SELECT t.Pacote, t.Descricao, t.Codigo_UPS FROM Tipos_Pacote t ORDER BY t.Pacote;
END //

CREATE PROCEDURE ver_Tipo_Pacote(Pacote VARCHAR(10))
BEGIN
    SELECT t.Pacote, t.Descricao, t.Codigo_UPS FROM Tipos_Pacote t WHERE t.Pacote = Pacote;
END //

CREATE PROCEDURE Inserir_Tipo_Servico(Tipo VARCHAR(1), Descricao VARCHAR(100))
BEGIN
    INSERT INTO Tipos_Servico (Tipo, Descricao) VALUES (Tipo, Descricao);
END //

CREATE PROCEDURE Alterar_Tipo_Servico(Tipo VARCHAR(1), Descricao VARCHAR(100))
BEGIN
    UPDATE Tipos_Servico t SET t.Descricao = Descricao WHERE t.Tipo = Tipo;
END //

CREATE PROCEDURE Eliminar_Tipo_Servico(Tipo VARCHAR(1))
BEGIN
    DELETE FROM Tipos_Servico WHERE Tipos_Servico.Tipo = Tipo;
END //

CREATE PROCEDURE ver_Tipos_Servico()
BEGIN
    SELECT t.Tipo, t.Descricao FROM Tipos_Servico t ORDER BY t.Tipo;
END //

CREATE PROCEDURE ver_Tipo_Servico(Tipo VARCHAR(1))
BEGIN
    SELECT t.Tipo, t.Descricao FROM Tipos_Servico t WHERE t.Tipo = Tipo;
END //

CREATE PROCEDURE Inserir_TiposDestinatario(TipoDestinatario VARCHAR(1), Descricao VARCHAR(100))
BEGIN
    INSERT INTO TiposDestinatario (TipoDestinatario, Descricao) VALUES (TipoDestinatario, Descricao);
END //

CREATE PROCEDURE Alterar_TiposDestinatario(TipoDestinatario VARCHAR(1), Descricao VARCHAR(100))
BEGIN
    UPDATE TiposDestinatario t SET t.Descricao = Descricao WHERE t.TipoDestinatario = TipoDestinatario;
END //

CREATE PROCEDURE Eliminar_TiposDestinatario(TipoDestinatario VARCHAR(1))
BEGIN
    DELETE FROM TiposDestinatario WHERE TiposDestinatario.TipoDestinatario = TipoDestinatario;
END //

-- Lista sends no value (NULL): every type. Ficha sends the code: that one.
CREATE PROCEDURE ver_TiposDestinatario(TipoDestinatario VARCHAR(1))
BEGIN
    SELECT t.TipoDestinatario, t.Descricao FROM TiposDestinatario t
    WHERE TipoDestinatario IS NULL OR t.TipoDestinatario = TipoDestinatario
    ORDER BY t.TipoDestinatario;
END //

CREATE PROCEDURE Inserir_Servico_Pacote(Servico VARCHAR(10), Pacotes VARCHAR(10))
BEGIN
    INSERT INTO Servico_Pacotes (Servico, Pacotes) VALUES (Servico, Pacotes);
END //

-- A link has no field beyond its key: the change leaves it as it is.
CREATE PROCEDURE Alterar_Servico_Pacote(Servico VARCHAR(10), Pacotes VARCHAR(10))
BEGIN
    UPDATE Servico_Pacotes sp SET sp.Pacotes = Pacotes WHERE sp.Servico = Servico AND sp.Pacotes = Pacotes;
END //

CREATE PROCEDURE Eliminar_Servico_Pacote(Servico VARCHAR(10), Pacotes VARCHAR(10))
BEGIN
    DELETE FROM Servico_Pacotes WHERE Servico_Pacotes.Servico = Servico AND Servico_Pacotes.Pacotes = Pacotes;
END //

CREATE PROCEDURE ver_Servico_Pacotes()
BEGIN
    SELECT sp.Servico, sp.Pacotes FROM Servico_Pacotes sp ORDER BY sp.Servico, sp.Pacotes;
END //

CREATE PROCEDURE ver_Servico_Pacote(Servico VARCHAR(10), Pacotes VARCHAR(10))
BEGIN
    SELECT sp.Servico, sp.Pacotes FROM Servico_Pacotes sp WHERE sp.Servico = Servico AND sp.Pacotes = Pacotes;
END //

CREATE PROCEDURE Inserir_Mencad(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Procedencia VARCHAR(10), Zona VARCHAR(10), Terminal VARCHAR(10))
BEGIN
    INSERT INTO Mencad (Pais, Codigo_Postal, Procedencia, Zona, Terminal) VALUES (Pais, Codigo_Postal, Procedencia, Zona, Terminal);
END //

CREATE PROCEDURE Alterar_Mencad(Pais VARCHAR(3), Codigo_Postal VARCHAR(10), Procedencia VARCHAR(10), Zona VARCHAR(10), Terminal VARCHAR(10))
BEGIN
    UPDATE Mencad m SET m.Procedencia = Procedencia, m.Zona = Zona, m.Terminal = Terminal
    WHERE m.Pais = Pais AND m.Codigo_Postal = Codigo_Postal;
END //

CREATE PROCEDURE Eliminar_Mencad(Pais VARCHAR(3), Codigo_Postal VARCHAR(10))
BEGIN
    DELETE FROM Mencad WHERE Mencad.Pais = Pais AND Mencad.Codigo_Postal = Codigo_Postal;
END //

-- Lista sends no values (both NULL): every row. Ficha sends country and postal code: that one.
CREATE PROCEDURE ver_Mencad(Pais VARCHAR(3), Codigo_Postal VARCHAR(10))
BEGIN
    SELECT m.Pais, m.Codigo_Postal, m.Procedencia, m.Zona, m.Terminal FROM Mencad m
    WHERE (Pais IS NULL AND Codigo_Postal IS NULL) OR (m.Pais = Pais AND m.Codigo_Postal = Codigo_Postal)
    ORDER BY m.Pais, m.Codigo_Postal;
END //

CREATE PROCEDURE Inserir_Estado(Estado VARCHAR(50))
BEGIN
    INSERT INTO Estados (Estado) VALUES (Estado);
END //

-- A status has no field the caller sends beyond its key: the change leaves it as it is.
CREATE PROCEDURE Alterar_Estado(Estado VARCHAR(50))
BEGIN
    UPDATE Estados e SET e.Estado = Estado WHERE e.Estado = Estado;
END //

CREATE PROCEDURE Eliminar_Estado(Estado VARCHAR(50))
BEGIN
    DELETE FROM Estados WHERE Estados.Estado = Estado;
END //

CREATE PROCEDURE ver_Estados()
BEGIN
    SELECT e.Estado FROM Estados e ORDER BY e.Estado;
END //

CREATE PROCEDURE ver_Estados_PDAs()
BEGIN
    SELECT e.Estado FROM Estados e WHERE e.PDA = 1 ORDER BY e.Estado;
END //

CREATE PROCEDURE ver_Estado(Estado VARCHAR(50))
BEGIN
    SELECT e.Estado FROM Estados e WHERE e.Estado = Estado;
END //

CREATE PROCEDURE VerEstadosInternos()
BEGIN
    SELECT e.Estado FROM Estados e WHERE e.Interno = 1 ORDER BY e.Estado;
END //

CREATE PROCEDURE verIncidencias(Tipo VARCHAR(1))
BEGIN
    SELECT i.Estado, i.Descricao FROM Incidencias i WHERE i.Tipo = Tipo ORDER BY i.Descricao;
END //

-- One series is the default: saving another as the default takes the mark from the rest.
CREATE PROCEDURE Inserir_Serie(Serie VARCHAR(10), Descricao VARCHAR(100), Por_Defeito BOOLEAN)
BEGIN
    INSERT INTO Series (Serie, Descricao, Por_Defeito) VALUES (Serie, Descricao, IFNULL(Por_Defeito, 0));
    IF Por_Defeito THEN
        UPDATE Series s SET s.Por_Defeito = 0 WHERE s.Serie <> Serie;
    END IF;
END //

CREATE PROCEDURE Alterar_Serie(Serie VARCHAR(10), Descricao VARCHAR(100), Por_Defeito BOOLEAN)
BEGIN
    UPDATE Series s SET s.Descricao = Descricao, s.Por_Defeito = IFNULL(Por_Defeito, 0) WHERE s.Serie = Serie;
    IF Por_Defeito AND ROW_COUNT() > 0 THEN
        UPDATE Series s SET s.Por_Defeito = 0 WHERE s.Serie <> Serie;
    END IF;
END //

CREATE PROCEDURE Eliminar_Serie(Serie VARCHAR(10))
BEGIN
    DELETE FROM Series WHERE Series.Serie = Serie;
END //

CREATE PROCEDURE ver_Series()
BEGIN
    SELECT s.Serie, s.Descricao, s.Por_Defeito FROM Series s ORDER BY s.Serie;
END //

CREATE PROCEDURE ver_Serie(Serie VARCHAR(10))
BEGIN
    SELECT s.Serie, s.Descricao, s.Por_Defeito FROM Series s WHERE s.Serie = Serie;
END //

DELIMITER ;
