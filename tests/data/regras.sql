-- Rubricas of folha F1 with two rules compiled by hand and one of folha F2 without.
TRUNCATE RUBRICA, TIPOFOLHA_RUBRICA, SIS_CODEXEC, REM_REGRA, LIB_OPCAO_MODULO;
INSERT INTO RUBRICA (rubCodEmpresa, rubCodigoRubrica, rubPrioridade, rubComposicao, rubTipo, rubGravaFicha, rubCodigoRegra, rubAutoComplem, rubVinculacao) VALUES
 ('000', 100, 1, 'I', 'P', 1, 'TST001', 0, ''),
 ('000', 200, 2, 'I', 'P', 1, 'TST002', 0, ''),
 ('000', 300, 3, 'E', 'P', 1, '', 0, '');
INSERT INTO TIPOFOLHA_RUBRICA VALUES ('000', 'F1', 100), ('000', 'F1', 200), ('000', 'F2', 300);
-- TST001: R100.Valor = 123. TST002: if salary x 0.1 > 100 then R200.Valor = that.
INSERT INTO SIS_CODEXEC (CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte) VALUES
 ('TST001', '123', 1621, 100, 1, 0, 0, 0, 1, '', 1),
 ('TST001', '', 9030, 0, 0, 0, 0, 0, 2, '', 2),
 ('TST002', '', 1401, 1, 0, 0, 0, 0, 1, '', 1),
 ('TST002', '0,1', 3306, 0, 0, 0, 0, 0, 2, '', 2),
 ('TST002', '100', 2441, 0, 0, 0, 0, 5, 3, '', 3),
 ('TST002', '', 1121, 200, 1, 0, 0, 0, 4, '', 4),
 ('TST002', '', 9030, 0, 0, 0, 0, 0, 5, '', 5);
