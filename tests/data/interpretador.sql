-- Rules run by the interpreter: TST003 R100.Referência = DIFDATA(admission, competência, "M");
-- TST004 R200.Valor = NROPONTOSBENEFICIO("VT01"); TST005 calls DIFDATA with nothing pushed;
-- TST006 calls the independent rule TST007 on its line 2 and divides by 0 on line 3.
TRUNCATE RUBRICA, TIPOFOLHA_RUBRICA, SIS_CODEXEC, REM_REGRA, BNF_HIST_INDIV;
INSERT INTO RUBRICA (rubCodEmpresa, rubCodigoRubrica, rubPrioridade, rubComposicao, rubTipo, rubGravaFicha, rubCodigoRegra, rubAutoComplem, rubVinculacao) VALUES
 ('000', 100, 1, 'I', 'P', 1, 'TST003', 0, ''),
 ('000', 200, 2, 'I', 'P', 1, 'TST004', 0, ''),
 ('000', 300, 3, 'I', 'P', 1, 'TST005', 0, ''),
 ('000', 400, 4, 'I', 'P', 1, 'TST006', 0, '');
INSERT INTO TIPOFOLHA_RUBRICA VALUES ('000', 'F1', 100), ('000', 'F1', 200), ('000', 'F1', 300), ('000', 'F1', 400);
INSERT INTO REM_REGRA VALUES ('TST007', 1);
INSERT INTO SIS_CODEXEC (CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte) VALUES
 ('TST003', '', 4300, 6, 0, 0, 0, 0, 1, '', 1),
 ('TST003', '', 4300, 79, 0, 0, 0, 0, 2, '', 1),
 ('TST003', 'M', 4502, 0, 0, 0, 0, 0, 3, '', 1),
 ('TST003', '', 5010, 1, 23, 0, 0, 0, 4, '', 1),
 ('TST003', '', 1121, 100, 0, 0, 0, 0, 5, '', 1),
 ('TST003', '', 9030, 0, 0, 0, 0, 0, 6, '', 2),
 ('TST004', 'VT01', 4502, 0, 0, 0, 0, 0, 1, '', 1),
 ('TST004', '', 5010, 1, 51, 0, 0, 0, 2, '', 1),
 ('TST004', '', 1121, 200, 1, 0, 0, 0, 3, '', 1),
 ('TST004', '', 9030, 0, 0, 0, 0, 0, 4, '', 2),
 ('TST005', '', 5010, 1, 23, 0, 0, 0, 1, '', 1),
 ('TST005', '', 9030, 0, 0, 0, 0, 0, 2, '', 2),
 ('TST006', '0', 1601, 0, 0, 0, 0, 0, 1, '', 1),
 ('TST006', 'TST007', 6020, 0, 0, 0, 0, 0, 2, '', 2),
 ('TST006', '0', 3406, 0, 0, 0, 0, 0, 3, '', 3),
 ('TST006', '', 9030, 0, 0, 0, 0, 0, 4, '', 4),
 ('TST007', '', 6030, 0, 0, 0, 0, 0, 1, '', 1);
INSERT INTO BNF_HIST_INDIV (bhiCodPessoa, bhiCodBeneficio, bhiDataOcorrencia, bhiTipoOcorrencia, bhiNroPtsUsados) VALUES
 (7, 'VT01', '2023-05-01', 0, 15), (7, 'VT01', '2024-01-01', 1, 42), (8, 'VT01', '2024-01-01', 1, 99);
