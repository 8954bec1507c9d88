-- Absences against the vacation provision (runs after sample.sql and ferias_rescisao.sql, which
-- empty what it fills). With the custom code CST0218 and CR_iDeducPAFeriasPerdido, CR_Calcula on
-- F1 works out each acquisition period's twelfths in M_fCalcFeriasProvAfInterno, and
-- M_f77VerifFaltas takes off the ones the absences cost (RI 41 vested, RI 31 proportional).
-- Ana's vested period 15/03/2023-14/03/2024 (ferias_rescisao.sql) has absences in hours on
-- rubrica 46, offset by rubrica 47, summed by BuscaAcm (BUSCAACM) over the 12 months to the
-- month before its end: 03/2023-02/2024.

-- PARAM_FERIAS (parameter, occurrence, value, limit): 5 = count absences; 4 / 13 = the absence
-- rubrica and its offset; 8 = 0, the rubrica is not moved; 1 = the CLT art. 130 bands, days lost
-- (value) up to a number of absence days (limit); 12 = 0,5, the share a part-time schedule loses
-- past 7 days of absence.
INSERT INTO PARAM_FERIAS VALUES (5, 1, 1, 0), (4, 1, 46, 0), (13, 1, 47, 0), (8, 1, 0, 0),
  (1, 1, 0, 5), (1, 2, 6, 14), (1, 3, 12, 23), (1, 4, 18, 32), (1, 5, 30, 999), (12, 1, 0.5, 0);

-- Ana's absences: 60 h in 06/2023 and 40 h in 11/2023, 20 h of them offset in 12/2023; the 40 h
-- of 02/2023 fall before the period.
INSERT INTO FICHAFINANC_DETALHE (finCodPessoa, finTipoFolha, finTipoFolhaSecund, finDataCompet, finDtInicVigencia,
  finCaracFolha, finCodigoRubrica, finValorReferencia, finValorMonetario) VALUES
  (1, 'F1', 'F1', 202302, '2023-02-01', 0, 46, 40, 0),
  (1, 'F1', 'F1', 202306, '2023-06-01', 0, 46, 60, 0),
  (1, 'F1', 'F1', 202311, '2023-11-01', 0, 46, 40, 0),
  (1, 'F1', 'F1', 202312, '2023-12-01', 0, 47, 20, 0);

-- 130 Provisão de férias vencidas, rule PROVFER: R130R = RI(41) twelfths; R130V = RI(1) / 12 x RI(41).
INSERT INTO RUBRICA (rubCodEmpresa, rubCodigoRubrica, rubGravaFicha, rubComposicao, rubTipo, rubCodigoRegra,
  rubAutoComplem, rubVinculacao, rubPrioridade) VALUES ('000', 130, 1, 'I', 'P', 'PROVFER', 0, '', 6);
INSERT INTO TIPOFOLHA_RUBRICA VALUES ('000', 'F1', 130);
INSERT INTO SIS_CODEXEC (CodRegra, Constante, CodOp, Oper1, Oper2, aux1, aux2, Desvio, NroLinha, Rotulo, LinFonte) VALUES
  ('PROVFER', '',   1401,  41, 0, 0, 0, 0, 1, '', 1),   -- ACM <- RI(41) vested twelfths
  ('PROVFER', '',   1121, 130, 0, 0, 0, 0, 2, '', 1),   -- RB(130).Ref <- ACM
  ('PROVFER', '',   1401,   1, 0, 0, 0, 0, 3, '', 2),   -- ACM <- RI(1)
  ('PROVFER', '12', 3406,   0, 0, 0, 0, 0, 4, '', 2),   -- / 12
  ('PROVFER', '',   3303,  41, 0, 0, 0, 0, 5, '', 2),   -- x RI(41)
  ('PROVFER', '',   1121, 130, 1, 0, 0, 0, 6, '', 2),   -- RB(130).Valor <- ACM
  ('PROVFER', '',   9030,   0, 0, 0, 0, 0, 7, '', 3);
INSERT INTO REM_REGRA_FONTE VALUES
  ('PROVFER', 1, E'{PROVFER - Provisão de férias vencidas}\r\nR130R = RI0041\r\nR130V = RI0001 / 12 * RI0041\r\nFIM');
