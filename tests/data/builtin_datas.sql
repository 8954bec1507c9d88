-- Date (Oper1=0, into RG), number (1, into the rule's rubrica) and string (2, into RG) built-ins.
TRUNCATE RUBRICA, TIPOFOLHA_RUBRICA, SIS_CODEXEC, REM_REGRA, CAMPO_USUARIO, CAMPO_USUARIO_TIPOPESSOA,
 ESTRUT_CAMPO_USUARIO, HIST_MOVIMENTACAO, SINDICATO, HIST_AFASTAMENTO, RGL_HISTORICO_SALARIAL,
 HIST_FERIAS_GOZO, EMPRESA_DESCRITOR, RGL_HORARIO, RGL_HORARIO_CALENDARIO, FILIAL_CALENDARIO,
 LIB_PARAM_GEF, SINDICATO_PARAM_GERAIS;
INSERT INTO RUBRICA (rubCodEmpresa, rubCodigoRubrica, rubPrioridade, rubComposicao, rubTipo, rubGravaFicha, rubCodigoRegra, rubAutoComplem, rubVinculacao)
 SELECT '000', n, n, 'I', 'P', 1, 'B' || n, 0, '' FROM unnest(ARRAY[1024, 1030, 1038, 1043, 1050, 1052, 1053, 1100, 1101,
 2022, 2025, 2026, 2027, 2031, 2032, 2037, 2038, 2042, 2076, 3038, 3044, 3059, 3061, 3074, 3077, 3089]) n;
INSERT INTO TIPOFOLHA_RUBRICA SELECT '000', 'F1', rubCodigoRubrica FROM RUBRICA;
INSERT INTO SIS_CODEXEC (CodRegra, NroLinha, CodOp, Oper1, Oper2, Constante, aux1, aux2, Desvio, Rotulo, LinFonte)
 SELECT r, n, op, o1, o2, c, 0, 0, 0, '', 1 FROM (VALUES
-- B1024: RG1 = CALCDATA("31/01/2024", 1, "m")
 ('B1024', 1, 4500, 0, 0, '31/01/2024'), ('B1024', 2, 4501, 0, 0, '1'), ('B1024', 3, 4502, 0, 0, 'm'),
 ('B1024', 4, 5010, 0, 24, ''), ('B1024', 5, 1140, 1, 0, ''), ('B1024', 6, 9030, 0, 0, ''),
-- B1030: RG2 = MONTADATA(5, 3, 2024)
 ('B1030', 1, 4501, 0, 0, '5'), ('B1030', 2, 4501, 0, 0, '3'), ('B1030', 3, 4501, 0, 0, '2024'),
 ('B1030', 4, 5010, 0, 30, ''), ('B1030', 5, 1140, 2, 0, ''), ('B1030', 6, 9030, 0, 0, ''),
-- B1038: RG3 = CAMPODEUSUARIO(10, 0, 0), user field 10 as a date
 ('B1038', 1, 4501, 0, 0, '10'), ('B1038', 2, 4501, 0, 0, '0'), ('B1038', 3, 4501, 0, 0, '0'),
 ('B1038', 4, 5010, 0, 38, ''), ('B1038', 5, 1140, 3, 0, ''), ('B1038', 6, 9030, 0, 0, ''),
-- B1043: RG4 = DATATRANSFERENCIA("T")
 ('B1043', 1, 4502, 0, 0, 'T'), ('B1043', 2, 5010, 0, 43, ''), ('B1043', 3, 1140, 4, 0, ''), ('B1043', 4, 9030, 0, 0, ''),
-- B1050: RG5 = DATAULTIMODISSIDIO()
 ('B1050', 1, 5010, 0, 50, ''), ('B1050', 2, 1140, 5, 0, ''), ('B1050', 3, 9030, 0, 0, ''),
-- B1052: RG6 = DATAULTIMOAFASTAMENTO("T1")
 ('B1052', 1, 4502, 0, 0, 'T1'), ('B1052', 2, 5010, 0, 52, ''), ('B1052', 3, 1140, 6, 0, ''), ('B1052', 4, 9030, 0, 0, ''),
-- B1053: RG7 = DATAULTIMAALTSALARIAL()
 ('B1053', 1, 5010, 0, 53, ''), ('B1053', 2, 1140, 7, 0, ''), ('B1053', 3, 9030, 0, 0, ''),
-- B1100: RG8 = DATAULTIMOFINALFERIAS()
 ('B1100', 1, 5010, 0, 100, ''), ('B1100', 2, 1140, 8, 0, ''), ('B1100', 3, 9030, 0, 0, ''),
-- B1101: RG9 = DATARETORNOULTIMOAFASTAMENTO("T1")
 ('B1101', 1, 4502, 0, 0, 'T1'), ('B1101', 2, 5010, 0, 101, ''), ('B1101', 3, 1140, 9, 0, ''), ('B1101', 4, 9030, 0, 0, ''),
-- B2022: R2022.Valor = ARREDONDA(2 decimals, 2,345, mode 0)
 ('B2022', 1, 4501, 0, 0, '2'), ('B2022', 2, 4501, 0, 0, '2,345'), ('B2022', 3, 4501, 0, 0, '0'),
 ('B2022', 4, 5010, 1, 22, ''), ('B2022', 5, 1121, 2022, 1, ''), ('B2022', 6, 9030, 0, 0, ''),
-- B2025: R2025.Referência = TEMDATA("31/02/2024"), R2025.Valor = TEMDATA("29/02/2024")
 ('B2025', 1, 4500, 0, 0, '31/02/2024'), ('B2025', 2, 5010, 1, 25, ''), ('B2025', 3, 1121, 2025, 0, ''),
 ('B2025', 4, 4500, 0, 0, '29/02/2024'), ('B2025', 5, 5010, 1, 25, ''), ('B2025', 6, 1121, 2025, 1, ''), ('B2025', 7, 9030, 0, 0, ''),
-- B2026: R2026.Referência = PARTEDATA("29/02/2024", "M")
 ('B2026', 1, 4500, 0, 0, '29/02/2024'), ('B2026', 2, 4502, 0, 0, 'M'), ('B2026', 3, 5010, 1, 26, ''),
 ('B2026', 4, 1121, 2026, 0, ''), ('B2026', 5, 9030, 0, 0, ''),
-- B2027: R2027.Referência = ULTDIAMES("10/02/2023")
 ('B2027', 1, 4500, 0, 0, '10/02/2023'), ('B2027', 2, 5010, 1, 27, ''), ('B2027', 3, 1121, 2027, 0, ''), ('B2027', 4, 9030, 0, 0, ''),
-- B2031: R2031.Valor = NROBENEFICIARIOS()
 ('B2031', 1, 5010, 1, 31, ''), ('B2031', 2, 1121, 2031, 1, ''), ('B2031', 3, 9030, 0, 0, ''),
-- B2032: R2032.Referência = TEMMOVIMENTO(150)
 ('B2032', 1, 4501, 0, 0, '150'), ('B2032', 2, 5010, 1, 32, ''), ('B2032', 3, 1121, 2032, 0, ''), ('B2032', 4, 9030, 0, 0, ''),
-- B2037: R2037.Valor = VALORFOLHAORIGEM(150, 1)
 ('B2037', 1, 4501, 0, 0, '150'), ('B2037', 2, 4501, 0, 0, '1'), ('B2037', 3, 5010, 1, 37, ''),
 ('B2037', 4, 1121, 2037, 1, ''), ('B2037', 5, 9030, 0, 0, ''),
-- B2038: R2038.Valor = CAMPODEUSUARIO(20, 1, 0), user field 20 as a number
 ('B2038', 1, 4501, 0, 0, '20'), ('B2038', 2, 4501, 0, 0, '1'), ('B2038', 3, 4501, 0, 0, '0'),
 ('B2038', 4, 5010, 1, 38, ''), ('B2038', 5, 1121, 2038, 1, ''), ('B2038', 6, 9030, 0, 0, ''),
-- B2042: R2042.Referência = DIASCALENDARIO("01/03/2024", "10/03/2024", 0) for schedule RI17;
--        R2042.Valor = DIASCALENDARIO("01/03/2024", "10/03/2024", 2)
 ('B2042', 1, 4500, 0, 0, '01/03/2024'), ('B2042', 2, 4500, 0, 0, '10/03/2024'), ('B2042', 3, 4501, 0, 0, '0'),
 ('B2042', 4, 5010, 1, 42, ''), ('B2042', 5, 1121, 2042, 0, ''),
 ('B2042', 6, 4500, 0, 0, '01/03/2024'), ('B2042', 7, 4500, 0, 0, '10/03/2024'), ('B2042', 8, 4501, 0, 0, '2'),
 ('B2042', 9, 5010, 1, 42, ''), ('B2042', 10, 1121, 2042, 1, ''), ('B2042', 11, 9030, 0, 0, ''),
-- B2076: R2076.Valor = CONVERTETEXTONUMERO("1.234,5")
 ('B2076', 1, 4502, 0, 0, '1.234,5'), ('B2076', 2, 5010, 1, 76, ''), ('B2076', 3, 1121, 2076, 1, ''), ('B2076', 4, 9030, 0, 0, ''),
-- B3038: RG11 = CAMPODEUSUARIO(30, 2, 5), user field 30 as text
 ('B3038', 1, 4501, 0, 0, '30'), ('B3038', 2, 4501, 0, 0, '2'), ('B3038', 3, 4501, 0, 0, '5'),
 ('B3038', 4, 5010, 2, 38, ''), ('B3038', 5, 1142, 11, 0, ''), ('B3038', 6, 9030, 0, 0, ''),
-- B3044: RG12 = DIADASEMANA("29/02/2024")
 ('B3044', 1, 4500, 0, 0, '29/02/2024'), ('B3044', 2, 5010, 2, 44, ''), ('B3044', 3, 1142, 12, 0, ''), ('B3044', 4, 9030, 0, 0, ''),
-- B3059: RG13 = MOTIVOULTIMAALTSALARIAL()
 ('B3059', 1, 5010, 2, 59, ''), ('B3059', 2, 1142, 13, 0, ''), ('B3059', 3, 9030, 0, 0, ''),
-- B3061: RG14 = PARTECAMPO("ABCDEF", 3)
 ('B3061', 1, 4502, 0, 0, 'ABCDEF'), ('B3061', 2, 4501, 0, 0, '3'), ('B3061', 3, 5010, 2, 61, ''),
 ('B3061', 4, 1142, 14, 0, ''), ('B3061', 5, 9030, 0, 0, ''),
-- B3074: RG15 = BUSCAPARAMETRO(1, "001", 0, 71)
 ('B3074', 1, 4501, 0, 0, '1'), ('B3074', 2, 4502, 0, 0, '001'), ('B3074', 3, 4501, 0, 0, '0'), ('B3074', 4, 4501, 0, 0, '71'),
 ('B3074', 5, 5010, 2, 74, ''), ('B3074', 6, 1142, 15, 0, ''), ('B3074', 7, 9030, 0, 0, ''),
-- B3077: RG16 = PARTECAMPODEFINIDO("ABCDEF", 2, 3)
 ('B3077', 1, 4502, 0, 0, 'ABCDEF'), ('B3077', 2, 4501, 0, 0, '2'), ('B3077', 3, 4501, 0, 0, '3'),
 ('B3077', 4, 5010, 2, 77, ''), ('B3077', 5, 1142, 16, 0, ''), ('B3077', 6, 9030, 0, 0, ''),
-- B3089: RG17 = BUSCAPARAMETROSINDICATO("S01", 5)
 ('B3089', 1, 4502, 0, 0, 'S01'), ('B3089', 2, 4501, 0, 0, '5'), ('B3089', 3, 5010, 2, 89, ''),
 ('B3089', 4, 1142, 17, 0, ''), ('B3089', 5, 9030, 0, 0, '')
) v (r, n, op, o1, o2, c);
INSERT INTO ESTRUT_CAMPO_USUARIO VALUES (10, 3, 0), (20, 2, 2), (30, 1, 0);
INSERT INTO CAMPO_USUARIO_TIPOPESSOA VALUES (10, 'E'), (20, 'E'), (30, 'E');
INSERT INTO CAMPO_USUARIO (cusUsuNroSeql, cusCodPessoa, cusData, cusString, cusValorDbl, cusValorInt) VALUES
 (10, 7, '2020-06-10', NULL, NULL, NULL), (20, 7, NULL, NULL, 1234.56, NULL), (30, 7, NULL, 'Norte Sul', NULL, NULL),
 (30, 8, NULL, 'Leste', NULL, NULL);
INSERT INTO HIST_MOVIMENTACAO VALUES (7, 'T', '2022-06-01'), (7, 'T', '2023-09-15'), (7, 'P', '2024-01-10'), (8, 'T', '2024-02-01');
INSERT INTO SINDICATO VALUES ('S01', '2023-05-01'), ('S02', '2024-01-01');
INSERT INTO HIST_AFASTAMENTO (hafCodPessoa, hafTipoAfastamento, hafDataInicioAfast, hafDataRetorno) VALUES
 (7, 'T1', '2023-02-10', '2023-03-01'), (7, 'T1', '2024-02-05', '2024-02-20'), (7, 'T2', '2024-03-10', NULL),
 (7, 'T1', '2024-04-02', NULL), (8, 'T1', '2024-03-01', '2024-03-05');
INSERT INTO RGL_HISTORICO_SALARIAL VALUES (7, '2023-01-01', 'ADM', 3000), (7, '2024-02-01', 'MER', 3500), (8, '2024-03-01', 'PRO', 2000);
INSERT INTO HIST_FERIAS_GOZO (hfgCodPessoa, hfgInicUsoFruicao, hfgFimUsofruicao) VALUES
 (7, '2023-07-01', '2023-07-30'), (7, '2024-01-08', '2024-01-27'), (8, '2024-02-01', '2024-02-20');
INSERT INTO EMPRESA_DESCRITOR (dcrCodEmpresa, dcrCodEmpHorar) VALUES ('001', '002');
INSERT INTO RGL_HORARIO VALUES ('002', 'G1', 'H1', 1), ('002', 'G2', 'H2', 1);
INSERT INTO RGL_HORARIO_CALENDARIO VALUES ('002', 'G1', '2024-03-02', 1), ('002', 'G1', '2024-03-03', 2),
 ('002', 'G1', '2024-03-05', 4), ('002', 'G1', '2024-03-09', 3), ('002', 'G1', '2024-03-10', 2),
 ('002', 'G1', '2024-03-16', 1), ('002', 'G2', '2024-03-04', 1);
INSERT INTO FILIAL_CALENDARIO VALUES ('001', 1, '2024-03-08', 2), ('001', 1, '2024-03-04', 1), ('001', 2, '2024-03-07', 2), ('001', 1, '2024-03-10', 2);
INSERT INTO LIB_PARAM_GEF VALUES (1, '001', 0, 71, 'SIM'), (1, '002', 0, 71, 'NAO'), (1, '001', 0, 72, 'X');
INSERT INTO SINDICATO_PARAM_GERAIS VALUES ('S01', 5, '12,5'), ('S01', 6, 'X'), ('S02', 5, '99');
