-- Sample data: company 001, its normal folha F1 for March 2024, three employees and five
-- rubricas whose rules are compiled by hand into SIS_CODEXEC.
-- Runs after src/db/schema.sql and libs.sql; empties every table it fills (and the module options
-- and GEF parameters: their defaults apply), so it can be re-run.
TRUNCATE EMPRESA, EMPRESA_DESCRITOR, FILIAL, RGL_GRUPO_HORARIO, RGL_HORARIO, TIPOFOLHA, PARAMCALC, SITUACAO, TIPOFOLHA_SITUACAO,
  TIPOFOLHA_TIPOSALARIO, TIPOFOLHA_CODRECEB, TIPOFOLHA_TIPOPESSOA, TIPO_PESSOA,
  MATRICULA_EXTERNA, PESSOA_FUNC, PESSOA_FIS_FUNC, PESSOA_PESS, PESSOA_FISICA, MOVIMENTO,
  RUBRICA, TIPOFOLHA_RUBRICA, BASE, TABELA_FAIXA, SIS_CODEXEC, REM_REGRA, REM_REGRA_FONTE,
  FICHAFINANC_DETALHE, FICHAFINANC_HEADER, LIB_AGRUP_MATRICULA, LIB_TRILHA_AUDITORIA,
  LIB_OPCAO_MODULO, LIB_PARAM_GEF;

-- Company and its two branches (filRegional is what "#REG:x" selects).
INSERT INTO EMPRESA VALUES ('001', 'Exemplo Comércio Ltda');
INSERT INTO FILIAL (filCodEmpresa, filNroFilial, filRegional, filUF) VALUES
  ('001', 1, 'SUL', 'RS'), ('001', 2, 'NORTE', 'PA');
-- Where its work schedules (and positions, lotações, benefits) are kept: its own records.
INSERT INTO EMPRESA_DESCRITOR VALUES ('001', '001', '001', '001', '001');
-- Work schedule H40 of group G1: 200 hours a month, 40 a week, 8 a day (RI 2 and 4).
INSERT INTO RGL_GRUPO_HORARIO VALUES ('001', 'G1', 200, 40, 8, 22, 22);
INSERT INTO RGL_HORARIO VALUES ('001', 'G1', 'H40', 0);

-- Folha F1: a normal folha (tflTipoFolha 0) of company '000' (global), parameters for March 2024.
-- pclReserva characters 2-5 name the folha whose situations and salary/receipt/person types apply.
INSERT INTO TIPOFOLHA (tflCodEmpresa, tflCodFolha, tflDenominRotina, tflTipoFolha, tflCalculaDesligados,
  tflESTpFolhaESocial, tflFolhaConsolidadora) VALUES ('000', 'F1', 'Folha mensal', 0, 0, 0, 0);
INSERT INTO PARAMCALC (pclCodEmpresa, pclCodFolha, pclDtInicVigencia, pclDataCompetencia, pclCaracFolha,
  pclValidFolha, pclDtFimVigencia, pclDataPagto, pclReserva)
  VALUES ('001', 'F1', '2024-03-01', 202403, 0, 0, '2024-03-31', '2024-04-05', '0F1');

-- Situations: 1 active, 2 vacation, 3 terminated; F1 calculates situation 1 only.
INSERT INTO SITUACAO VALUES (1), (2), (3);
INSERT INTO TIPOFOLHA_SITUACAO VALUES ('000', 'F1', 1);
-- F1 takes monthly salaries (type '2'), receipt code '1' and person type 'EMP'.
INSERT INTO TIPOFOLHA_TIPOSALARIO VALUES ('000', 'F1', '2');
INSERT INTO TIPOFOLHA_CODRECEB VALUES ('000', 'F1', '1');
INSERT INTO TIPOFOLHA_TIPOPESSOA VALUES ('000', 'F1', 'EMP');
INSERT INTO TIPO_PESSOA VALUES ('EMP', 1, 1);   -- natural person with a full register
INSERT INTO LIB_AGRUP_MATRICULA VALUES ('EMP', '01');   -- its matrícula grouping (Undo, Totality check)

-- Employees (person code, matrícula, branch, lotação, admission, monthly salary):
--   1  101  branch 1  ADM  15/03/2015  3.000,00  10 overtime hours in March
--   2  102  branch 1  PRD  01/06/2021  5.500,00
--   3  203  branch 2  PRD  10/01/2019  1.800,00
INSERT INTO MATRICULA_EXTERNA VALUES
  ('001', 1, 101, 'ANA SOUZA',   '01', 1, 0, '1'),
  ('001', 1, 102, 'BRUNO LIMA',  '01', 2, 0, '1'),
  ('001', 2, 203, 'CARLA PEREZ', '01', 3, 0, '1');
INSERT INTO PESSOA_FUNC (pfuCodPessoa, pfuCodRecebimento, pfuTipoSalario, pfuCodLotacao, pfuDtInicioContrato,
  pfuCodBancoPgto, pfuCodGRPS) VALUES
  (1, '1', '2', 'ADM', '2015-03-15', '001', 2100),
  (2, '1', '2', 'PRD', '2021-06-01', '001', 2100),
  (3, '1', '2', 'PRD', '2019-01-10', '001', 2100);
INSERT INTO PESSOA_FIS_FUNC (pffCodPessoa, pffPerAquisitivo, pffCodHorario, pffCodCargo, pffCodSindicato,
  pffNroRegistro, pffValorSalario) VALUES
  (1, '2024-03-15', 'H40', 'ANALISTA', 'SIND1', 1, 3000.00),
  (2, '2023-06-01', 'H40', 'GERENTE',  'SIND1', 2, 5500.00),
  (3, '2024-01-10', 'H40', 'OPERADOR', 'SIND1', 3, 1800.00);
INSERT INTO PESSOA_PESS (pesCodPessoa, pesTipoPessoa, pesNroFilial, pesMatrExterna) VALUES
  (1, 'EMP', 1, 101), (2, 'EMP', 1, 102), (3, 'EMP', 2, 203);
INSERT INTO PESSOA_FISICA (pfiCodPessoa, pfiSexo, pfiGrauInstrucao, pfiEstadoCivil, pfiDataNascim) VALUES
  (1, 0, '7', '1', '1990-05-20'), (2, 1, '9', '2', '1982-11-02'), (3, 0, '5', '1', '1998-07-30');

-- Rubricas of company '000' (rubComposicao I = calculated by its rule; rubTipo P earning,
-- D deduction, B base) and the folha F1 enables them all.
--    1 Salário        rule SAL   RI(1) monthly salary; reference 30 days
--   20 Horas extras   rule HE50  hours entered in MOVIMENTO (its reference) x RI(3) hourly salary (RI 1 / RI 2 hours) x 1,5
--   60 Adicional ATS  rule ATS   5% of the salary when admitted before 01/01/2020
--   50 INSS           rule INSS  ENQUADRA(table INSS, base 900)
--  900 Base INSS      (base)     = 1 + 20 + 60
--  990 Líquido        (base)     = 1 + 20 + 60 - 50
INSERT INTO RUBRICA (rubCodEmpresa, rubCodigoRubrica, rubGravaFicha, rubComposicao, rubTipo, rubCodigoRegra,
  rubAutoComplem, rubVinculacao, rubPrioridade) VALUES
  ('000',   1, 1, 'I', 'P', 'SAL',  0, '', 1),
  ('000',  20, 1, 'I', 'P', 'HE50', 0, '', 2),
  ('000',  60, 1, 'I', 'P', 'ATS',  0, '', 3),
  ('000',  50, 1, 'I', 'D', 'INSS', 0, '', 5),
  ('000', 900, 1, 'G', 'B', '',     0, '', 9),
  ('000', 990, 1, 'G', 'B', '',     0, '', 9);
INSERT INTO TIPOFOLHA_RUBRICA VALUES
  ('000', 'F1', 1), ('000', 'F1', 20), ('000', 'F1', 60), ('000', 'F1', 50), ('000', 'F1', 900), ('000', 'F1', 990);
-- Bases: (company, incident rubrica, base rubrica, field 1 = value, operation 0 add / 1 subtract, x FM / FD)
INSERT INTO BASE VALUES
  ('000', 1, 900, 1, 0, 1, 1), ('000', 20, 900, 1, 0, 1, 1), ('000', 60, 900, 1, 0, 1, 1),
  ('000', 1, 990, 1, 0, 1, 1), ('000', 20, 990, 1, 0, 1, 1), ('000', 60, 990, 1, 0, 1, 1),
  ('000', 50, 990, 1, 1, 1, 1);

-- INSS 2024 bands: base x FM / FD - deduction, up to the ceiling (tbfTeto).
INSERT INTO TABELA_FAIXA VALUES
  ('INSS', '000', '2024-01-01', 1, 1412.00,   75, 1000, 0,      0, 999999),
  ('INSS', '000', '2024-01-01', 2, 2666.68,    9,  100, 0,  21.18, 999999),
  ('INSS', '000', '2024-01-01', 3, 4000.03,   12,  100, 0, 101.18, 999999),
  ('INSS', '000', '2024-01-01', 4, 999999.99, 14,  100, 0, 181.18, 908.85);

-- Overtime entered for Ana: 10 hours on rubrica 20 (reference), folha F1 of March 2024.
INSERT INTO MOVIMENTO (movCodPessoa, movCodRubrica, movTipoFolhaSecund, movDataCompetencia, movDtInicVigencial,
  movReferencia, movValor) VALUES (1, 20, 'F1', 202403, '2024-03-01', 10, 0);

-- The rules, one instruction per row (CodOp: 1 MOVE, 2 compare and jump to Desvio when false,
-- 3 arithmetic, 4 PUSH, 5010 CALL, 9030 STOP). Operands: RI = internal register BRD, RB = rubrica
-- field (0 reference, 1 value), ACM = accumulator. Constants are integers (culture-free).
-- LinFonte = line of the source text (REM_REGRA_FONTE) the monitor stops at, on the first instruction
-- of that line only (0 on the rest: Passo steps a source line at a time).
INSERT INTO SIS_CODEXEC (CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte) VALUES
  -- SAL: R1.Valor = RI(1); R1.Ref = 30
  ('SAL',  '',     1401,   1,  0, 0, 0, 0, 1, '', 1),   -- ACM <- RI(1) monthly salary
  ('SAL',  '',     1121,   1,  1, 0, 0, 0, 2, '', 0),   -- RB(1).Valor <- ACM
  ('SAL',  '30',   1621,   1,  0, 0, 0, 0, 3, '', 2),   -- RB(1).Ref <- 30
  ('SAL',  '',     9030,   0,  0, 0, 0, 0, 4, '', 3),
  -- HE50: if R20.Ref > 0 then R20.Valor = R20.Ref x RI(3) x 3 / 2
  ('HE50', '',     1301,  20,  0, 0, 0, 0, 1, '', 1),   -- ACM <- RB(20).Ref (hours entered)
  ('HE50', '0',    2441,   0,  0, 0, 0, 7, 2, '', 0),   -- if not ACM > 0 go to 7
  ('HE50', '',     3303,   3,  0, 0, 0, 0, 3, '', 2),   -- ACM x RI(3) hourly salary
  ('HE50', '3',    3306,   0,  0, 0, 0, 0, 4, '', 0),   -- x 3
  ('HE50', '2',    3406,   0,  0, 0, 0, 0, 5, '', 0),   -- / 2
  ('HE50', '',     1121,  20,  1, 0, 0, 0, 6, '', 0),   -- RB(20).Valor <- ACM
  ('HE50', '',     9030,   0,  0, 0, 0, 0, 7, '', 3),
  -- ATS: if admission (RI 6) < 01/01/2020 then R60.Valor = RI(1) x 5 / 100, R60.Ref = 5
  ('ATS',  '',     1400,   6,  0, 0, 0, 0, 1, '', 1),   -- ACM.Data <- RI(6) admission date
  ('ATS',  '01/01/2020', 2340, 0, 0, 0, 0, 8, 2, '', 0), -- if not ACM < 01/01/2020 go to 8
  ('ATS',  '',     1401,   1,  0, 0, 0, 0, 3, '', 2),   -- ACM <- RI(1)
  ('ATS',  '5',    3306,   0,  0, 0, 0, 0, 4, '', 0),   -- x 5
  ('ATS',  '100',  3406,   0,  0, 0, 0, 0, 5, '', 0),   -- / 100
  ('ATS',  '',     1121,  60,  1, 0, 0, 0, 6, '', 0),   -- RB(60).Valor <- ACM
  ('ATS',  '5',    1621,  60,  0, 0, 0, 0, 7, '', 3),   -- RB(60).Ref <- 5
  ('ATS',  '',     9030,   0,  0, 0, 0, 0, 8, '', 4),
  -- INSS: R50.Valor = ENQUADRA("INSS", RI(79) competência, 0, R900.Valor, R900.Valor)
  ('INSS', 'INSS', 4502,   1,  0, 0, 0, 0, 1, '', 1),   -- push table code (Oper1 1 = TABELA_FAIXA code)
  ('INSS', '',     4300,  79,  0, 0, 0, 0, 2, '', 0),   -- push RI(79) competência date
  ('INSS', '0',    4501,   0,  0, 0, 0, 0, 3, '', 0),   -- push 0: latest vigência up to that date
  ('INSS', '',     4201, 900,  1, 0, 0, 0, 4, '', 0),   -- push RB(900).Valor: the band is chosen by it
  ('INSS', '',     4201, 900,  1, 0, 0, 0, 5, '', 0),   -- push RB(900).Valor: the amount applied
  ('INSS', '',     5010,   1, 18, 0, 0, 0, 6, '', 0),   -- ACM <- ENQUADRA(...)
  ('INSS', '',     1121,  50,  1, 0, 0, 0, 7, '', 0),   -- RB(50).Valor <- ACM
  ('INSS', '',     9030,   0,  0, 0, 0, 0, 8, '', 2);

-- The rules' source text, shown by the monitor: a "{...}" header line, then one line per LinFonte.
INSERT INTO REM_REGRA_FONTE VALUES
  ('SAL',  1, E'{SAL - Salário}\r\nR1V = RI0001\r\nR1R = 30\r\nFIM'),
  ('HE50', 1, E'{HE50 - Horas extras 50%}\r\nSE R20R > 0\r\n  R20V = R20R * RI0003 * 3 / 2\r\nFIM'),
  ('ATS',  1, E'{ATS - Adicional por tempo de serviço}\r\nSE RI0006 < 01/01/2020\r\n  R60V = RI0001 * 5 / 100\r\n  R60R = 5\r\nFIM'),
  ('INSS', 1, E'{INSS}\r\nR50V = ENQUADRA("INSS", RI0079, 0, R900V, R900V)\r\nFIM');
