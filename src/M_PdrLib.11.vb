' Turns one encoded instruction into a readable line of text, in the manner of a disassembler
' listing, and declares the shared arrays for rubricas, seccoes, variables, temporary numbers and
' reserved words. M_f76Desmonta splits the numeric code pCodOp into an instruction family and a
' subcode. It then builds the text from the operand arguments O1, O2, A1, A2, the string S and the
' value l. Of the arrays, only M_vPalReservada is read here, to name CALL targets, so it must be
' filled before CALL codes below 100 are rendered; nothing is written.
Option Strict Off
Option Explicit On
Partial Module M_PdrLib

    Public BRB() As TD_Rubrica 'Rubricas (dados tipo rubrica)
    Public BRG() As TD_TipoDado 'Seccoes (dados tipo seccao)
    Public BVR() As TD_Variavel 'Variaveis
    Public TMP() As Double
    ''' <summary>
    ''' Indexed by O2 for CALL instructions whose O2 is 99 or less; the ident field of that entry is
    ''' printed as the call's name.
    ''' </summary>
    Public M_vPalReservada() As TD_PalRes

    ''' <summary>
    ''' Returns the text for one instruction and changes nothing. pCodOp is a decimal code whose
    ''' first digit picks the family and whose last three digits pick the exact form. O1, O2, A1 and
    ''' A2 are operand indexes or Valor/Ref selectors, S is printed verbatim where a constant, label
    ''' or name appears, and l is printed as a trailing operand.
    ''' </summary>
    Public Function M_f76Desmonta(ByVal pCodOp As Short, ByVal O1 As Short, ByVal O2 As Short, ByVal A1 As Short, ByVal A2 As Short, ByVal S As String, ByVal l As Short) As String
        ' Any statement that fails is skipped. For a negative pCodOp, CShort("-") fails, so Tp
        ' stays 0, no family matches and the result is an empty string; a bad reserved-word index
        ' likewise leaves c empty.
        On Error Resume Next
        Dim c As String
        Dim s1 As String
        Dim Tp As Short
        Dim CT As Short
        Dim CTP As Short
        Dim Tipo As String

        c = ""
        s1 = ""

        ' For a four-digit code such as 1211, Tp is 1 and CT is 211. For 5010, Right gives "010",
        ' so CT is 10, which is why families 5 to 9 test small subcodes.
        Tp = CShort(Left(CStr(pCodOp), 1)) 'tipo de instruçao
        CT = CShort(Right(CStr(pCodOp), 3)) 'codigo
        ' The units digit of CT gives the data type: 0 gives Data, 1 gives Num and any other digit
        ' gives Str. Families 3 and 7 do not use s1 this way: in family 3 the units digit picks
        ' the operand, and family 7 recomputes s1 from O2.
        CTP = CShort(Right(CStr(CT), 1)) 'tipo dado

        Tipo = ""
        If CTP = 0 Then
            s1 = "Data"
        Else
            If CTP = 1 Then
                s1 = "Num"
            Else
                s1 = "Str"
            End If
        End If

        ' Only family 1 sets the "MOVE " prefix here; every other family carries its mnemonic
        ' inside c.
        Tipo = ""
        ' Verifica tipo de intruçao
        Select Case Tp

            Case 1

                Tipo = "MOVE "

                ' Across these case labels, the hundreds digit names the source and the tens digit
                ' names the destination. Sources: 1 ACM, 2 VAR, 3 RUB, 4 RI, 5 RG, 6 Const, 7 TMP.
                ' Destinations: 0 ACM, 1 VAR, 2 RUB, 3 RI, 4 RG, 5 TMP. For example, 211 with O1=3
                ' and O2=7 gives "MOVE VAR(3).Num -> VAR(7).Num".
                Select Case CT

                    Case 110 To 112
                        c = "ACM." & s1 & " -> VAR(" & O1 & ")." & s1
                    Case 121
                        ' When the source is ACM or a constant, O1 is the destination index and O2
                        ' chooses Valor (when it is 1) or Ref for a RUB destination.
                        c = "ACM.Num -> RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 130 To 132
                        c = "ACM." & s1 & " -> RI(" & O1 & ")." & s1
                    Case 140 To 142
                        c = "ACM." & s1 & " -> RG(" & O1 & ")." & s1
                    Case 151
                        c = "ACM.Num -> TMP(" & O1 & ")"
                    Case 200 To 202
                        c = "VAR(" & O1 & ")." & s1 & " -> ACM." & s1
                    Case 210 To 212
                        c = "VAR(" & O1 & ")." & s1 & " -> VAR(" & O2 & ")." & s1
                    Case 221
                        ' When the source is an indexed operand and the destination is RUB, O2
                        ' holds the destination index, so A1 takes over the Valor/Ref choice.
                        c = "VAR(" & O1 & ")." & s1 & " -> RUB(" & O2 & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 230 To 232
                        c = "VAR(" & O1 & ")." & s1 & " -> RI(" & O2 & ")." & s1
                    Case 240 To 242
                        c = "VAR(" & O1 & ")." & s1 & " -> RG(" & O2 & ")." & s1
                    Case 251
                        c = "VAR(" & O1 & ").Num -> TMP(" & O2 & ")"

                    Case 301
                        ' With a RUB source, O2 is already used for the source's Valor/Ref choice.
                        ' The destination index therefore moves to A1, and A2 chooses Valor/Ref
                        ' when the destination is also a RUB.
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> ACM.Num"
                    Case 311
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> VAR(" & A1 & ").Num"
                    Case 321
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RUB(" & A1 & ")." & IIf(A2 = 1, "Valor", "Ref")
                    Case 331
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RI(" & A1 & ").Num"
                    Case 341
                        ' RUB sources only reach these cases with units digit 1, so s1 is "Num"
                        ' here.
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RG(" & A1 & ")." & s1
                    Case 351
                        c = "RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> TMP(" & A1 & ")"

                    Case 400 To 402
                        c = "RI(" & O1 & ")." & s1 & " -> ACM." & s1
                    Case 410 To 412
                        c = "RI(" & O1 & ")." & s1 & " -> VAR(" & O2 & ")." & s1
                    Case 421
                        c = "RI(" & O1 & ")." & s1 & " -> RUB(" & O2 & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 430 To 432
                        c = "RI(" & O1 & ")." & s1 & " -> RI(" & O2 & ")." & s1
                    Case 440 To 442
                        c = "RI(" & O1 & ")." & s1 & " -> RG(" & O2 & ")." & s1
                    Case 451
                        c = "RI(" & O1 & ").Num -> TMP(" & O2 & ")"

                    Case 500 To 502
                        c = "RG(" & O1 & ")." & s1 & " -> ACM." & s1
                    Case 510 To 512
                        c = "RG(" & O1 & ")." & s1 & " -> VAR(" & O2 & ")." & s1
                    Case 521
                        c = "RG(" & O1 & ")." & s1 & " -> RUB(" & O2 & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 530 To 532
                        c = "RG(" & O1 & ")." & s1 & " -> RI(" & O2 & ")." & s1
                    Case 540 To 542
                        c = "RG(" & O1 & ")." & s1 & " -> RG(" & O2 & ")." & s1
                    Case 551
                        c = "RG(" & O1 & ").Num -> TMP(" & O2 & ")"

                    Case 600 To 602
                        ' S is placed between parentheses as given, with no quoting or formatting,
                        ' so the constant shows exactly as stored.
                        c = "Const." & s1 & "(" & S & ") -> ACM." & s1
                    Case 610 To 612
                        c = "Const. " & s1 & "(" & S & ") -> VAR(" & O1 & ")." & s1
                    Case 621
                        c = "Const. " & s1 & "(" & S & ") -> RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 630 To 632
                        c = "Const. " & s1 & "(" & S & ") -> RI(" & O1 & ")." & s1
                    Case 640 To 642
                        c = "Const. " & s1 & "(" & S & ") -> RG(" & O1 & ")." & s1

                    Case 651
                        c = "Const. Num(" & S & ") -> TMP(" & O2 & ")"

                    Case 660
                        ' Code 1660 takes no operands and reads as a load of the system date into
                        ' the accumulator.
                        c = "Data Sistema -> ACM.Data"

                    Case 701
                        c = "TMP(" & O1 & ").Num -> ACM.Num"

                End Select

            Case 2

                ' For comparisons, the hundreds digit picks the operator: 1 EQL, 2 NEQ, 3 LES, 4
                ' GTR, 5 LEQ, 6 GEQ. The tens digit picks the operand: 0 VAR, 1 RUB, 2 RI, 3 RG, 4
                ' Const. The value l is always appended after a comma.
                Select Case CT

                    Case 100 To 102
                        c = "EQL  VAR(" & O1 & ")." & s1 & ", " & l
                    Case 111
                        c = "EQL  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 120 To 122
                        c = "EQL  RI(" & O1 & ")." & s1 & ", " & l
                    Case 130 To 132
                        c = "EQL  RG(" & O1 & ")." & s1 & ", " & l
                    Case 140 To 142
                        c = "EQL  Const." & s1 & "(" & S & "), " & l

                    Case 200 To 202
                        c = "NEQ  VAR(" & O1 & ")." & s1 & ", " & l
                    Case 211
                        c = "NEQ  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 220 To 222
                        c = "NEQ  RI(" & O1 & ")." & s1 & ", " & l
                    Case 230 To 232
                        c = "NEQ  RG(" & O1 & ")." & s1 & ", " & l
                    Case 240 To 242
                        c = "NEQ  Const." & s1 & "(" & S & "), " & l

                    Case 300 To 302
                        c = "LES  VAR(" & O1 & ")." & s1 & ", " & l
                    Case 311
                        c = "LES  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 320 To 322
                        c = "LES  RI(" & O1 & ")." & s1 & ", " & l
                    Case 330 To 332
                        c = "LES  RG(" & O1 & ")." & s1 & "," & l
                    Case 340 To 342
                        c = "LES  Const." & s1 & "(" & S & "), " & l

                    Case 400 To 402
                        c = "GTR  VAR(" & O1 & ")." & s1 & ", " & l
                    Case 411
                        c = "GTR  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 420 To 422
                        c = "GTR  RI(" & O1 & ")." & s1 & ", " & l
                    Case 430 To 432
                        c = "GTR  RG(" & O1 & ")." & s1 & ", " & l
                    Case 440 To 442
                        c = "GTR  Const." & s1 & "(" & S & "), " & l

                    Case 500 To 502
                        c = "LEQ  BVR(" & O1 & ")." & s1 & ", " & l
                    Case 511
                        c = "LEQ  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 520 To 522
                        c = "LEQ  RI(" & O1 & ")." & s1 & ", " & l
                    Case 530 To 532
                        c = "LEQ  RG(" & O1 & ")." & s1 & ", " & l
                    Case 540 To 542
                        c = "LEQ  Const." & s1 & "(" & S & "), " & l

                    Case 600 To 602
                        c = "GEQ  VAR(" & O1 & ")." & s1 & ", " & l
                    Case 611
                        c = "GEQ  RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & l
                    Case 620 To 622
                        c = "GEQ  RI(" & O1 & ")." & s1 & ", " & l
                    Case 630 To 632
                        c = "GEQ  RG(" & O1 & ")." & s1 & ", " & l
                    Case 640 To 642
                        c = "GEQ  Const." & s1 & "(" & S & "), " & l

                End Select

            Case 3

                ' For arithmetic, the hundreds digit picks ADD, SUB, MUL or DIV, and the units
                ' digit picks the operand: 1 VAR, 2 RUB, 3 RI, 4 RG, 5 TMP, 6 Const. The
                ' accumulator is always the left-hand side. For example, 3206 with S "2.5" gives
                ' "SUB  ACM.Num - Const.Num(2.5)".
                Select Case CT

                    Case 101
                        c = "ADD  ACM.Num + VAR(" & O1 & ").Num "
                    Case 102
                        c = "ADD  ACM.Num + RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 103
                        c = "ADD  ACM.Num + RI(" & O1 & ").Num"
                    Case 104
                        c = "ADD  ACM.Num + RG(" & O1 & ").Num"
                    Case 105
                        c = "ADD  ACM.Num + TMP(" & O1 & ")"
                    Case 106
                        c = "ADD  ACM.Num + Cosnt.Num(" & S & ")"

                    Case 201
                        c = "SUB  ACM.Num - VAR(" & O1 & ").Num"
                    Case 202
                        c = "SUB  ACM.Num - RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 203
                        c = "SUB  ACM.Num - RI(" & O1 & ").Num"
                    Case 204
                        c = "SUB  ACM.Num - RG (" & O1 & ").Num"
                    Case 205
                        c = "SUB  ACM.Num - TMP(" & O1 & ")"
                    Case 206
                        c = "SUB  ACM.Num - Const.Num(" & S & ")"

                    Case 301
                        c = "MUL  ACM.Num * VAR(" & O1 & ").Num"
                    Case 302
                        c = "MUL  ACM.Num * RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 303
                        c = "MUL  ACM.Num * RI(" & O1 & ").Num"
                    Case 304
                        c = "MUL  ACM.Num * BRG(" & O1 & ").Num"
                    Case 305
                        c = "MUL  ACM.Num * TMP(" & O1 & ")"
                    Case 306
                        c = "MUL  ACM.Num * Const.Num(" & S & ")"

                    Case 401
                        c = "DIV  ACM.Num / VAR(" & O1 & ").Num"
                    Case 402
                        c = "DIV  ACM.Num / RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 403
                        c = "DIV  ACM.Num / RI(" & O1 & ").Num"
                    Case 404
                        c = "DIV  ACM.Num / RG(" & O1 & ").Num"
                    Case 405
                        c = "DIV  ACM.Num / TMP(" & O1 & ")"
                    Case 406
                        c = "DIV  ACM.Num / Const.Num(" & S & ")"

                End Select

            Case 4

                ' For PUSH, the hundreds digit picks the operand in the same order as for MOVE
                ' sources. VAR is printed without a type suffix, while RI, RG and constants show
                ' s1.
                Select Case CT

                    Case 100 To 102
                        c = "PUSH VAR(" & O1 & ")"
                    Case 201
                        c = "PUSH RUB(" & O1 & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 300 To 302
                        c = "PUSH RI(" & O1 & ")." & s1
                    Case 400 To 402
                        c = "PUSH RG(" & O1 & ")." & s1
                    Case 500 To 502
                        c = "PUSH Const." & s1 & "(" & S & ")"

                End Select

            Case 5

                Select Case CT

                    Case 10
                        ' Call numbers above 99 are not looked up and get a fixed label. This
                        ' keeps the lookup below within the indexes that the reserved-word table
                        ' is read with here.
                        If O2 > 99 Then
                            c = "CALL " & O2 & "  (fInt@PLISTA)"
                        Else
                            ' The call's name comes from the reserved-word table at index O2. If
                            ' that read fails, the error handler skips the whole assignment and
                            ' the line comes back empty.
                            c = "CALL " & O2 & "  (" & M_vPalReservada(O2).ident & ")"
                        End If

                End Select

            Case 6

                Select Case CT

                    ' JUMP prints the value l, while GOSUB prints the text S; RETURN has no
                    ' operand.
                    Case 10 : c = "JUMP " & l
                    Case 20 : c = "GOSUB " & S
                    Case 30 : c = "RETURN"

                End Select

            Case 7

                Select Case CT

                    Case 10
                        ' Declarations take their type from O2 rather than from the code's units
                        ' digit, using the same 0 Data, 1 Num, otherwise Str mapping.
                        If O2 = 0 Then
                            s1 = "Data"
                        Else
                            If O2 = 1 Then
                                s1 = "Num"
                            Else
                                s1 = "Str"
                            End If
                        End If
                        c = "DCLVAR " & S & " Tipo: " & s1

                End Select

            Case 8

                Select Case CT

                    Case 10
                        ' O1 equal to 0 marks the message as continuing (",Segue"); any other
                        ' value shows ",Interrompe".
                        c = "SMSG " & S & IIf(O1 = 0, ",Segue", ",Interrompe")

                End Select

            Case 9

                Select Case CT

                    Case 0 : c = "NOP"
                    ' Shows the Grava flag of rubrica O1 being set to the value O2, printed as a
                    ' number.
                    Case 20 : c = "SETF BRB(" & O1 & ").Grava=" & O2
                    Case 30 : c = "STOP"
                    Case 9040 : c = "BRAKE"

                End Select

        End Select

        ' A family-1 code with an unmatched subcode still returns "MOVE " alone. Any other
        ' unmatched code returns an empty string.
        M_f76Desmonta = Tipo & c

    End Function

End Module
