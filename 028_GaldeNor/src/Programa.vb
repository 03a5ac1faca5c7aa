' Checks every record of a portfolio DataTable column by column and records each failure as a bit
' in one of two error masks and two warning masks. After a record's checks, each non-zero mask is
' written into one result row for that record: errors go to TBResultados and warnings to
' TBAdvertencias. Records listed in TBResultados are then deleted from the table, and shared flags
' and totals are updated. The method reads shared state (BanderaPararProceso,
' _analysis.CutOffDate, VersionWELTEZO) and expects TBResultados and TBAdvertencias to already
' have the Multilenguaje column names it writes. The table is changed in place: some values are
' rewritten or blanked, and rows with errors are removed.
Imports GaldeNor.My.Resources

Partial Module Program

#Region "Alias Cartera"

	''' <summary>
	''' Validates TBCartera in place and adds to the ByRef counters: once per record with errors,
	''' once per record with no errors, and once per record with warnings. TipoCartera "Colectiva"
	''' changes many column rules. For Colectiva, TipoPoliza 1 or 2 decides how columns 14 to 21 are
	''' treated, and any other TipoPoliza skips them. Records listed in TBResultados are deleted
	''' before the method returns, unless BanderaPararProceso stops it first. ContadorPolizasLeidas
	''' is not changed.
	''' </summary>
	Private Sub VerificaCarteraCampoXCampo(ByRef TBCartera As DataTable, ByVal TipoCartera As String,
	ByVal TipoPoliza As Byte, ByRef ContadorPolizasLeidas As Integer, ByRef ContadorInmueSinErrores As Integer,
	ByRef ContadorInmuebleErrores As Integer, ByRef ContadorAdvertencias As Integer)

		' Holds the position of the current row in TBCartera.Rows. Both the success path and the
		' outer Catch add one per row, so the value stored in an error row is that row's index
		' when the deletion loop later reads it.
		Dim NumRegEliminado As Integer = 0
		Dim contadorRegistrosErroneos As Integer = 0
		' REGISTRONumPoliza is reused in the deletion loop as the row index to delete, not as a
		' policy number.
		Dim REGISTRONumPoliza As Integer, REGISTRONumRegistro As String

		' The masks are indexed 1 to 3 because the reporting loop reads those indexes and writes
		' the index as TipoError. Index 0 is not read. ClaveError(1) marks missing required values
		' and ClaveError(3) marks out-of-range or inconsistent values. Advertencia(2) marks values
		' that should be empty or zero, and Advertencia(3) marks out-of-range optional values.
		' Bits up to 60 are used, which a Long holds without going negative.
		Dim ClaveError(3) As Long
		Dim Advertencia(3) As Long

		' These references stay set across the 1-to-3 reporting loop, so a later mask of the same
		' record is appended to the row that an earlier mask created.
		Dim TBNewRowERROR As DataRow = Nothing, TBNewRowAdvert As DataRow = Nothing
		Dim NumOcurrenciaError As Short = 0, NumOcurrenciaAdvert As Short = 0
		Dim Control As Integer, Renglon As Integer
		Dim BanderaError As Single
		Dim BanderaEsError As Boolean = False, BanderaEsAdvert As Boolean = False
		' These flags stay True until the record gets an error row or a warning row. After the
		' reporting loop they decide which record counters go up.
		Dim ConInmuebleErroresDif As Boolean = True, ConInmuebleAdvertenciaDif As Boolean = True
		Dim NumPoliza As String = ""
		Dim ErrorP As Integer = 0
		Dim NumReg As Short = 0

		' Each record is handled in its own Try, so a failure outside the column checks logs the
		' record and moves on to the next one.
		For Each Fila As DataRow In TBCartera.Rows
			Try
				' A stop request ends the method at once. Rows are not deleted, AcceptChanges is
				' not called, and the closing flags and totals are not updated.
				If BanderaPararProceso Then
					Exit Sub
				End If

				' The policy and record numbers are read before any check, so the log messages and
				' result rows of this record can use them even when a check fails.
				If Convert.IsDBNull(Fila.Item(Multilenguaje.NUM_POLIZA)) Then
					NumPoliza = ""
				Else
					NumPoliza = CStr(Fila.Item(Multilenguaje.NUM_POLIZA))
				End If
				If Convert.IsDBNull(Fila.Item(Multilenguaje.NUM_REGISTRO)) Then
					REGISTRONumRegistro = ""
				Else
					REGISTRONumRegistro = CStr(Fila.Item(Multilenguaje.NUM_REGISTRO))
				End If

				' The sum test runs only when columns 4 to 7 all have values, and it runs before
				' Case 4-7 rewrites them. TryParse leaves 0 for text it cannot read, so with
				' values 0, 0, 0 and 0, or with four unreadable texts, the sum is 0.
				If Not (Convert.IsDBNull(Fila.Item(4)) Or
					Convert.IsDBNull(Fila.Item(5)) Or
					Convert.IsDBNull(Fila.Item(6)) Or
					Convert.IsDBNull(Fila.Item(7))) Then
					'la suma de estas 4 com esta vacio creo que es un error
					Dim va As Double = 0, vb As Double = 0, Vc As Double = 0, vd As Double = 0, sumados As Double = 0

					Double.TryParse(Fila(4), va)
					Double.TryParse(Fila(5), vb)
					Double.TryParse(Fila(6), Vc)
					Double.TryParse(Fila(7), vd)
					sumados = (va + vb + Vc + vd)
					If sumados = 0 Then
						' Bit 47 lies above the last column index the loop checks (45), so it
						' cannot collide with a column bit in ClaveError(3).
						ClaveError(3) += 2 ^ 47
					End If

				End If

				' Control is both the column index and, for most checks, the bit number. For
				' example, a missing value in column 23 adds 2^23 to ClaveError(1).
				For Control = 0 To 45
					Try
						Select Case Control

							Case 0
								If Convert.IsDBNull(Fila.Item(0)) Then
									ClaveError(1) += 2 ^ 0
								Else
									' Column 0 is trimmed before its length is measured, so
									' surrounding spaces do not count toward the limit of 50.
									Dim regNumPoliza As String = Trim(CStr(Fila.Item(0)))
									If regNumPoliza.Length > 50 Then
										ClaveError(3) += 2 ^ 0
									End If
								End If

							Case 1
								If Convert.IsDBNull(Fila.Item(1)) Then
									ClaveError(1) += 2 ^ 1
								ElseIf Not (Fila.Item(1) >= 1 And Fila.Item(1) <= 3000000) Then
									ClaveError(3) += 2 ^ 1
								End If
							Case 2
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(2)) Then
										Advertencia(2) += 2 ^ 20
									End If
								Else
									If Convert.IsDBNull(Fila.Item(2)) Then
										ClaveError(1) += 2 ^ 2
									ElseIf _analysis.CutOffDate.Date < Fila.Item(2) Then
										ClaveError(3) += 2 ^ 2
									End If
								End If
							Case 3
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(3)) Then
										Advertencia(2) += 2 ^ 21
									End If
								Else
									If Convert.IsDBNull(Fila.Item(3)) Then
										ClaveError(1) += 2 ^ 3
									ElseIf _analysis.CutOffDate.Date >= Fila.Item(3) Then
										ClaveError(3) += 2 ^ 3
									End If
								End If
							Case 4, 5, 6, 7
								'error1 Tiene Valor vacio

								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control

								Else
									' The value is rounded to two decimals, formatted with "N2"
									' and stored back in the row. The table therefore keeps the
									' rounded value, and the sign test that follows reads that
									' stored value.
									Fila.Item(Control) = (Convert.ToDouble(Fila(Control))).ToString("N2")
									If Not Fila.Item(Control) >= 0 Then
										ClaveError(3) += 2 ^ Control
									End If
								End If
							Case 8
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(8)) Then
										Advertencia(2) += 2 ^ 22
									End If
								Else
									'error 1 Tiene Valor Vacio
									'error3 no esta entre 0 y 100
									If Convert.IsDBNull(Fila.Item(Control)) Then
										ClaveError(1) += 2 ^ Control
									Else
										If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
											ClaveError(3) += 2 ^ Control
										End If
									End If
								End If
							Case 9
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(9)) Then
										Advertencia(2) += 2 ^ 23
									End If
								Else
									'tiene Valor vacio
									'not (valor>=0 and valor<=2)
									If Convert.IsDBNull(Fila.Item(Control)) Then
										ClaveError(1) += 2 ^ Control
									Else
										' Only values 0, 1 and 2 are accepted. A value of 1 or 2
										' starts the first-risk consistency checks below, and 0
										' skips them.
										If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 2) Then
											ClaveError(3) += 2 ^ Control
										ElseIf Not Fila.Item(Control) = 0 Then

											Dim ValorAsegurableInmueble As Double, ValorAsegurableContenidos As Double,
											ValorAsegurableConsec As Double, ValorAsegurableConvenio As Double,
											MontoPrimerRiesgo As Double, LimiteMaximoConsec As Double,
											LimiteMaximoConvenio As Double, SumasXinmueble As Double,
											MontoDeducible As Double

											Dim dedIncendio As Double, DedContenidos As Double, dedConsec As Double, dedConv As Double

											' A missing amount or deductible counts as 0 in the
											' checks below, so a missing value does not raise its
											' own error here.
											If Convert.IsDBNull(Fila.Item(Multilenguaje.INM_VALOR_ASEGURABLE)) Then
												ValorAsegurableInmueble = 0
											Else
												ValorAsegurableInmueble = CDbl(Fila.Item(Multilenguaje.INM_VALOR_ASEGURABLE))
											End If
											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONT_VALOR_ASEGURABLE)) Then
												ValorAsegurableContenidos = 0
											Else
												ValorAsegurableContenidos = CDbl(Fila.Item(Multilenguaje.CONT_VALOR_ASEGURABLE))
											End If
											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONSEC_VALOR_ASEGURABLE)) Then
												ValorAsegurableConsec = 0
											Else
												ValorAsegurableConsec = CDbl(Fila.Item(Multilenguaje.CONSEC_VALOR_ASEGURABLE))
											End If
											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONVENIO_VALOR_ASEGURABLE)) Then
												ValorAsegurableConvenio = 0
											Else
												ValorAsegurableConvenio = CDbl(Fila.Item(Multilenguaje.CONVENIO_VALOR_ASEGURABLE))
											End If


											If Convert.IsDBNull(Fila.Item(Multilenguaje.MONTO_PRIMER_RIESGO)) Then
												MontoPrimerRiesgo = 0
											Else
												MontoPrimerRiesgo = CDbl(Fila.Item(Multilenguaje.MONTO_PRIMER_RIESGO))
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONSEC_LIMITE_MAXIMO)) Then
												LimiteMaximoConsec = 0
											Else
												' When the consequential limit is 0 and both the
												' coverage period and the insurable value are
												' present, the limit is prorated by days. For
												' example, 90 days with a value of 365000 gives 90 ×
												' 365000 / 365 = 90000.
												If Fila.Item(Multilenguaje.CONSEC_LIMITE_MAXIMO) = 0 And Not Convert.IsDBNull(Fila.Item(Multilenguaje.CONSEC_PERIODO_COBERTURA)) And Not Convert.IsDBNull(Fila.Item(Multilenguaje.CONSEC_VALOR_ASEGURABLE)) Then
													LimiteMaximoConsec = (Fila.Item(Multilenguaje.CONSEC_PERIODO_COBERTURA) * Fila.Item(Multilenguaje.CONSEC_VALOR_ASEGURABLE)) / 365
												Else
													LimiteMaximoConsec = CDbl(Fila.Item(Multilenguaje.CONSEC_LIMITE_MAXIMO))
												End If
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONVENIO_LIMITE_MAXIMO)) Then
												LimiteMaximoConvenio = 0
											Else
												LimiteMaximoConvenio = CDbl(Fila.Item(Multilenguaje.CONVENIO_LIMITE_MAXIMO))
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.INM_DEDUCIBLE)) Then
												dedIncendio = 0
											Else
												dedIncendio = CDbl(Fila.Item(Multilenguaje.INM_DEDUCIBLE))
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONT_DEDUCIBLE)) Then
												DedContenidos = 0
											Else
												DedContenidos = CDbl(Fila.Item(Multilenguaje.CONT_DEDUCIBLE))
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONSEC_DEDUCIBLE)) Then
												dedConsec = 0
											Else
												dedConsec = CDbl(Fila.Item(Multilenguaje.CONSEC_DEDUCIBLE))
											End If

											If Convert.IsDBNull(Fila.Item(Multilenguaje.CONVENIO_DEDUCIBLE)) Then
												dedConv = 0
											Else
												dedConv = CDbl(Fila.Item(Multilenguaje.CONVENIO_DEDUCIBLE))
											End If

											' A null in TIPO_PRIMER_RIESGO makes CInt throw here.
											' The column loop then stops and the record is listed
											' in error. Type 0 and any other unlisted type skip
											' these checks.
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
												' Type 1 compares the first-risk amount against
												' building plus contents only, and checks the
												' consequential and agreement limits on their own.
												' For example, 1000000 + 500000 with a 2% deductible
												' gives 30000, so a first-risk amount of 20000 sets
												' error bit 51.
												Case 1
													SumasXinmueble = ValorAsegurableInmueble + ValorAsegurableContenidos
													If MontoPrimerRiesgo > SumasXinmueble Then
														Advertencia(3) += 2 ^ 50
													End If
													MontoDeducible = (ValorAsegurableInmueble + ValorAsegurableContenidos) * dedIncendio / 100
													If MontoDeducible > MontoPrimerRiesgo Then
														ClaveError(3) += 2 ^ 51
													End If
													'condiciones de consecuencix
													If LimiteMaximoConsec > ValorAsegurableConsec Then
														Advertencia(3) += 2 ^ 54
													End If
													MontoDeducible = ValorAsegurableConsec * dedConsec / 100
													If MontoDeducible > LimiteMaximoConsec Then
														ClaveError(3) += CLng(2 ^ 55)
													End If
													'condiciones de convenio 
													If LimiteMaximoConvenio > ValorAsegurableConvenio Then
														Advertencia(3) += 2 ^ 56
													End If
													MontoDeducible = ValorAsegurableConvenio * dedConv / 100
													If MontoDeducible > LimiteMaximoConvenio Then
														ClaveError(3) += CLng(2 ^ 57)
													End If
												Case 2
													' Type 2 adds the consequential value into the sum
													' and into the deductible base, so the separate
													' consequential limit checks of type 1 are not run.
													SumasXinmueble = ValorAsegurableInmueble + ValorAsegurableContenidos + ValorAsegurableConsec
													If MontoPrimerRiesgo > SumasXinmueble Then
														Advertencia(3) += 2 ^ 52
													End If

													MontoDeducible = (ValorAsegurableInmueble + ValorAsegurableContenidos + ValorAsegurableConsec) * dedIncendio / 100
													If MontoDeducible > MontoPrimerRiesgo Then
														ClaveError(3) += CLng(2 ^ 53)
													End If

													' The agreement limit rules are the same for types 1
													' and 2 and set the same bits, 56 and 57.
													If LimiteMaximoConvenio > ValorAsegurableConvenio Then
														Advertencia(3) += 2 ^ 56
													End If
													MontoDeducible = ValorAsegurableConvenio * dedConv / 100
													If MontoDeducible > LimiteMaximoConvenio Then
														ClaveError(3) += CLng(2 ^ 57)
													End If

												Case Else


											End Select

										End If

									End If

								End If

							Case 10
								' For Colectiva, columns 2, 3 and 8 to 13 are expected to be
								' empty. A value there only sets a warning bit, 20 plus the
								' column's offset from 8, or 20 and 21 for columns 2 and 3.
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(10)) Then
										Advertencia(2) += 2 ^ 24
									End If
								Else
									'si fila riesgo no es vacio
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										'fila control Error.renmed 1 si es vacio
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' A missing value is an error unless the first-risk
											' type is 0. For type 0, a non-zero value is only a
											' warning.
											If Not Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											If Not (Fila.Item(Control) >= 0) Then
												ClaveError(3) += CLng(2 ^ Control)
											Else
												If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Then
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 49
													End If
												End If
											End If
										End If
									End If
								End If
							Case 11
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(11)) Then
										Advertencia(2) += 2 ^ 25
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then


										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Only type 1 requires this column. Types 0 and 2
											' accept it missing and only warn when it is non-zero.
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 1 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 50
													End If
												Case 1
													If Not Fila.Item(Control) >= 0 Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 51
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 12
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(12)) Then
										Advertencia(2) += 2 ^ 26
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 1 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else

											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 52
													End If
												Case 1
													' For type 1 the value must be between 0 and 365.
													If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 365) Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 53
													End If
												Case Else
											End Select
										End If
									End If
								End If

							Case 13
								If TipoCartera = "Colectiva" Then
									If Not Convert.IsDBNull(Fila.Item(13)) Then
										Advertencia(2) += 2 ^ 27
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Both types 1 and 2 require this column, and only
											' type 0 warns about a non-zero value.
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 1 Or Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 2 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 54
													End If
												Case 1, 2
													If Not Fila.Item(Control) >= 0 Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 14, 17, 18, 21
								If TipoCartera = "Colectiva" Then
									' For Colectiva, policy type 2 only warns when these columns
									' have a value, and type 1 requires them. The warning bit is
									' 14 + Control, so column 14 sets bit 28 and column 21 sets
									' bit 35.
									If TipoPoliza = 2 Then
										If Not Convert.IsDBNull(Fila.Item(Control)) Then
											Advertencia(2) += 2 ^ (14 + Control)
										End If
									ElseIf TipoPoliza = 1 Then
										'tiene valor numerico vacio
										If Convert.IsDBNull(Fila.Item(Control)) Then
											ClaveError(1) += 2 ^ Control
										End If
									End If
								Else
									'tiene Valor numerico vacio
									'no(valor>=0 and <=100)
									If Convert.IsDBNull(Fila.Item(Control)) Then
										ClaveError(1) += 2 ^ Control
									Else
										' Outside Colectiva these columns are always required and
										' must be between 0 and 100.
										If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
											ClaveError(3) += CLng(2 ^ Control)
										End If
									End If
								End If
							Case 15
								If TipoCartera = "Colectiva" Then
									If TipoPoliza = 2 Then
										If Not Convert.IsDBNull(Fila.Item(Control)) Then
											Advertencia(2) += 2 ^ (14 + Control)
										End If
									ElseIf TipoPoliza = 1 Then
										'error1 tiene valor numerico vacio
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' AndAlso keeps a missing TIPO_PRIMER_RIESGO from
											' being compared with 0. In that case the missing
											' value is not counted as an error.
											If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) AndAlso Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Then
												ClaveError(1) += 2 ^ Control
											End If
										End If
									End If
								Else
									'primer if (fila(multilenguaje.tiporiesgo))no es vacio
									'segundo if fila control es vqacio
									' tercer if fila control es vacio ClaveError(1) fila tiporiesgo=0
									'		(fila control)no(>0<100)ClaveError(3)=15
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Outside Colectiva, column 15 is required only for
											' first-risk type 0. Types 1 and 2 only warn when it
											' is non-zero.
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
													If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 1
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 55
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 56
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 16
								If TipoCartera = "Colectiva" Then
									If TipoPoliza = 2 Then
										If Not Convert.IsDBNull(Fila.Item(Control)) Then
											Advertencia(2) += 2 ^ (14 + Control)
										End If
									ElseIf TipoPoliza = 1 Then
										'error 1 tiene valor numerico vacio
										If Convert.IsDBNull(Fila.Item(Control)) Then
											ClaveError(1) += 2 ^ Control
										End If
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Column 16 is required for types 0 and 1. Type 2 only
											' warns on a non-zero value, with bit 57 in
											' Advertencia(2).
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Or Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 1 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0, 1
													If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 57
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 19
								If TipoCartera = "Colectiva" Then
									If TipoPoliza = 2 Then
										If Not Convert.IsDBNull(Fila.Item(Control)) Then
											Advertencia(2) += 2 ^ (14 + Control)
										End If
									ElseIf TipoPoliza = 1 Then
										'error1 =tiene valor nueimrico vacio
										If Convert.IsDBNull(Fila.Item(Control)) Then
											ClaveError(1) += 2 ^ Control
										End If
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Column 19 follows the same rules as column 15, with
											' warning bits 58 and 59.
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0
													If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 1
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 58
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 59
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 20
								If TipoCartera = "Colectiva" Then
									If TipoPoliza = 2 Then
										If Not Convert.IsDBNull(Fila.Item(Control)) Then
											Advertencia(2) += 2 ^ (14 + Control)
										End If
									ElseIf TipoPoliza = 1 Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											ClaveError(1) += 2 ^ Control
										End If
									End If
								Else
									If Not Convert.IsDBNull(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO)) Then
										If Convert.IsDBNull(Fila.Item(Control)) Then
											' Column 20 follows the same rules as column 16, with
											' warning bit 60.
											If Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 0 Or Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO) = 1 Then
												ClaveError(1) += 2 ^ Control
											End If
										Else
											Select Case CInt(Fila.Item(Multilenguaje.TIPO_PRIMER_RIESGO))
												Case 0, 1
													If Not (Fila.Item(Control) >= 0 And Fila.Item(Control) <= 100) Then
														ClaveError(3) += CLng(2 ^ Control)
													End If
												Case 2
													If Fila.Item(Control) <> 0 Then
														Advertencia(2) += 2 ^ 60
													End If
												Case Else
											End Select
										End If
									End If
								End If
							Case 22
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									' An optional value out of range does not make the record
									' fail. It is warned about and blanked, so the record stays in
									' the table without it.
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 32) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 23
								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control
								Else

									'if fila control no (valor entre 1000 and 16910 or entre 20000 and 99999) ClaveError(3)
									If Not (((Fila.Item(Control) >= 1000 And Fila.Item(Control) <= 16910)) Or ((Fila.Item(Control) >= 20000 And Fila.Item(Control) <= 99999))) Then
										ClaveError(3) += CLng(2 ^ Control)
									ElseIf Not Convert.IsDBNull(Fila.Item(Multilenguaje.PRIMERA_LINEA_MAR)) Then

										' A value in the lower range combined with
										' PRIMERA_LINEA_MAR = 1 gives warning bit 39. A value in
										' the upper range never does.
										If (Fila.Item(Control) >= 1000 And Fila.Item(Control) <= 16910) And (Fila.Item(Multilenguaje.PRIMERA_LINEA_MAR) = 1) Then
											Advertencia(2) += 2 ^ 39
										End If
									End If
								End If
							Case 24
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									' As with the other optional columns, a value outside -118.5
									' to -86.5 is warned about and removed.
									If Not (Fila.Item(Control) >= -118.5 And Fila.Item(Control) <= -86.5) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 25
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									' As with the other optional columns, a value outside 13.5 to
									' 35 is warned about and removed.
									If Not (Fila.Item(Control) >= 13.5 And Fila.Item(Control) <= 35) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 26
								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control
								Else
									' Column 26 is required, and only 1 or 2 is accepted.
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 2) Then
										ClaveError(3) += CLng(2 ^ Control)
									End If
								End If
							Case 27, 36, 37
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 2) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 28
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									If Not (Fila.Item(Control) >= -10 And Fila.Item(Control) <= 10) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 29, 40, 43, 44, 45
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 4) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 30
								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control
								ElseIf Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 33) Then
									' The value 34 is accepted only when VersionWELTEZO is set.
									' Any other value outside 1 to 33 is an error.
									If Fila.Item(Control) = 34 And VersionWELTEZO Then
									Else
										ClaveError(3) += CLng(2 ^ Control)
									End If
								ElseIf Not Convert.IsDBNull(Fila.Item(Multilenguaje.NUM_PISOS)) Then

									' A column-30 value from 16 to 22 combined with more than 3
									' floors gives warning bit 46. For example, 18 with NUM_PISOS
									' 5 sets the bit.
									If (Fila.Item(Control) >= 16 And Fila.Item(Control) <= 22) And Fila.Item(Multilenguaje.NUM_PISOS) > 3 Then
										Advertencia(3) += 2 ^ 46
									End If

								End If
							Case 31
								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control
								ElseIf Not (Fila.Item(Control) >= 1 And Fila.Item(Multilenguaje.NUM_PISOS) <= 57) Then
									ClaveError(3) += CLng(2 ^ Control)
								End If
							Case 32
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									' The value must lie in 1 to 57 and must not exceed NUM_PISOS.
									' A value that breaks either rule is blanked and warned about
									' with a different bit: bit 32 for the range, bit 49 for the
									' floor count.
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 57) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									Else
										If Not Convert.IsDBNull(Fila.Item(Multilenguaje.NUM_PISOS)) Then
											If Fila.Item(Control) > Fila.Item(Multilenguaje.NUM_PISOS) Then
												Advertencia(3) += 2 ^ 49
												Fila.Item(Control) = DBNull.Value
											End If
										End If
									End If
								End If
							Case 33
								If Convert.IsDBNull(Fila.Item(Control)) Then
									ClaveError(1) += 2 ^ Control
								ElseIf Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 4) Then
									ClaveError(3) += CLng(2 ^ Control)
								End If
							Case 34
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									' A value outside 1 to 5 is warned about and blanked.
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 5) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
							Case 35, 38, 39, 41, 42
								If Not Convert.IsDBNull(Fila.Item(Control)) Then
									If Not (Fila.Item(Control) >= 1 And Fila.Item(Control) <= 3) Then
										Advertencia(3) += 2 ^ Control
										Fila.Item(Control) = DBNull.Value
									End If
								End If
						End Select
					Catch ex As Exception
						' Any failure in a column ends the checks for the whole record. The value
						' that could not be checked (for example a CODIGO_POSTAL that is not a
						' number) counts as out of range, so the record is listed in error and
						' deleted with the others.
						ErrorLog($"RECORD:{REGISTRONumRegistro} MESSAGE:Error loading record, in column index {Control}")
						' Or is used instead of += so that a bit already set for this column does
						' not carry into the next bit.
						ClaveError(3) = ClaveError(3) Or CLng(2 ^ Control)
						Exit For
					End Try
				Next Control
				' Each non-zero mask becomes part of the record's single error or warning row. For
				' example, ClaveError(1) = 4 with ClaveError(3) = 2 gives TipoError "1,3" and
				' ClaveError "4,2".
				For Control = 1 To 3
					If ClaveError(Control) <> 0 Then
						If BanderaEsError Then
							TBNewRowERROR(Multilenguaje.TipoError) += "," & CStr(Control)
							TBNewRowERROR(Multilenguaje.ClaveError) += "," & CStr(ClaveError(Control))
							' The running count adds the value that NumCaracteresRepeti2 returns
							' for the mask's base-2 form and the character "1". That value is the
							' number shown in the description.
							NumOcurrenciaError += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveError(Control), 2), "1"c)
						Else
							TBNewRowERROR = TBResultados.NewRow
							TBNewRowERROR.Item(Multilenguaje.NombreTabla) = TBCartera.TableName
							TBNewRowERROR.Item(Multilenguaje.NUMEROPOLIZA) = NumPoliza
							TBNewRowERROR.Item(Multilenguaje.NumeroRegistro) = REGISTRONumRegistro
							TBNewRowERROR.Item(Multilenguaje.TipoError) = Control
							TBNewRowERROR.Item(Multilenguaje.ClaveError) = ClaveError(Control)
							' The row index stored here is what the deletion loop later uses to
							' remove this record.
							TBNewRowERROR.Item(Multilenguaje.NumRegEliminado) = NumRegEliminado
							NumOcurrenciaError += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(ClaveError(Control), 2), "1"c)
							TBResultados.Rows.Add(TBNewRowERROR)
							ContadorInmuebleErrores += 1
							BanderaEsError = True
							ConInmuebleErroresDif = False
						End If

						' The description is rewritten each time a mask is added, so it ends up
						' showing the total for all masks of the record.
						If NumOcurrenciaError = 1 Then
							TBNewRowERROR.Item(Multilenguaje.DescripcionError) = CStr(NumOcurrenciaError) & " " & Multilenguaje.Error1
						Else
							TBNewRowERROR.Item(Multilenguaje.DescripcionError) = CStr(NumOcurrenciaError) & " " & Multilenguaje.Errores
						End If
					End If

					If Advertencia(Control) <> 0 Then
						If BanderaEsAdvert Then
							TBNewRowAdvert(Multilenguaje.TipoError) += "," & CStr(Control)
							TBNewRowAdvert(Multilenguaje.ClaveError) += "," & CStr(Advertencia(Control))
							NumOcurrenciaAdvert += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(Advertencia(Control), 2), "1"c)
						Else
							TBNewRowAdvert = TBAdvertencias.NewRow
							TBNewRowAdvert.Item(Multilenguaje.NombreTabla) = TBCartera.TableName
							TBNewRowAdvert.Item(Multilenguaje.NUMEROPOLIZA) = NumPoliza
							TBNewRowAdvert.Item(Multilenguaje.NumeroRegistro) = REGISTRONumRegistro
							TBNewRowAdvert.Item(Multilenguaje.TipoError) = Control
							TBNewRowAdvert.Item(Multilenguaje.ClaveError) = Advertencia(Control)
							NumOcurrenciaAdvert += OCHerramientas.NumCaracteresRepeti2(OCHerramientas.ConversionBaseN(Advertencia(Control), 2), "1"c)
							TBAdvertencias.Rows.Add(TBNewRowAdvert)
							ContadorAdvertencias += 1
							BanderaEsAdvert = True
							ConInmuebleAdvertenciaDif = False
						End If
						If NumOcurrenciaAdvert = 1 Then
							TBNewRowAdvert.Item(Multilenguaje.DescripcionError) = CStr(NumOcurrenciaAdvert) & " " & Multilenguaje.Advertencia
						Else
							TBNewRowAdvert.Item(Multilenguaje.DescripcionError) = CStr(NumOcurrenciaAdvert) & " " & Multilenguaje.Advertencias
						End If

						' Unlike ContadorAdvertencias, this counter goes up once for each non-zero
						' warning mask, so a record with both warning masks adds 2.
						InmConAdvertenciasDif += 1
					End If
					' The masks are reset here for the next record. If the record's checks were
					' abandoned by an exception, the handler below resets them.
					ClaveError(Control) = 0
					Advertencia(Control) = 0
				Next Control

				' A record adds to ContadorInmueSinErrores only when none of its masks produced an
				' error row.
				If ConInmuebleErroresDif Then ContadorInmueSinErrores += 1

				' contadorRegistrosErroneos goes up when the record got no warning row.
				If ConInmuebleAdvertenciaDif Then contadorRegistrosErroneos += 1

				NumRegEliminado += 1

				'Inicializamos todas las variables que usamos para reflejar errores por inmueble
				NumOcurrenciaError = 0 : NumOcurrenciaAdvert = 0
				' The flags are reset so the next record creates new result rows and does not
				' append to this record's rows.
				BanderaEsError = False : BanderaEsAdvert = False
				ConInmuebleErroresDif = True : ConInmuebleAdvertenciaDif = True
				If VersionSistemaAutomatico = False Then
				End If
			Catch ex As Exception
				' The row index still advances, so the indexes of later records stay aligned with
				' their positions in TBCartera.Rows.
				ErrorLog(String.Format("RECORD:{0} MESSAGE:{1}", REGISTRONumRegistro, ex.Message))
				NumRegEliminado += 1
				Array.Clear(ClaveError, 0, ClaveError.Length) : Array.Clear(Advertencia, 0, Advertencia.Length)
			End Try
		Next Fila

		' For Colectiva, the loop walks back only over the trailing result rows that match this
		' table and the policy number of the last record read, and stops at the first row that
		' does not match. In other cases, every result row's stored index is deleted.
		For Renglon = TBResultados.Rows.Count - 1 To 0 Step -1
			If TipoCartera = "Colectiva" Then

				If TBResultados.Rows(Renglon).Item(Multilenguaje.NombreTabla) = TBCartera.TableName And TBResultados.Rows(Renglon).Item(Multilenguaje.NUMEROPOLIZA) = NumPoliza Then
					REGISTRONumPoliza = CInt(TBResultados.Rows(Renglon).Item(Multilenguaje.NumRegEliminado))
					' Delete only marks the row until AcceptChanges runs, so later stored indexes
					' still point at the same rows during this loop.
					TBCartera.Rows(REGISTRONumPoliza).Delete()
				Else
					Exit For
				End If
			Else
				REGISTRONumPoliza = CInt(TBResultados.Rows(Renglon).Item(Multilenguaje.NumRegEliminado))
				TBCartera.Rows(REGISTRONumPoliza).Delete()
			End If

		Next

		' AcceptChanges removes the deleted rows, so the row indexes stored in TBResultados no
		' longer match positions in TBCartera after this line.
		TBCartera.AcceptChanges()

		CambioDTPFechaCorte = True
		' RegistrosTodosConErrores is True only when every row of the table was deleted, and False
		' when any row remains.
		If TBCartera.Rows.Count = 0 Then
			RegistrosTodosConErrores = True
		Else
			RegistrosTodosConErrores = False
		End If

		' The total adds up across calls and counts only the rows that survived deletion.
		RegistrosEvaluadosTBCartera += TBCartera.Rows.Count


		If VersionSistemaAutomatico = False Then
		End If

	End Sub


#End Region

End Module
