-- Customers (users) and sign-ups: the customer's own fields, its lists (services, Quantum View
-- e-mails, third-party accounts, contacts, options, pickup days, permissions), log in and
-- passwords, terms and alerts with their acceptances, survey answers, price tables, quotes,
-- extended-area warnings, the address book and the sign-up requests that become customers.
-- Passwords are stored as the callers send them (a sign-up's is its hash). Lists built by the
-- callers arrive as XML (booleans as True/False); DiasRecolha as XmlSerializer writes it.

ALTER TABLE Utilizadores
    ADD COLUMN IF NOT EXISTS Password VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS Cargo VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS Email VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Contacto VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS Telefone VARCHAR(30) NULL,
    ADD COLUMN IF NOT EXISTS Morada VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS Codigo_Postal VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS Localidade VARCHAR(100) NULL,
    ADD COLUMN IF NOT EXISTS Desconto_Taxa_Combustivel DECIMAL(12,4) NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Desconto_Contra_Reembolso_Nacional DECIMAL(12,4) NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Desconto_Contra_Reembolso_Internacional DECIMAL(12,4) NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS NIF VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS UPS_Conta VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS UPS_User VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS UPS_Pass VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS SeguroNacionalData DATETIME NULL,
    ADD COLUMN IF NOT EXISTS SeguroInternacionalData DATETIME NULL,
    ADD COLUMN IF NOT EXISTS PagamentoPortes INT NULL,
    ADD COLUMN IF NOT EXISTS ContaTerceiros VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS EmailsValidacaoPackingList TEXT NULL,
    ADD COLUMN IF NOT EXISTS AgenciaEnvialia VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS CodigoClienteEnvialia VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS ExportacaoAutomatica BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Notas TEXT NULL,
    ADD COLUMN IF NOT EXISTS PagamentoDespesasAlfandegarias INT NULL,
    ADD COLUMN IF NOT EXISTS PagamentoDespesasAlfandegariasConta VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS Entidade CHAR(36) NULL,
    ADD COLUMN IF NOT EXISTS GoExpressConta VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS RedurConta VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS CTTExpressoConta VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS CTTExpressoCentro VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS ModeloEntradaCaixas VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS FaturacaoConsolidada BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS RotaRecolha VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS RotaEntrega VARCHAR(20) NULL,
    ADD COLUMN IF NOT EXISTS DataEntrega DATETIME NULL,
    ADD COLUMN IF NOT EXISTS AgendamentoRecolha BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS AgendamentoEntrega BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS HoraLimiteRecolha DATETIME NULL,
    ADD COLUMN IF NOT EXISTS EnvioDACsEmails TEXT NULL,
    ADD COLUMN IF NOT EXISTS EmailsNotificacaoCOD TEXT NULL,
    ADD COLUMN IF NOT EXISTS ContaSuspensa BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS MotivoSuspensao VARCHAR(255) NULL,
    ADD COLUMN IF NOT EXISTS EntregaRecolhaMorada INT NULL,
    ADD COLUMN IF NOT EXISTS Visitado BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS DataVisita DATETIME NULL,
    ADD COLUMN IF NOT EXISTS ComercialVisita VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS GravacaoAutomaticaMoradas BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS RecolhaFema BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS ConverterInterno BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS PagamentoAto BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS LogisticaModeloEmailValidacaoPackingList VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS LogisticaModeloExportacaoStock VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS LogisticaModeloCriacaoPedidoExpedicao VARCHAR(50) NULL,
    ADD COLUMN IF NOT EXISTS LogisticaMetodoCriacaoPedidoExpedicao INT NULL,
    ADD COLUMN IF NOT EXISTS LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS LogisticaCriarPedidoExpedicaoSemExpedicao BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS LogisticaCriarPedidoExpedicaoCodigoNomeCliente BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS LogisticaCriarPedidoExpedicaoEncomendaComCOD BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Cotacao BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS AtualizarDados BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS Particular BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS NotificacaoEmail BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS NotificacaoSMS BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS NotificacaoTelefone BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS DeFerias BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS FilialExterna BOOLEAN NOT NULL DEFAULT 0,
    ADD COLUMN IF NOT EXISTS AcessoNegadoCE BOOLEAN NOT NULL DEFAULT 0;

-- The customer's lists, each replaced whole when the customer is saved.
CREATE TABLE Utilizadores_Servicos (
    Username VARCHAR(20) NOT NULL,
    Servico VARCHAR(10) NOT NULL,
    PRIMARY KEY (Username, Servico)
);

CREATE TABLE Utilizadores_EmailsQW (
    Username VARCHAR(20) NOT NULL,
    Email VARCHAR(255) NOT NULL,
    Entregue BOOLEAN NOT NULL DEFAULT 0,
    Envio BOOLEAN NOT NULL DEFAULT 0,
    Erro BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE Utilizadores_ContasTerceiros (
    Username VARCHAR(20) NOT NULL,
    Conta VARCHAR(20) NOT NULL,
    CodigoPostal VARCHAR(20) NULL,
    Pais VARCHAR(3) NULL
);

CREATE TABLE Utilizadores_Contactos (
    Username VARCHAR(20) NOT NULL,
    Funcao VARCHAR(50) NULL,
    Nome VARCHAR(100) NULL,
    Email VARCHAR(255) NULL,
    Telefone VARCHAR(30) NULL,
    Ativo BOOLEAN NOT NULL DEFAULT 1
);

CREATE TABLE Utilizadores_Opcoes (
    Username VARCHAR(20) NOT NULL,
    Opcao VARCHAR(50) NOT NULL,
    Valor DECIMAL(12,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (Username, Opcao)
);

-- Weekdays, 1 to 7.
CREATE TABLE Utilizadores_DiasRecolha (
    Username VARCHAR(20) NOT NULL,
    Dia INT NOT NULL,
    PRIMARY KEY (Username, Dia)
);

-- The system's permissions, and those granted to each customer.
CREATE TABLE PermissoesSistema (
    Permissao INT NOT NULL PRIMARY KEY,
    Descricao VARCHAR(100) NULL
);

CREATE TABLE Utilizadores_Permissoes (
    Username VARCHAR(20) NOT NULL,
    Permissao INT NOT NULL,
    PRIMARY KEY (Username, Permissao)
);

-- Terms (Tipo T) and alerts (Tipo A) by version; the active ones are shown to each customer until
-- accepted.
CREATE TABLE TermosEAlertas (
    Versao VARCHAR(20) NOT NULL PRIMARY KEY,
    Tipo VARCHAR(1) NOT NULL,
    Texto TEXT NULL,
    Data DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Ativo BOOLEAN NOT NULL DEFAULT 1
);

CREATE TABLE Utilizadores_TermosEAlertas (
    Cliente VARCHAR(20) NOT NULL,
    Versao VARCHAR(20) NOT NULL,
    Data DATETIME NOT NULL,
    PRIMARY KEY (Cliente, Versao)
);

-- Survey answers.
CREATE TABLE Utilizadores_Respostas (
    Cliente VARCHAR(20) NOT NULL,
    Resposta TEXT NULL,
    Data DATETIME NOT NULL
);

-- Postcodes of the extended area and the warning a customer gets for them; with no Localidade,
-- for every locality of the postcode.
CREATE TABLE Utilizadores_AreasExtendidas (
    Pais VARCHAR(3) NOT NULL,
    Codigo_Postal VARCHAR(20) NOT NULL,
    Localidade VARCHAR(100) NULL,
    Extra VARCHAR(255) NOT NULL
);

-- Sign-up requests, until one becomes a customer.
CREATE TABLE Registo_Clientes (
    ID CHAR(36) NOT NULL PRIMARY KEY,
    Nome VARCHAR(100) NULL,
    Morada VARCHAR(255) NULL,
    CodigoPostal VARCHAR(20) NULL,
    Localidade VARCHAR(100) NULL,
    Pais VARCHAR(3) NULL,
    Telefone VARCHAR(30) NULL,
    email VARCHAR(255) NULL,
    Contacto VARCHAR(100) NULL,
    Data DATETIME NULL,
    NIF VARCHAR(20) NULL,
    Particular BOOLEAN NOT NULL DEFAULT 0
);

-- A customer's address book (dalEnderecos).
CREATE TABLE Enderecos (
    ID_Endereco CHAR(36) NOT NULL PRIMARY KEY,
    Cliente VARCHAR(20) NULL,
    Codigo VARCHAR(20) NULL,
    Nome VARCHAR(100) NULL,
    Contacto VARCHAR(100) NULL,
    Telefone VARCHAR(30) NULL,
    Morada1 VARCHAR(100) NULL,
    Morada2 VARCHAR(100) NULL,
    CodigoPostal VARCHAR(20) NULL,
    Cidade VARCHAR(100) NULL,
    Pais VARCHAR(3) NULL,
    Email VARCHAR(255) NULL,
    USA_Estado VARCHAR(10) NULL
);

-- A customer's fields as ver_Utilizadores, ver_Utilizador and ver_Utilizador_Completo give them.
CREATE VIEW vUtilizadores_Ficha AS
SELECT u.Username, u.Nome, u.Cargo, u.Email, u.Contacto, u.Telefone, u.Morada, u.Codigo_Postal, u.Localidade, u.Pais,
    u.Desconto_Taxa_Combustivel, u.Desconto_Contra_Reembolso_Nacional, u.Desconto_Contra_Reembolso_Internacional,
    u.Desconto_Seguro_Nacional, u.Desconto_Seguro_Internacional, u.NIF, u.Conta_Faturacao, u.UPS_Conta, u.UPS_User, u.UPS_Pass,
    u.SeguroNacionalData, u.SeguroInternacionalData, u.Filial, u.FilialExterna, u.EmailsValidacaoPackingList, u.AgenciaEnvialia,
    u.CodigoClienteEnvialia, u.ExportacaoAutomatica, u.ContaSuspensa, u.MotivoSuspensao, u.ContaTerceiros, u.PagamentoPortes,
    u.PagamentoDespesasAlfandegarias, u.PagamentoDespesasAlfandegariasConta, u.PagamentoAto, u.AtualizarDados,
    u.AgendamentoEntrega, u.AgendamentoRecolha, u.CTTExpressoCentro, u.CTTExpressoConta, u.GoExpressConta, u.RedurConta,
    u.FaturacaoConsolidada, u.RotaRecolha, u.RotaEntrega, u.DataEntrega, u.HoraLimiteRecolha, u.RecolhaFema,
    u.EntregaRecolhaMorada, u.GravacaoAutomaticaMoradas, u.ConverterInterno, u.Particular, u.NotificacaoEmail,
    u.NotificacaoSMS, u.NotificacaoTelefone, u.DeFerias, u.Cotacao, u.Notas, u.Visitado, u.DataVisita, u.ComercialVisita,
    u.Entidade, u.EnvioDACsEmails, u.EmailsNotificacaoCOD, u.ModeloEntradaCaixas, u.LogisticaModeloEmailValidacaoPackingList,
    u.LogisticaModeloExportacaoStock, u.LogisticaModeloCriacaoPedidoExpedicao, u.LogisticaMetodoCriacaoPedidoExpedicao,
    u.LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas, u.LogisticaCriarPedidoExpedicaoSemExpedicao,
    u.LogisticaCriarPedidoExpedicaoCodigoNomeCliente, u.LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente,
    u.LogisticaCriarPedidoExpedicaoEncomendaComCOD
FROM Utilizadores u;

DELIMITER //

-- Replaces the customer's lists with those given; NULL or an empty list leaves none.
CREATE PROCEDURE Utilizadores_GravarListas(pUsername VARCHAR(20), Servicos TEXT, EmailsQW TEXT, ContasTerceiros TEXT,
    Contactos TEXT, Opcoes TEXT, DiasRecolha TEXT, Permissoes TEXT)
BEGIN
    DECLARE i INT;
    DELETE FROM Utilizadores_Servicos WHERE Utilizadores_Servicos.Username = pUsername;
    DELETE FROM Utilizadores_EmailsQW WHERE Utilizadores_EmailsQW.Username = pUsername;
    DELETE FROM Utilizadores_ContasTerceiros WHERE Utilizadores_ContasTerceiros.Username = pUsername;
    DELETE FROM Utilizadores_Contactos WHERE Utilizadores_Contactos.Username = pUsername;
    DELETE FROM Utilizadores_Opcoes WHERE Utilizadores_Opcoes.Username = pUsername;
    DELETE FROM Utilizadores_DiasRecolha WHERE Utilizadores_DiasRecolha.Username = pUsername;
    DELETE FROM Utilizadores_Permissoes WHERE Utilizadores_Permissoes.Username = pUsername;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(Servicos, 'count(/Servicos/Servico)'), 0) DO
        INSERT INTO Utilizadores_Servicos (Username, Servico) VALUES (pUsername, ExtractValue(Servicos, '/Servicos/Servico[$i]'));
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(EmailsQW, 'count(/Emails/Email)'), 0) DO
        INSERT INTO Utilizadores_EmailsQW (Username, Email, Entregue, Envio, Erro)
        VALUES (pUsername, TextoXML(ExtractValue(EmailsQW, '/Emails/Email[$i]/Endereco')),
            LOWER(ExtractValue(EmailsQW, '/Emails/Email[$i]/Entregue')) = 'true',
            LOWER(ExtractValue(EmailsQW, '/Emails/Email[$i]/Envio')) = 'true',
            LOWER(ExtractValue(EmailsQW, '/Emails/Email[$i]/Erro')) = 'true');
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(ContasTerceiros, 'count(/CONTASTERCEIROS/CONTATERCEIROS)'), 0) DO
        INSERT INTO Utilizadores_ContasTerceiros (Username, Conta, CodigoPostal, Pais)
        VALUES (pUsername, ExtractValue(ContasTerceiros, '/CONTASTERCEIROS/CONTATERCEIROS[$i]/CONTA'),
            NULLIF(ExtractValue(ContasTerceiros, '/CONTASTERCEIROS/CONTATERCEIROS[$i]/CODIGOPOSTAL'), ''),
            NULLIF(ExtractValue(ContasTerceiros, '/CONTASTERCEIROS/CONTATERCEIROS[$i]/PAIS'), ''));
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(Contactos, 'count(/CONTACTOS/CONTACTO)'), 0) DO
        INSERT INTO Utilizadores_Contactos (Username, Funcao, Nome, Email, Telefone, Ativo)
        VALUES (pUsername, TextoXML(NULLIF(ExtractValue(Contactos, '/CONTACTOS/CONTACTO[$i]/FUNCAO'), '')),
            TextoXML(NULLIF(ExtractValue(Contactos, '/CONTACTOS/CONTACTO[$i]/NOME'), '')),
            TextoXML(NULLIF(ExtractValue(Contactos, '/CONTACTOS/CONTACTO[$i]/EMAIL'), '')),
            NULLIF(ExtractValue(Contactos, '/CONTACTOS/CONTACTO[$i]/TELEFONE'), ''),
            LOWER(ExtractValue(Contactos, '/CONTACTOS/CONTACTO[$i]/ATIVO')) = 'true');
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(Opcoes, 'count(/OPCOES/OPCAO)'), 0) DO
        INSERT INTO Utilizadores_Opcoes (Username, Opcao, Valor)
        VALUES (pUsername, ExtractValue(Opcoes, '/OPCOES/OPCAO[$i]/OP'), CAST(ExtractValue(Opcoes, '/OPCOES/OPCAO[$i]/VALOR') AS DECIMAL(12,4)));
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(DiasRecolha, 'count(/ArrayOfUtilizadorDiaRecolha/UtilizadorDiaRecolha)'), 0) DO
        INSERT IGNORE INTO Utilizadores_DiasRecolha (Username, Dia)
        VALUES (pUsername, ExtractValue(DiasRecolha, '/ArrayOfUtilizadorDiaRecolha/UtilizadorDiaRecolha[$i]/Dia'));
        SET i = i + 1;
    END WHILE;
    SET i = 1;
    WHILE i <= IFNULL(ExtractValue(Permissoes, 'count(/Permissoes/Permissao)'), 0) DO
        INSERT IGNORE INTO Utilizadores_Permissoes (Username, Permissao) VALUES (pUsername, ExtractValue(Permissoes, '/Permissoes/Permissao[$i]'));
        SET i = i + 1;
    END WHILE;
END //

CREATE PROCEDURE Utilizadores_Log(Operador VARCHAR(50), Descricao TEXT)
BEGIN
    IF IFNULL(Operador, '') <> '' THEN
        INSERT INTO OperadorLogs (Operador, Data, Descricao) VALUES (Operador, NOW(), Descricao);
    END IF;
END //

CREATE PROCEDURE Inserir_Utilizadores(Username VARCHAR(20), Password VARCHAR(100), Nome VARCHAR(100), Cargo VARCHAR(50),
    Email VARCHAR(255), Contacto VARCHAR(100), Telefone VARCHAR(30), Morada VARCHAR(255), Codigo_Postal VARCHAR(20),
    Localidade VARCHAR(100), Pais VARCHAR(3), Desconto_Taxa_Combustivel DECIMAL(12,4), Desconto_Contra_Reembolso_Nacional DECIMAL(12,4),
    Desconto_Contra_Reembolso_Internacional DECIMAL(12,4), Desconto_Seguro_Nacional DECIMAL(12,4), Desconto_Seguro_Internacional DECIMAL(12,4),
    NIF VARCHAR(20), Conta_Faturacao VARCHAR(20), UPS_Conta VARCHAR(50), UPS_User VARCHAR(50), UPS_Pass VARCHAR(50),
    SeguroNacionalData DATETIME, SeguroInternacionalData DATETIME, PagamentoPortes INT, ContaTerceiros VARCHAR(20),
    Servicos TEXT, EmailsQW TEXT, ContasTerceiros TEXT, Filial VARCHAR(10), EmailsValidacaoPackingList TEXT,
    AgenciaEnvialia VARCHAR(20), ExportacaoAutomatica BOOLEAN, Notas TEXT, Contactos TEXT, PagamentoDespesasAlfandegarias INT,
    PagamentoDespesasAlfandegariasConta VARCHAR(20), Opcoes TEXT, Entidade CHAR(36), GoExpressConta VARCHAR(50),
    RedurConta VARCHAR(50), CTTExpressoConta VARCHAR(50), ModeloEntradaCaixas VARCHAR(50), CTTExpressoCentro VARCHAR(50),
    FaturacaoConsolidada BOOLEAN, RotaRecolha VARCHAR(20), RotaEntrega VARCHAR(20), DataEntrega DATETIME,
    AgendamentoRecolha BOOLEAN, DiasRecolha TEXT, EnvioDACsEmails TEXT, DeFerias BOOLEAN)
BEGIN
    INSERT INTO Utilizadores (Username, Password, Nome, Cargo, Email, Contacto, Telefone, Morada, Codigo_Postal, Localidade, Pais,
        Desconto_Taxa_Combustivel, Desconto_Contra_Reembolso_Nacional, Desconto_Contra_Reembolso_Internacional,
        Desconto_Seguro_Nacional, Desconto_Seguro_Internacional, NIF, Conta_Faturacao, UPS_Conta, UPS_User, UPS_Pass,
        SeguroNacionalData, SeguroInternacionalData, PagamentoPortes, ContaTerceiros, Filial, EmailsValidacaoPackingList,
        AgenciaEnvialia, ExportacaoAutomatica, Notas, PagamentoDespesasAlfandegarias, PagamentoDespesasAlfandegariasConta,
        Entidade, GoExpressConta, RedurConta, CTTExpressoConta, ModeloEntradaCaixas, CTTExpressoCentro, FaturacaoConsolidada,
        RotaRecolha, RotaEntrega, DataEntrega, AgendamentoRecolha, EnvioDACsEmails, DeFerias)
    VALUES (Username, Password, Nome, Cargo, Email, Contacto, Telefone, Morada, Codigo_Postal, Localidade, Pais,
        IFNULL(Desconto_Taxa_Combustivel, 0), IFNULL(Desconto_Contra_Reembolso_Nacional, 0), IFNULL(Desconto_Contra_Reembolso_Internacional, 0),
        IFNULL(Desconto_Seguro_Nacional, 0), IFNULL(Desconto_Seguro_Internacional, 0), NIF, Conta_Faturacao, UPS_Conta, UPS_User, UPS_Pass,
        SeguroNacionalData, SeguroInternacionalData, PagamentoPortes, ContaTerceiros, Filial, EmailsValidacaoPackingList,
        AgenciaEnvialia, IFNULL(ExportacaoAutomatica, 0), Notas, PagamentoDespesasAlfandegarias, PagamentoDespesasAlfandegariasConta,
        Entidade, GoExpressConta, RedurConta, CTTExpressoConta, ModeloEntradaCaixas, CTTExpressoCentro, IFNULL(FaturacaoConsolidada, 0),
        RotaRecolha, RotaEntrega, DataEntrega, IFNULL(AgendamentoRecolha, 0), EnvioDACsEmails, IFNULL(DeFerias, 0));
    CALL Utilizadores_GravarListas(Username, Servicos, EmailsQW, ContasTerceiros, Contactos, Opcoes, DiasRecolha, NULL);
END //

CREATE PROCEDURE Alterar_utilizador(Username VARCHAR(20), Nome VARCHAR(100), Cargo VARCHAR(50), Email VARCHAR(255),
    Contacto VARCHAR(100), Telefone VARCHAR(30), Morada VARCHAR(255), Codigo_Postal VARCHAR(20), Localidade VARCHAR(100),
    Pais VARCHAR(3), Desconto_Taxa_Combustivel DECIMAL(12,4), Desconto_Contra_Reembolso_Nacional DECIMAL(12,4),
    Desconto_Contra_Reembolso_Internacional DECIMAL(12,4), Desconto_Seguro_Nacional DECIMAL(12,4), Desconto_Seguro_Internacional DECIMAL(12,4),
    NIF VARCHAR(20), Conta_Faturacao VARCHAR(20), UPS_Conta VARCHAR(50), UPS_User VARCHAR(50), UPS_Pass VARCHAR(50),
    SeguroNacionalData DATETIME, SeguroInternacionalData DATETIME, Servicos TEXT, EmailsQW TEXT, PagamentoPortes INT,
    ContaTerceiros VARCHAR(20), ContasTerceiros TEXT, ContaSuspensa BOOLEAN, MotivoSuspensao VARCHAR(255), EntregaRecolhaMorada INT,
    Filial VARCHAR(10), EmailsValidacaoPackingList TEXT, AgenciaEnvialia VARCHAR(20), ExportacaoAutomatica BOOLEAN, Notas TEXT,
    Contactos TEXT, Visitado BOOLEAN, DataVisita DATETIME, ComercialVisita VARCHAR(50), PagamentoDespesasAlfandegarias INT,
    PagamentoDespesasAlfandegariasConta VARCHAR(20), Opcoes TEXT, Operador VARCHAR(50), GravacaoAutomaticaMoradas BOOLEAN,
    CodigoClienteEnvialia VARCHAR(20), AgendamentoEntrega BOOLEAN, RecolhaFema BOOLEAN, GoExpressConta VARCHAR(50),
    RedurConta VARCHAR(50), CTTExpressoConta VARCHAR(50), ModeloEntradaCaixas VARCHAR(50), CTTExpressoCentro VARCHAR(50),
    FaturacaoConsolidada BOOLEAN, RotaRecolha VARCHAR(20), RotaEntrega VARCHAR(20), DataEntrega DATETIME, AgendamentoRecolha BOOLEAN,
    DiasRecolha TEXT, EnvioDACsEmails TEXT, ConverterInterno BOOLEAN, HoraLimiteRecolha DATETIME, PagamentoAto BOOLEAN,
    DeFerias BOOLEAN, LogisticaModeloEmailValidacaoPackingList VARCHAR(50), LogisticaModeloExportacaoStock VARCHAR(50),
    LogisticaModeloCriacaoPedidoExpedicao VARCHAR(50), LogisticaMetodoCriacaoPedidoExpedicao INT,
    LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas BOOLEAN, LogisticaCriarPedidoExpedicaoSemExpedicao BOOLEAN,
    LogisticaCriarPedidoExpedicaoCodigoNomeCliente BOOLEAN, LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente BOOLEAN,
    LogisticaCriarPedidoExpedicaoEncomendaComCOD BOOLEAN, EmailsNotificacaoCOD TEXT, Cotacao BOOLEAN, Permissoes TEXT)
BEGIN
    UPDATE Utilizadores u SET u.Nome = Nome, u.Cargo = Cargo, u.Email = Email, u.Contacto = Contacto, u.Telefone = Telefone,
        u.Morada = Morada, u.Codigo_Postal = Codigo_Postal, u.Localidade = Localidade, u.Pais = Pais,
        u.Desconto_Taxa_Combustivel = IFNULL(Desconto_Taxa_Combustivel, 0),
        u.Desconto_Contra_Reembolso_Nacional = IFNULL(Desconto_Contra_Reembolso_Nacional, 0),
        u.Desconto_Contra_Reembolso_Internacional = IFNULL(Desconto_Contra_Reembolso_Internacional, 0),
        u.Desconto_Seguro_Nacional = IFNULL(Desconto_Seguro_Nacional, 0), u.Desconto_Seguro_Internacional = IFNULL(Desconto_Seguro_Internacional, 0),
        u.NIF = NIF, u.Conta_Faturacao = Conta_Faturacao, u.UPS_Conta = UPS_Conta, u.UPS_User = UPS_User, u.UPS_Pass = UPS_Pass,
        u.SeguroNacionalData = SeguroNacionalData, u.SeguroInternacionalData = SeguroInternacionalData,
        u.PagamentoPortes = PagamentoPortes, u.ContaTerceiros = ContaTerceiros, u.ContaSuspensa = IFNULL(ContaSuspensa, 0),
        u.MotivoSuspensao = MotivoSuspensao, u.EntregaRecolhaMorada = EntregaRecolhaMorada, u.Filial = Filial,
        u.EmailsValidacaoPackingList = EmailsValidacaoPackingList, u.AgenciaEnvialia = AgenciaEnvialia,
        u.ExportacaoAutomatica = IFNULL(ExportacaoAutomatica, 0), u.Notas = Notas, u.Visitado = IFNULL(Visitado, 0),
        u.DataVisita = DataVisita, u.ComercialVisita = ComercialVisita, u.PagamentoDespesasAlfandegarias = PagamentoDespesasAlfandegarias,
        u.PagamentoDespesasAlfandegariasConta = PagamentoDespesasAlfandegariasConta,
        u.GravacaoAutomaticaMoradas = IFNULL(GravacaoAutomaticaMoradas, 0), u.CodigoClienteEnvialia = CodigoClienteEnvialia,
        u.AgendamentoEntrega = IFNULL(AgendamentoEntrega, 0), u.RecolhaFema = IFNULL(RecolhaFema, 0), u.GoExpressConta = GoExpressConta,
        u.RedurConta = RedurConta, u.CTTExpressoConta = CTTExpressoConta, u.ModeloEntradaCaixas = ModeloEntradaCaixas,
        u.CTTExpressoCentro = CTTExpressoCentro, u.FaturacaoConsolidada = IFNULL(FaturacaoConsolidada, 0), u.RotaRecolha = RotaRecolha,
        u.RotaEntrega = RotaEntrega, u.DataEntrega = DataEntrega, u.AgendamentoRecolha = IFNULL(AgendamentoRecolha, 0),
        u.EnvioDACsEmails = EnvioDACsEmails, u.ConverterInterno = IFNULL(ConverterInterno, 0), u.HoraLimiteRecolha = HoraLimiteRecolha,
        u.PagamentoAto = IFNULL(PagamentoAto, 0), u.DeFerias = IFNULL(DeFerias, 0),
        u.LogisticaModeloEmailValidacaoPackingList = LogisticaModeloEmailValidacaoPackingList,
        u.LogisticaModeloExportacaoStock = LogisticaModeloExportacaoStock,
        u.LogisticaModeloCriacaoPedidoExpedicao = LogisticaModeloCriacaoPedidoExpedicao,
        u.LogisticaMetodoCriacaoPedidoExpedicao = LogisticaMetodoCriacaoPedidoExpedicao,
        u.LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas = IFNULL(LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas, 0),
        u.LogisticaCriarPedidoExpedicaoSemExpedicao = IFNULL(LogisticaCriarPedidoExpedicaoSemExpedicao, 0),
        u.LogisticaCriarPedidoExpedicaoCodigoNomeCliente = IFNULL(LogisticaCriarPedidoExpedicaoCodigoNomeCliente, 0),
        u.LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente = IFNULL(LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente, 0),
        u.LogisticaCriarPedidoExpedicaoEncomendaComCOD = IFNULL(LogisticaCriarPedidoExpedicaoEncomendaComCOD, 0),
        u.EmailsNotificacaoCOD = EmailsNotificacaoCOD, u.Cotacao = IFNULL(Cotacao, 0)
    WHERE u.Username = Username;
    CALL Utilizadores_GravarListas(Username, Servicos, EmailsQW, ContasTerceiros, Contactos, Opcoes, DiasRecolha, Permissoes);
    CALL Utilizadores_Log(Operador, CONCAT('Alterou o cliente ', Username));
END //

CREATE PROCEDURE Eliminar_Utilizador(Username VARCHAR(20))
BEGIN
    CALL Utilizadores_GravarListas(Username, NULL, NULL, NULL, NULL, NULL, NULL, NULL);
    DELETE FROM Utilizadores WHERE Utilizadores.Username = Username;
END //

CREATE PROCEDURE getTotalUtilizadores()
BEGIN
    SELECT CAST(COUNT(*) AS INT) AS Total FROM Utilizadores u;
END //

CREATE PROCEDURE ver_Utilizadores()
BEGIN
    SELECT f.* FROM vUtilizadores_Ficha f ORDER BY f.Nome, f.Username;
END //

-- The customer, its third-party accounts and its pickup days.
CREATE PROCEDURE ver_Utilizador(Username VARCHAR(20))
BEGIN
    SELECT f.* FROM vUtilizadores_Ficha f WHERE f.Username = Username;
    SELECT c.Conta, c.CodigoPostal, c.Pais FROM Utilizadores_ContasTerceiros c WHERE c.Username = Username ORDER BY c.Conta;
    SELECT d.Dia FROM Utilizadores_DiasRecolha d WHERE d.Username = Username ORDER BY d.Dia;
END //

CREATE PROCEDURE ver_Utilizador_Completo(Username VARCHAR(20))
BEGIN
    SELECT f.* FROM vUtilizadores_Ficha f WHERE f.Username = Username;
    SELECT s.Servico FROM Utilizadores_Servicos s WHERE s.Username = Username ORDER BY s.Servico;
    SELECT e.Email, e.Entregue, e.Envio, e.Erro FROM Utilizadores_EmailsQW e WHERE e.Username = Username ORDER BY e.Email;
    SELECT c.Conta, c.CodigoPostal, c.Pais, p.Nome AS PaisNome FROM Utilizadores_ContasTerceiros c LEFT JOIN Paises p ON p.Pais = c.Pais
    WHERE c.Username = Username ORDER BY c.Conta;
    SELECT c.Funcao, c.Nome, c.Email, c.Telefone, c.Ativo FROM Utilizadores_Contactos c WHERE c.Username = Username ORDER BY c.Nome;
    SELECT o.Opcao, o.Valor FROM Utilizadores_Opcoes o WHERE o.Username = Username ORDER BY o.Opcao;
    SELECT d.Dia FROM Utilizadores_DiasRecolha d WHERE d.Username = Username ORDER BY d.Dia;
    SELECT t.Versao, t.Data FROM Utilizadores_TermosEAlertas t WHERE t.Cliente = Username ORDER BY t.Data, t.Versao;
    SELECT p.Permissao, s.Descricao FROM Utilizadores_Permissoes p LEFT JOIN PermissoesSistema s ON s.Permissao = p.Permissao
    WHERE p.Username = Username ORDER BY p.Permissao;
END //

CREATE PROCEDURE ver_Utilizador_Faturacao(Conta_Faturacao VARCHAR(20))
BEGIN
    SELECT u.Username, u.Nome FROM Utilizadores u WHERE u.Conta_Faturacao = Conta_Faturacao ORDER BY u.Username LIMIT 1;
END //

CREATE PROCEDURE getUtilizadoresSimplesCargo(Cargo VARCHAR(50), Filial VARCHAR(10))
BEGIN
    SELECT u.Username AS Codigo, u.Nome FROM Utilizadores u
    WHERE u.Cargo = Cargo AND (Filial IS NULL OR u.Filial = Filial) ORDER BY u.Nome;
END //

CREATE PROCEDURE getUsernameByFilial(Filial VARCHAR(10))
BEGIN
    SELECT u.Username FROM Utilizadores u WHERE u.Filial = Filial ORDER BY u.Username;
END //

CREATE PROCEDURE getFaturacaoConsolidadeUsers()
BEGIN
    SELECT u.Username FROM Utilizadores u WHERE u.FaturacaoConsolidada = 1 ORDER BY u.Username;
END //

CREATE PROCEDURE pesquisaClientesPorNome(Nome VARCHAR(100))
BEGIN
    SELECT u.Username, u.Nome FROM Utilizadores u WHERE u.Nome LIKE CONCAT('%', IFNULL(Nome, ''), '%') ORDER BY u.Nome;
END //

CREATE PROCEDURE getListaClientesSimples()
BEGIN
    SELECT u.Username AS UserName, u.Nome FROM Utilizadores u ORDER BY u.Nome;
END //

CREATE PROCEDURE getPermissoesSistema()
BEGIN
    SELECT p.Permissao, p.Descricao FROM PermissoesSistema p ORDER BY p.Permissao;
END //

-- Signs in: the customer whose name and password match, its third-party accounts with the
-- country's name, and its roles. The three sets always come, empty when nothing matches.
CREATE PROCEDURE Login2(UserName VARCHAR(20), Password VARCHAR(100), Aplicacao VARCHAR(50), Versao VARCHAR(20))
BEGIN
    DECLARE vUser VARCHAR(20) DEFAULT (SELECT u.Username FROM Utilizadores u WHERE u.Username = UserName AND u.Password = Password);
    SELECT u.Username AS UserName, u.Nome, u.Cargo, u.Email, u.Contacto, u.Telefone, u.Morada, u.Codigo_Postal, u.Localidade, u.Pais,
        u.ContaTerceiros, u.PagamentoPortes, u.PagamentoDespesasAlfandegarias, u.PagamentoDespesasAlfandegariasConta, u.Filial,
        u.AgendamentoEntrega, u.CTTExpressoCentro, u.RotaRecolha, u.RotaEntrega, u.DataEntrega, u.HoraLimiteRecolha, u.RecolhaFema,
        u.AgendamentoRecolha, u.PagamentoAto, u.FilialExterna, u.AtualizarDados, u.Particular, u.NotificacaoEmail, u.NotificacaoSMS,
        u.NotificacaoTelefone, u.DeFerias, u.Cotacao
    FROM Utilizadores u WHERE u.Username = vUser;
    SELECT c.Conta, c.CodigoPostal, c.Pais, p.Nome FROM Utilizadores_ContasTerceiros c LEFT JOIN Paises p ON p.Pais = c.Pais
    WHERE c.Username = vUser ORDER BY c.Conta;
    SELECT u.Cargo FROM Utilizadores u WHERE u.Username = vUser AND u.Cargo IS NOT NULL;
END //

CREATE PROCEDURE verSeAcessoNegadoCE(Username VARCHAR(20))
BEGIN
    SELECT u.AcessoNegadoCE FROM Utilizadores u WHERE u.Username = Username;
END //

-- Changes the password only when the old one matches: one row changed, or none.
CREATE PROCEDURE Alterar_utilizador_password(Username VARCHAR(20), password VARCHAR(100), oldpassword VARCHAR(100))
BEGIN
    UPDATE Utilizadores u SET u.Password = password WHERE u.Username = Username AND u.Password <=> oldpassword;
END //

CREATE PROCEDURE Reset_utilizador_password(Username VARCHAR(20), password VARCHAR(100))
BEGIN
    UPDATE Utilizadores u SET u.Password = password WHERE u.Username = Username;
END //

-- The customer confirms its own data, which then needs no update.
CREATE PROCEDURE AtualizarFichaCliente(Username VARCHAR(20), Nome VARCHAR(100), Contacto VARCHAR(100), Telefone VARCHAR(30),
    Morada VARCHAR(255), Pais VARCHAR(3), Codigo_Postal VARCHAR(20), Localidade VARCHAR(100), Email VARCHAR(255),
    Particular BOOLEAN, NotificacaoSMS BOOLEAN, NotificacaoEmail BOOLEAN, NotificacaoTelefone BOOLEAN)
BEGIN
    UPDATE Utilizadores u SET u.Nome = Nome, u.Contacto = Contacto, u.Telefone = Telefone, u.Morada = Morada, u.Pais = Pais,
        u.Codigo_Postal = Codigo_Postal, u.Localidade = Localidade, u.Email = Email, u.Particular = IFNULL(Particular, 0),
        u.NotificacaoSMS = IFNULL(NotificacaoSMS, 0), u.NotificacaoEmail = IFNULL(NotificacaoEmail, 0),
        u.NotificacaoTelefone = IFNULL(NotificacaoTelefone, 0), u.AtualizarDados = 0
    WHERE u.Username = Username;
END //

CREATE PROCEDURE GravarUtilizadorNotas(Cliente VARCHAR(20), Notas TEXT, Operador VARCHAR(50))
BEGIN
    UPDATE Utilizadores u SET u.Notas = Notas WHERE u.Username = Cliente;
    CALL Utilizadores_Log(Operador, CONCAT('Alterou as notas do cliente ', Cliente));
END //

CREATE PROCEDURE AlterarUtilizadorHoraLimiteRecolha(Utilizador VARCHAR(20), HoraLimiteRecolha DATETIME, Operador VARCHAR(50))
BEGIN
    UPDATE Utilizadores u SET u.HoraLimiteRecolha = HoraLimiteRecolha WHERE u.Username = Utilizador;
    CALL Utilizadores_Log(Operador, CONCAT('Alterou a hora limite de recolha do cliente ', Utilizador));
END //

-- Copies the origin customer's address book to the destination, each address with a new ID.
CREATE PROCEDURE Copiar_Agenda_Contactos(Cliente_Origem VARCHAR(20), Cliente_Destino VARCHAR(20))
BEGIN
    INSERT INTO Enderecos (ID_Endereco, Cliente, Codigo, Nome, Contacto, Telefone, Morada1, Morada2, CodigoPostal, Cidade, Pais, Email, USA_Estado)
    SELECT UUID(), Cliente_Destino, e.Codigo, e.Nome, e.Contacto, e.Telefone, e.Morada1, e.Morada2, e.CodigoPostal, e.Cidade, e.Pais, e.Email, e.USA_Estado
    FROM Enderecos e WHERE e.Cliente = Cliente_Origem;
END //

-- Terms and alerts: the active versions the customer has not accepted yet.
CREATE PROCEDURE getClienteTermosCondicoesAtivos(Cliente VARCHAR(20))
BEGIN
    SELECT t.Versao, t.Texto, t.Data FROM TermosEAlertas t
    WHERE t.Tipo = 'T' AND t.Ativo = 1
        AND NOT EXISTS (SELECT 1 FROM Utilizadores_TermosEAlertas a WHERE a.Cliente = Cliente AND a.Versao = t.Versao)
    ORDER BY t.Data DESC LIMIT 1;
END //

CREATE PROCEDURE RegistarTermosCondicoesClienteAtuais(Cliente VARCHAR(20))
BEGIN
    INSERT IGNORE INTO Utilizadores_TermosEAlertas (Cliente, Versao, Data)
    SELECT Cliente, t.Versao, NOW() FROM TermosEAlertas t WHERE t.Tipo = 'T' AND t.Ativo = 1;
END //

CREATE PROCEDURE getClienteAlertaAtivo(Cliente VARCHAR(20))
BEGIN
    SELECT t.Texto AS Mensagem, t.Data FROM TermosEAlertas t
    WHERE t.Tipo = 'A' AND t.Ativo = 1
        AND NOT EXISTS (SELECT 1 FROM Utilizadores_TermosEAlertas a WHERE a.Cliente = Cliente AND a.Versao = t.Versao)
    ORDER BY t.Data DESC LIMIT 1;
END //

CREATE PROCEDURE RegistarAlertaAtualCliente(Cliente VARCHAR(20))
BEGIN
    INSERT IGNORE INTO Utilizadores_TermosEAlertas (Cliente, Versao, Data)
    SELECT Cliente, t.Versao, NOW() FROM TermosEAlertas t WHERE t.Tipo = 'A' AND t.Ativo = 1;
END //

CREATE PROCEDURE getClienteTermosEAlertasAtivos(Cliente VARCHAR(20))
BEGIN
    SELECT t.Versao, t.Tipo, t.Texto FROM TermosEAlertas t
    WHERE t.Ativo = 1 AND NOT EXISTS (SELECT 1 FROM Utilizadores_TermosEAlertas a WHERE a.Cliente = Cliente AND a.Versao = t.Versao)
    ORDER BY t.Data, t.Versao;
END //

CREATE PROCEDURE RegistarAceitacaoTermoEAlerta(Cliente VARCHAR(20), Versao VARCHAR(20))
BEGIN
    INSERT IGNORE INTO Utilizadores_TermosEAlertas (Cliente, Versao, Data) VALUES (Cliente, Versao, NOW());
END //

CREATE PROCEDURE RegistarResposta(Cliente VARCHAR(20), Resposta TEXT)
BEGIN
    INSERT INTO Utilizadores_Respostas (Cliente, Resposta, Data) VALUES (Cliente, Resposta, NOW());
END //

CREATE PROCEDURE GetSeClienteResposta(Username VARCHAR(20))
BEGIN
    SELECT r.Cliente, r.Resposta, r.Data FROM Utilizadores_Respostas r WHERE r.Cliente = Username ORDER BY r.Data;
END //

-- History: the customer's waybills and pickups from Inicio to Fim.
CREATE PROCEDURE Ver_CP_Historico_Cliente(Inicio DATETIME, Fim DATETIME, Cliente VARCHAR(20))
BEGIN
    SELECT c.Carta_Porte, c.Serie, c.Data, c.Servico, c.NomeDestinatario, c.Estado, c.Total
    FROM Cartas_Porte c WHERE c.Cliente = Cliente AND c.Data BETWEEN Inicio AND Fim ORDER BY c.Data, c.Carta_Porte;
END //

CREATE PROCEDURE getClienteRecolhasHistorico(Inicio DATETIME, Fim DATETIME, Cliente VARCHAR(20))
BEGIN
    SELECT r.ID, r.Recolha, r.Data, r.Estado, r.ServicoMarcado, r.NCaixasMarcadas
    FROM Recolhas r WHERE r.Cliente = Cliente AND r.Data BETWEEN Inicio AND Fim ORDER BY r.Data;
END //

-- The customer's own price tables (the rows under its code): weights by zone and package, the
-- additional costs and the extra volume types.
CREATE PROCEDURE getUtilizadorTabelas(Codigo VARCHAR(20))
BEGIN
    SELECT s.Servico, s.Nome AS ServicoNome, z.Tipo, tz.Descricao AS TipoNome, z.Zona, zn.Descricao AS ZonaNome, z.ServicoZona,
        sp.Pacotes AS Pacote, tp.Descricao AS PacoteNome, sp.ServicoPacote, IFNULL(k.Preco_E, 0) AS PrecoAdicional,
        IFNULL(k.ValorMinimoVolume, 0) AS ValorMinimoVolume, zp.Peso, zp.Preco_E AS Valor
    FROM Zonas_Precos zp
    JOIN Servicos s ON s.Servico = zp.Servico
    JOIN Servicos_Zonas z ON z.Servico = zp.Servico AND z.Zona = zp.Zona
    JOIN Servico_Pacotes sp ON sp.Servico = zp.Servico AND sp.Pacotes = zp.Pacote
    LEFT JOIN Tipos_Zona tz ON tz.Tipo = z.Tipo
    LEFT JOIN Zonas zn ON zn.Zona = z.Zona
    LEFT JOIN Tipos_Pacote tp ON tp.Pacote = sp.Pacotes
    LEFT JOIN Zona_Preco_KG k ON k.Servico = zp.Servico AND k.Zona = zp.Zona AND k.Pacote = zp.Pacote AND k.Cliente = zp.Cliente
    WHERE zp.Cliente = Codigo
    ORDER BY s.Servico, z.Tipo, z.Zona, sp.Pacotes, zp.Peso;
    SELECT c.Servico, c.CustoAdicional, c.Valor FROM Clientes_CustosAdicionais c WHERE c.Cliente = Codigo ORDER BY c.Servico, c.CustoAdicional;
    SELECT e.Servico, e.TipoVolume, t.Descricao AS TipoVolumeNome, se.TipoVolumeBase, e.Valor
    FROM Clientes_TiposVolumesExtras e
    LEFT JOIN Servicos_TiposVolumesExtras se ON se.Servico = e.Servico AND se.TipoVolume = e.TipoVolume
    LEFT JOIN Tipos_Pacote t ON t.Pacote = e.TipoVolume
    WHERE e.Cliente = Codigo ORDER BY e.Servico, e.TipoVolume;
END //

-- Drops the customer's table of one service, so that the service's own applies.
CREATE PROCEDURE EliminarUtilizadorTabelas(Cliente VARCHAR(20), Servico VARCHAR(10), Operador VARCHAR(50))
BEGIN
    DELETE FROM Zonas_Precos WHERE Zonas_Precos.Cliente = Cliente AND Zonas_Precos.Servico = Servico;
    DELETE FROM Zona_Preco_KG WHERE Zona_Preco_KG.Cliente = Cliente AND Zona_Preco_KG.Servico = Servico;
    DELETE FROM Clientes_CustosAdicionais WHERE Clientes_CustosAdicionais.Cliente = Cliente AND Clientes_CustosAdicionais.Servico = Servico;
    DELETE FROM Clientes_TiposVolumesExtras WHERE Clientes_TiposVolumesExtras.Cliente = Cliente AND Clientes_TiposVolumesExtras.Servico = Servico;
    DELETE FROM Clientes_Volumetria WHERE Clientes_Volumetria.Cliente = Cliente AND Clientes_Volumetria.Servico = Servico;
    CALL Utilizadores_Log(Operador, CONCAT('Eliminou a tabela do servico ', Servico, ' do cliente ', Cliente));
END //

-- A quote (PedidoCotacao): each active service's price to the destination country for the weight,
-- then the additional costs and the extra volume types of those services, the customer's values
-- where set. A service priced per package type gets the lowest of those types' prices.
CREATE PROCEDURE PedirCotacaoDev(Pedido TEXT)
BEGIN
    DECLARE vCliente VARCHAR(20) DEFAULT NULLIF(ExtractValue(Pedido, '/PedidoCotacao/Cliente'), '');
    DECLARE vPais VARCHAR(3) DEFAULT ExtractValue(Pedido, '/PedidoCotacao/PaisDestino');
    DECLARE vPeso DECIMAL(10,3) DEFAULT CAST(NULLIF(ExtractValue(Pedido, '/PedidoCotacao/Peso'), '') AS DECIMAL(10,3));
    CREATE OR REPLACE TEMPORARY TABLE Utilizadores_Cotacao AS
    SELECT s.Servico, s.Nome, MIN(precoServico(vCliente, s.Servico, vPais, p.Pacote, vPeso, 'E')) AS Valor
    FROM Servicos s JOIN (SELECT DISTINCT zp.Servico, zp.Pacote FROM Zonas_Precos zp) p ON p.Servico = s.Servico WHERE s.Ativo = 1 GROUP BY s.Servico, s.Nome;
    DELETE FROM Utilizadores_Cotacao WHERE Valor IS NULL;
    SELECT q.Servico, q.Nome, q.Valor FROM Utilizadores_Cotacao q ORDER BY q.Valor, q.Servico;
    SELECT c.Servico, c.CustoAdicional, IFNULL(cc.Valor, c.Valor) AS Valor
    FROM Servicos_CustosAdicionais c JOIN Utilizadores_Cotacao q ON q.Servico = c.Servico
    LEFT JOIN Clientes_CustosAdicionais cc ON cc.Servico = c.Servico AND cc.CustoAdicional = c.CustoAdicional AND cc.Cliente = vCliente
    ORDER BY c.Servico, c.CustoAdicional;
    SELECT e.Servico, e.TipoVolume, IFNULL(ce.Valor, e.Valor) AS Valor
    FROM Servicos_TiposVolumesExtras e JOIN Utilizadores_Cotacao q ON q.Servico = e.Servico
    LEFT JOIN Clientes_TiposVolumesExtras ce ON ce.Servico = e.Servico AND ce.TipoVolume = e.TipoVolume AND ce.Cliente = vCliente
    ORDER BY e.Servico, e.TipoVolume;
    DROP TEMPORARY TABLE Utilizadores_Cotacao;
END //

CREATE PROCEDURE getCarregarAvisoExtendAreaUtilizador(Codigo_Postal VARCHAR(20), PaisOrigem VARCHAR(3), Localidade VARCHAR(100))
BEGIN
    SELECT a.Extra FROM Utilizadores_AreasExtendidas a
    WHERE a.Pais = PaisOrigem AND a.Codigo_Postal = Codigo_Postal AND (a.Localidade IS NULL OR a.Localidade = Localidade)
    ORDER BY a.Extra;
END //

-- Sign-up requests. ID is given as text, as clsRegisto_Clientes holds it.
CREATE PROCEDURE Inserir_Registo_Cliente(ID CHAR(36), Nome VARCHAR(100), Morada VARCHAR(255), CodigoPostal VARCHAR(20),
    Localidade VARCHAR(100), Pais VARCHAR(3), Telefone VARCHAR(30), email VARCHAR(255), Contacto VARCHAR(100), Data DATETIME, NIF VARCHAR(20))
BEGIN
    INSERT INTO Registo_Clientes (ID, Nome, Morada, CodigoPostal, Localidade, Pais, Telefone, email, Contacto, Data, NIF)
    VALUES (IFNULL(ID, UUID()), Nome, Morada, CodigoPostal, Localidade, Pais, Telefone, email, Contacto, IFNULL(Data, NOW()), NIF);
END //

-- Two callers: with Codigo_Primavera the request becomes the customer of that code (with the
-- given password and branch) and is dropped; without it, the request's fields change.
CREATE PROCEDURE Alterar_Registo_Cliente(ID CHAR(36), Nome VARCHAR(100), Morada VARCHAR(255), CodigoPostal VARCHAR(20),
    Localidade VARCHAR(100), Pais VARCHAR(3), Telefone VARCHAR(30), email VARCHAR(255), Contacto VARCHAR(100), Data DATETIME,
    NIF VARCHAR(20), Codigo_Primavera VARCHAR(20), Password VARCHAR(100), Filial VARCHAR(10))
BEGIN
    IF Codigo_Primavera IS NOT NULL THEN
        INSERT INTO Utilizadores (Username, Password, Nome, Morada, Codigo_Postal, Localidade, Pais, Telefone, Email, Contacto, NIF, Particular, Filial)
        SELECT Codigo_Primavera, Password, r.Nome, r.Morada, r.CodigoPostal, r.Localidade, r.Pais, r.Telefone, r.email, r.Contacto, r.NIF, r.Particular, Filial
        FROM Registo_Clientes r WHERE r.ID = ID;
        IF ROW_COUNT() = 0 THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Pedido de registo inexistente';
        END IF;
        DELETE FROM Registo_Clientes WHERE Registo_Clientes.ID = ID;
    ELSE
        UPDATE Registo_Clientes r SET r.Nome = Nome, r.Morada = Morada, r.CodigoPostal = CodigoPostal, r.Localidade = Localidade,
            r.Pais = Pais, r.Telefone = Telefone, r.email = email, r.Contacto = Contacto, r.Data = IFNULL(Data, r.Data), r.NIF = NIF
        WHERE r.ID = ID;
    END IF;
END //

CREATE PROCEDURE Eliminar_Registo_Cliente(ID CHAR(36))
BEGIN
    DELETE FROM Registo_Clientes WHERE Registo_Clientes.ID = ID;
END //

CREATE PROCEDURE ver_Registo_Clientes()
BEGIN
    SELECT CAST(r.ID AS VARCHAR(36)) AS ID, r.Nome, r.Morada, r.CodigoPostal, r.Localidade, r.Pais, r.Telefone, r.email, r.Contacto,
        r.Data, r.NIF, r.Particular
    FROM Registo_Clientes r ORDER BY r.Data, r.Nome;
END //

CREATE PROCEDURE ver_Registo_Cliente(ID CHAR(36))
BEGIN
    SELECT CAST(r.ID AS VARCHAR(36)) AS ID, r.Nome, r.Morada, r.CodigoPostal, r.Localidade, r.Pais, r.Telefone, r.email, r.Contacto,
        r.Data, r.NIF, r.Particular
    FROM Registo_Clientes r WHERE r.ID = ID;
END //

DELIMITER ;
